Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Configuration.Install
''' <summary>
''' Installs the service as PlanNet Monitor, running as LocalSystem and starting automatically.
''' </summary>
Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

End Class

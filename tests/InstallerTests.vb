Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

Public Class InstallerTests

    <Fact>
    Public Sub InstallsThePlanNetMonitorServiceAsInstallUtilDoes()
        ' As installutil: each installer class of the assembly marked RunInstaller(True), made,
        ' installed and committed.
        Dim l_objInstallers As New List(Of Installer)
        For Each l_objType As Type In GetType(ProjectInstaller).Assembly.GetTypes()
            ' Only subclasses of Installer whose own RunInstaller attribute (not an inherited one)
            ' says True are run, so a class marked RunInstaller(False) is skipped.
            If l_objType.IsSubclassOf(GetType(Installer)) AndAlso l_objType.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute).Any(Function(a) a.RunInstaller) Then
                Dim l_objInstaller As Installer = CType(Activator.CreateInstance(l_objType), Installer)
                ' Each installer gets a state table of its own, handed to both Install and Commit
                ' as installutil does.
                Dim l_objState As New Hashtable
                l_objInstaller.Install(l_objState)
                l_objInstaller.Commit(l_objState)
                ' The service and account settings sit on the child installers, so those are
                ' gathered for the checks below.
                l_objInstallers.AddRange(l_objInstaller.Installers.Cast(Of Installer))
            End If
        Next
        ' Single fails the test unless exactly one ServiceInstaller turns up across all installer
        ' classes.
        Dim l_objService As ServiceInstaller = l_objInstallers.OfType(Of ServiceInstaller).Single()
        Assert.Equal("PlanNet Monitor", l_objService.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, l_objService.StartType)
        Assert.Equal(ServiceAccount.LocalSystem, l_objInstallers.OfType(Of ServiceProcessInstaller).Single().Account)
    End Sub

End Class

Imports System.ServiceProcess
Imports System.Data.OleDb
Imports System.Configuration
Imports ADODB
Public Class Monitor
    Inherits System.ServiceProcess.ServiceBase
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    Friend WithEvents Timer1 As System.Timers.Timer
    Dim m_strStagingDBConnectionString As String
    Dim m_strPlanNetDBConnectionString As String
    Dim m_strStagingDBControlFieldName As String
    Dim m_strStagingDBControlFieldDefaultValue As String
    Dim m_strDocumentStorePath As String
    Dim m_strUploadPath As String
    Dim m_strSQL As String
    Dim m_adpStagingDatabase, m_adpPlanNet As OleDbDataAdapter
    Dim m_dsetStagingDataSet As New DataSet
    Dim m_dsetPlanNetDataSet As New DataSet
    Dim m_intNumberOfRecords As Integer
    'Variables used in the address checking routines
    Dim m_strPlanNetProposalsTable, m_strPlanNetFileNameField As String
    Dim m_booUpdateStagingDB As Boolean
    Dim m_strPlanNetAddressField As String
    Dim m_arrAddressFields As Array
    Dim m_strAddressFields As String


#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()
        ' Creating an event source needs administrative rights. The service is installed to run as
        ' LocalSystem.
        If Not System.Diagnostics.EventLog.SourceExists("Monitor") Then
            System.Diagnostics.EventLog.CreateEventSource( _
               "Monitor", "PlanNetMonitor")
        End If
        ' Sends the service's own entries to the PlanNetMonitor log rather than the Application
        ' log.
        EventLog.Source = "Monitor"
        EventLog.Log = "PlanNetMonitor"
        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Monitor}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        Me.Timer1 = New System.Timers.Timer
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = False
        '
        'Monitor
        '
        Me.ServiceName = "Service1"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        EventLog.WriteEntry("Service version: " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
        ' The setting is in minutes. For example, "5" gives 5 * 60 * 1000 = 300000 milliseconds.
        Timer1.Interval = CDbl(ConfigurationSettings.AppSettings("Interval")) * 60 * 1000 'Convert into minutes
        Timer1.AutoReset = True
        Timer1.Start()
        EventLog.WriteEntry("Timer Interval set to " & Timer1.Interval / 60000 & " minutes")
        'We have to declare the connection string here rather than in a config file as the path changes on the DataBase object property in the installer
        m_strStagingDBConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & _
            ConfigurationSettings.AppSettings("StagingDB.DBLocation")

        m_strStagingDBControlFieldName = ConfigurationSettings.AppSettings("StagingDB.ControlFieldName")
        m_strStagingDBControlFieldDefaultValue = ConfigurationSettings.AppSettings("StagingDB.ControlFieldDefaultValue")
        m_strPlanNetDBConnectionString = ConfigurationSettings.AppSettings("PlanNet.DBConnectionString")
        m_strPlanNetProposalsTable = ConfigurationSettings.AppSettings("PlanNet.ProposalsTable")
        m_strPlanNetFileNameField = ConfigurationSettings.AppSettings("PlanNet.FileNameField")
        m_strDocumentStorePath = ConfigurationSettings.AppSettings("WebSite.DocumentStorePhysicalLocation")
        m_strUploadPath = ConfigurationSettings.AppSettings("Upload.PhysicalDocumentLocation")

        'Required for address checking
        m_strPlanNetAddressField = ConfigurationSettings.AppSettings("PlanNet.AddressFieldName")
        ' Field names are separated by "||". For example, "Street||Town" becomes "Street + ' , ' +
        ' Town".
        m_arrAddressFields = Split(ConfigurationSettings.AppSettings("PlanNet.FieldNamesForAddressFields"), "||")
        'Form an SQL join statement with the different address fields and the appropriate commas
        Dim intLoopCounter As Integer
        Dim strJoin As String = " + ' , ' + "
        For intLoopCounter = 0 To UBound(m_arrAddressFields, 1)
            m_strAddressFields = m_strAddressFields & m_arrAddressFields(intLoopCounter) & strJoin
        Next
        'Remove the last comma
        m_strAddressFields = Left(m_strAddressFields, Len(m_strAddressFields) - Len(strJoin))
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
    End Sub

    Private Sub timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' The timer is stopped during the check so that ticks cannot overlap. CheckForUpdates
        ' catches its own errors, so the restart below is always reached.
        Timer1.Stop()
        EventLog.WriteEntry("Timer reached elapsed point - need to do checks")
        CheckForUpdates()
        Timer1.Start()
    End Sub


    Private Function CheckForUpdates()
        Try
            ' Every staging row is read on every pass, whatever its status.
            m_strSQL = "select * from publishtable"
            Dim l_cnnStagingDatabase As New OleDbConnection(m_strStagingDBConnectionString)
            Dim l_datStagingFileDate, l_datPlanNetFileDate As Date
            Dim l_drowproposal As DataRow
            Try
                ' Fill appends to an existing table, so the previous pass's rows are cleared
                ' first. On the first pass there is no table yet, and the empty Catch absorbs that
                ' error.
                m_dsetStagingDataSet.Tables(0).Clear()
            Catch
            End Try

            m_adpStagingDatabase = New Data.OleDb.OleDbDataAdapter(m_strSQL, l_cnnStagingDatabase)
            m_adpStagingDatabase.Fill(m_dsetStagingDataSet)
            'Null field means publish not actioned
            Dim l_strFileName, l_strStagingFile, l_strStatus, l_strFullFileName, l_strUploadFileName As String
            Dim l_strCurrentStatus, l_strNewStatus, l_strTargetStatus As String
            Dim l_adpPlanNet As OleDbDataAdapter
            Dim l_intFileID As Integer
            m_intNumberOfRecords = m_dsetStagingDataSet.Tables(0).Rows.Count
            EventLog.WriteEntry("There are " & m_intNumberOfRecords & " in the staging database ")
            For Each l_drowproposal In m_dsetStagingDataSet.Tables(0).Rows
                m_booUpdateStagingDB = False
                ' CStr of a DBNull value throws, so a null file name or id ends the whole pass
                ' through the outer Catch. A null status is read as empty text.
                l_strStagingFile = CStr(l_drowproposal("displayfilename"))
                l_intFileID = CInt(l_drowproposal("FileID"))
                'Need to know if resubmitteed
                l_strStatus = l_drowproposal.Item(m_strStagingDBControlFieldName).ToString

                l_strFileName = CStr(GetFileName(l_strStagingFile))
                l_strFullFileName = m_strDocumentStorePath & System.IO.Path.DirectorySeparatorChar & l_strFileName 'Path in the document store
                l_strUploadFileName = m_strUploadPath & System.IO.Path.DirectorySeparatorChar & l_strFileName 'path in the upload location

                'Check to see if file is in Internet docs 
                If System.IO.File.Exists(l_strFullFileName) Then
                    'File available to site, so update date
                    l_datStagingFileDate = System.IO.File.GetCreationTime(l_strFullFileName)
                    l_datPlanNetFileDate = CDate(l_drowproposal.Item("publisheddate"))
                    'Check to see if the resubmit date is after (larger) than the file time; if so, replace doc store file with upload file
                    If l_datPlanNetFileDate > l_datStagingFileDate Then
                        ' If the newer upload is missing, the record stays unconfirmed and is not
                        ' stamped.
                        If System.IO.File.Exists(l_strUploadFileName) Then
                            Try
                                System.IO.File.Delete(l_strFullFileName)
                                System.IO.File.Move(l_strUploadFileName, l_strFullFileName)
                                EventLog.WriteEntry("The file " & l_strUploadFileName & " has been moved as the publish request date is after the file date in the document store. StagingDB record id:" & l_intFileID)
                            Catch ex As Exception
                                EventLog.WriteEntry("Error occured moving file from " & l_strUploadFileName & " to " & l_strFullFileName & " . StagingDB record id:" & l_intFileID & ". Error detail : " & ex.Message)
                            End Try
                        Else
                            EventLog.WriteEntry("The file " & l_strUploadFileName & " could not be found in the upload directory. StagingDB record id:" & l_intFileID)
                        End If
                    Else
                        ' The copy in the store is at least as new as the request, so the record
                        ' can be stamped as checked.
                        m_booUpdateStagingDB = True
                    End If

                    ' The upload copy is removed only when the store copy is at least as new, as it
                    ' is not needed then. After a failed move it stays for the next pass.
                    If m_booUpdateStagingDB AndAlso System.IO.File.Exists(l_strUploadFileName) Then
                        Try
                            System.IO.File.Delete(l_strUploadFileName)
                            EventLog.WriteEntry("The file " & l_strUploadFileName & " was deleted from the upload directory. Staging DB record ID:" & l_intFileID)
                        Catch ex As Exception
                            EventLog.WriteEntry("The file " & l_strUploadFileName & " could not be deleted. StagingDB record id:" & l_intFileID & " Error Message" & ex.Message, EventLogEntryType.Error)
                        End Try
                    End If

                    'Look for filename in sql
                    'Lots of reasons why need to query PlanNet database. If the file is in the document store but not in PlanNet DB,
                    'It may be that the SQL doesnt exist (error in production) or it may be that the docupload step has worked on
                    'it; it is much more efficient to check here rather than the error files continuing to be processed every minute
                    'In the document store case, sql marked to say doc has had sql done, continue with next record
                    'in upload folder case, skipp to next record and wait for docupload to do its work
                Else
                    ' Only runs when the file is absent from the document store. The file name is
                    ' matched with a leading backslash, e.g. "\plan.pdf".
                    m_strSQL = "select * from " & m_strPlanNetProposalsTable & " where " & m_strPlanNetFileNameField & " = ?"
                    l_adpPlanNet = New OleDbDataAdapter(m_strSQL, m_strPlanNetDBConnectionString)
                    l_adpPlanNet.SelectCommand.Parameters.Add(New OleDbParameter("@FileName", "\" & l_strFileName))
                    Try
                        ' Same clearing as for the staging DataSet, so the row count below
                        ' reflects only this query.
                        m_dsetPlanNetDataSet.Tables(0).Clear()
                    Catch

                    End Try
                    l_adpPlanNet.Fill(m_dsetPlanNetDataSet)
                    ' Only exactly one matching row counts. Zero or several rows leave the staging
                    ' record unconfirmed.
                    If m_dsetPlanNetDataSet.Tables(0).Rows.Count = 1 Then
                        If System.IO.File.Exists(l_strUploadFileName) Then
                            System.IO.File.Move(l_strUploadFileName, l_strFullFileName)
                            EventLog.WriteEntry("File " & l_strUploadFileName & " has been moved to the document store as there is a record in sql DB, but no file in the document store. StagingDB record id:" & l_intFileID)
                            m_booUpdateStagingDB = True
                        Else
                            EventLog.WriteEntry("File " & l_strUploadFileName & " is present in the SQL database, but physical file is not in the document store or the upload location. File still needs to be processed by DSUpload. StagingDB record id:" & l_intFileID & " current status value: " & l_strStatus, EventLogEntryType.Error)
                        End If
                    Else
                        m_booUpdateStagingDB = False
                    End If
                End If

                ' "Last Checked: " plus a date is always longer than 11 characters, and the
                ' literal "LastChecked" is exactly 11. Any stamped status is therefore compared as
                ' "LastChecked", so a record that was stamped and is still checked is not stamped
                ' again on every pass.
                If Len(l_strStatus) > 11 Then
                    l_strCurrentStatus = "LastChecked"
                Else
                    l_strCurrentStatus = l_strStatus
                End If

                If m_booUpdateStagingDB Then
                    l_strNewStatus = "Last Checked: " & FormatDateTime(Now)
                    l_strTargetStatus = "LastChecked"
                Else
                    ' When the record could not be confirmed, its status is set back to the
                    ' configured default value.
                    l_strNewStatus = m_strStagingDBControlFieldDefaultValue
                    l_strTargetStatus = m_strStagingDBControlFieldDefaultValue
                End If

                'Form the appropriate SQL string (depends on wether the staging DB status is critera ddefault, or last checked date)
                If l_strCurrentStatus = l_strTargetStatus Then
                Else
                    ' This update runs only when the status differs from the target value. The
                    ' new status goes in as a parameter, so the configured default is a plain value.
                    m_strSQL = "update publishtable set " & m_strStagingDBControlFieldName & "=? where fileid = " & l_intFileID
                    Try
                        Dim cmd As OleDbCommand
                        cmd = l_cnnStagingDatabase.CreateCommand()
                        cmd.CommandText = m_strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.Parameters.Add(New OleDbParameter("@Status", l_strNewStatus))

                        ' The connection is opened just for this update and closed straight after.
                        ' Fill opened and closed it itself.
                        If cmd.Connection.State <> ConnectionState.Open Then
                            cmd.Connection.Open()
                        End If
                        cmd.ExecuteNonQuery()
                        cmd.Connection.Close()
                    Catch ex As Exception
                        l_cnnStagingDatabase.Close()
                        EventLog.WriteEntry("Updating staging database error. StagingDB record id:" & l_intFileID & ". SQL : " & m_strSQL & vbCrLf & " Error : " & ex.Message, EventLogEntryType.Error)
                    End Try
                End If
            Next

            'Update all address entries
            m_strSQL = "update " & m_strPlanNetProposalsTable & " set " & m_strPlanNetAddressField & " = " & m_strAddressFields
            EventLog.WriteEntry("Address SQL = " & m_strSQL)
            ' The address text is rebuilt for every row of the proposals table on every pass, even
            ' when no staging record was processed.
            Using l_cnnPlanNet As New OleDbConnection(m_strPlanNetDBConnectionString)
                Dim l_cmdPlanNet As OleDbCommand = l_cnnPlanNet.CreateCommand
                l_cmdPlanNet.Connection.ConnectionString = m_strPlanNetDBConnectionString
                l_cmdPlanNet.CommandType = CommandType.Text
                l_cmdPlanNet.CommandText = m_strSQL
                l_cmdPlanNet.Connection.Open()
                Dim l_datStart, l_datFinish As DateTime
                l_datStart = Now
                Dim l_intNumberOfAddressesUpdated As Integer = l_cmdPlanNet.ExecuteNonQuery
                l_datFinish = Now
                Dim l_lngEllapsedTime As Long
                ' Whole seconds only, so a quick update reports 0.
                l_lngEllapsedTime = DateDiff(DateInterval.Second, l_datStart, l_datFinish)
                l_cmdPlanNet.Connection.Close()
                EventLog.WriteEntry("Updated " & l_intNumberOfAddressesUpdated & " address entries in " & l_lngEllapsedTime & " seconds")
            End Using


        Catch ex As Exception
            ' Any uncaught error abandons the remaining records and the address update. The last
            ' SQL attempted is logged, and the next timer tick starts again from the first row.
            EventLog.WriteEntry("Monitor", "Fatal Error:" & ex.Message & " : SQL " & m_strSQL & " SQL Connection string : " & m_strPlanNetDBConnectionString, EventLogEntryType.Error)
        Finally
            tidyup()
        End Try


    End Function

    Private Function tidyup()

    End Function

    ''' <summary>
    ''' Returns the text after the last backslash.
    ''' </summary>
    Private Function GetFileName(ByVal v_strFileAndPath As String)
        Dim l_intPosn As Integer
        Dim l_strFileName As String
        l_intPosn = InStrRev(v_strFileAndPath, "\")
        l_strFileName = Right(v_strFileAndPath, Len(v_strFileAndPath) - l_intPosn)
        Return l_strFileName
    End Function

End Class

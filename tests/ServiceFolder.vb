''' <summary>
''' One run of the built service as the README starts it, under mono-service in a working folder of
''' its own: a copy of the service with its settings, the databases made from Schema.sql, the
''' document store and upload folders, and the event log folder.
''' </summary>
Public Class ServiceFolder
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "PlanNetMonitor." & Guid.NewGuid.ToString("N"))
    Private m_objService As Process

    Public Sub New(ByVal v_strIntervalMinutes As String)
        Directory.CreateDirectory(Folder)
        For Each l_strFile As String In {"PlanNetMonitor.exe", "Mono.Data.Sqlite.dll", "Schema.sql"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, l_strFile), Path.Combine(Folder, l_strFile))
        Next
        File.WriteAllText(Path.Combine(Folder, "PlanNetMonitor.exe.config"), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PlanNetMonitor.exe.config")).Replace("""Interval"" value=""1""", """Interval"" value=""" & v_strIntervalMinutes & """"))
        Directory.CreateDirectory(Path.Combine(Folder, "DocumentStore"))
        Directory.CreateDirectory(Path.Combine(Folder, "Upload"))
        Sql(":memory:", ".read Schema.sql")
    End Sub

    ''' <summary>Runs SQL on a database of the folder through sqlite3 and returns what it prints.</summary>
    Public Function Sql(ByVal v_strDatabase As String, ByVal v_strSQL As String) As String
        Dim l_objStart As New ProcessStartInfo("sqlite3", v_strDatabase & " """ & v_strSQL & """") With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using l_objSqlite As Process = Process.Start(l_objStart)
            Dim l_strOutput As String = l_objSqlite.StandardOutput.ReadToEnd()
            l_objSqlite.WaitForExit()
            Return l_strOutput.Trim()
        End Using
    End Function

    Public Function FilePath(ByVal v_strFolder As String, ByVal v_strFileName As String) As String
        Return Path.Combine(Folder, v_strFolder, v_strFileName)
    End Function

    ''' <summary>The event log entries written so far, one text an entry.</summary>
    Public Function Entries() As String()
        Dim l_strLog As String = Path.Combine(Folder, "eventlog")
        If Not Directory.Exists(l_strLog) Then Return New String() {}
        Return Directory.GetFiles(l_strLog, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>Starts the service, waits until the event log holds the entries looked for, then stops it.</summary>
    Public Sub RunUntil(ByVal v_fncDone As Func(Of String(), Boolean))
        Dim l_objStart As New ProcessStartInfo("mono-service", "--no-daemon -l:service.lock PlanNetMonitor.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        l_objStart.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Folder, "eventlog")
        l_objStart.EnvironmentVariables("MONO_IOMAP") = "all"
        m_objService = Process.Start(l_objStart)
        Dim l_datGiveUp As Date = Now.AddSeconds(60)
        Do Until v_fncDone(Entries()) OrElse Now > l_datGiveUp OrElse m_objService.HasExited
            Threading.Thread.Sleep(200)
        Loop
        Process.Start("kill", CStr(m_objService.Id)).WaitForExit()
        If Not m_objService.WaitForExit(10000) Then m_objService.Kill()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_objService IsNot Nothing AndAlso Not m_objService.HasExited Then m_objService.Kill()
        Directory.Delete(Folder, True)
    End Sub

End Class

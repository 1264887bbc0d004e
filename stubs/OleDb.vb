' Stand-in for the OLE DB providers (Jet 4.0 for the staging database, the PlanNet database's
' provider), which Mono does not have: its System.Data.OleDb only throws NotImplementedException.
' Compiled into the service when it is not built on Windows, it holds only the members that
' Monitor.vb calls. The file that Data Source names in the connection string is opened as an SQLite
' database through Mono.Data.Sqlite; the SQL's "?" marks take the parameters by position, and text
' joined with "+" is joined with "||", as SQLite does it.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

  Public Class OleDbConnection
    Implements IDisposable

    Private ReadOnly m_cnnSqlite As SqliteConnection

    Public Sub New(ByVal connectionString As String)
      m_cnnSqlite = New SqliteConnection(connectionString)
    End Sub

    Public Function CreateCommand() As OleDbCommand
      Return New OleDbCommand("", m_cnnSqlite)
    End Function

    Public Sub Close()
      m_cnnSqlite.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      m_cnnSqlite.Dispose()
    End Sub

  End Class

  Public Class OleDbCommand

    Public CommandType As CommandType
    Public ReadOnly Parameters As New List(Of OleDbParameter)
    Private ReadOnly m_cmdSqlite As SqliteCommand

    Friend Sub New(ByVal commandText As String, ByVal connection As SqliteConnection)
      m_cmdSqlite = New SqliteCommand(connection)
      Me.CommandText = commandText
    End Sub

    Public ReadOnly Property Connection() As SqliteConnection
      Get
        Return m_cmdSqlite.Connection
      End Get
    End Property

    ' The "+" outside the quoted literals becomes "||".
    Public Property CommandText() As String
      Get
        Return m_cmdSqlite.CommandText
      End Get
      Set(ByVal Value As String)
        Dim arrParts() As String = Split(Value, "'")
        For intPart As Integer = 0 To UBound(arrParts) Step 2
          arrParts(intPart) = Replace(arrParts(intPart), "+", "||")
        Next
        m_cmdSqlite.CommandText = Join(arrParts, "'")
      End Set
    End Property

    Public Function ExecuteNonQuery() As Integer
      Return Bound().ExecuteNonQuery()
    End Function

    ' The parameters go on unnamed and in order, so each fills the next "?".
    Friend Function Bound() As SqliteCommand
      m_cmdSqlite.Parameters.Clear()
      For Each objParameter As OleDbParameter In Parameters
        m_cmdSqlite.Parameters.Add(New SqliteParameter With {.Value = objParameter.Value})
      Next
      Return m_cmdSqlite
    End Function

  End Class

  Public Class OleDbParameter

    Public ReadOnly Value As Object

    Public Sub New(ByVal name As String, ByVal value As Object)
      Me.Value = value
    End Sub

  End Class

  Public Class OleDbDataAdapter

    Public ReadOnly SelectCommand As OleDbCommand

    Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
      SelectCommand = selectConnection.CreateCommand()
      SelectCommand.CommandText = selectCommandText
    End Sub

    Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
      Me.New(selectCommandText, New OleDbConnection(selectConnectionString))
    End Sub

    Public Function Fill(ByVal dataSet As DataSet) As Integer
      Using adpSqlite As New SqliteDataAdapter(SelectCommand.Bound())
        Return adpSqlite.Fill(dataSet)
      End Using
    End Function

  End Class

End Namespace

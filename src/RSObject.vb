Imports System.Xml

Public Class RSObject

#Region " Public enums"

  Public Enum ClassStatus
    STATUS_VALID = 1
    STATUS_INVALID = -1
  End Enum

  Public Enum ClassResult
    RESULT_SUCESSFUL = 1
    RESULT_ERROR_GENERAL = -1
  End Enum

#End Region

#Region " Constructor"

  ''' <summary>
  ''' Any failure during setup is recorded through SetError, so the object is left with
  ''' STATUS_INVALID and ErrorMessage set instead of the constructor throwing.
  ''' </summary>
  Public Sub New(ByVal v_strErrorLogName As String, ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String)

    Try
      ' Create the Error log XMLDocument
      Initialise(v_strErrorLogName, v_strErrorLogDirectory, v_strApplicationName)
    Catch Ex As Exception
      SetError(Ex.ToString)
    End Try

  End Sub

  ''' <summary>
  ''' Uses the default log name, so the file becomes "Error.Log" inside v_strErrorLogDirectory.
  ''' </summary>
  Public Sub New(ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String)

    'Instantiate the error console with the application name which hosts this object

    Try
      ' Create the Error log XMLDocument
      Initialise(m_strERROR_LOG_FILE_NAME, v_strErrorLogDirectory, v_strApplicationName)
    Catch Ex As Exception
      SetError(Ex.ToString)
    End Try

  End Sub

#End Region

#Region " Constants"

  Private Const m_strERROR_LOG_FILE_NAME_EXTENSION As String = ".Log"
  Private Const m_strERROR_LOG_FILE_NAME As String = "Error"

  Private Const m_strNODE_ERROR As String = "Error"
  Private Const m_strNODE_INFO As String = "Info"
  Private Const m_strNODE_WARNING As String = "Warning"
  Private Const m_strNODE_MESSAGE As String = "Message"
  Private Const m_strNODE_DATE As String = "Date"
  Private Const m_strNODE_TIME As String = "Time"

#End Region
   
#Region " Private Methods"

  'Description: sets an object status to invalid and sets the error 
  'message 
  Protected Sub SetError(ByVal v_strErrorMessage As String)

    'this sub should not raise an error, I'd hope	
    Status = ClassStatus.STATUS_INVALID
    ' Setting ErrorMessage also appends the message to the XML log through WriteError. If the log
    ' was never loaded, that write returns False and nothing is logged.
    ErrorMessage = v_strErrorMessage

  End Sub

  'Description: Add a new Error element to the XMLDocument
  'Returns   : True if the error was added sucessfully false otherwise
  Public Function WriteError(ByVal v_strErrorMessage As String) As Boolean

    Dim objNode As XmlNode

    Try
      'Check for an error log
      If m_objErrorLog Is Nothing Then Return False

      'Retrieve a node for the error
      objNode = GetErrorNode(m_objErrorLog.DocumentElement, v_strErrorMessage, System.DateTime.Now.ToLongDateString, System.DateTime.Now.ToLongTimeString)

      'Failure creating node
      If objNode Is Nothing Then Return False

      'Add the node to the Error log an save it
      m_objErrorLog.DocumentElement.AppendChild(objNode)
      ' The whole document is rewritten to disk on every error, so the file grows with each entry.
      Save()

      Return True
    Catch Ex As Exception
      'Not a critical within the function error it only means that 
      'the log file is not available but data access can happen unlogged
      'Log File is gone Propagate a successful write of the error log - do not log
      Return False
    End Try

  End Function

  'Description: Checks that the error log is available for an Info message
  'Returns   : False
  Public Function WriteInfo(ByVal v_strInfoMessage As String) As Boolean

    Try
      'Check for an error log
      If m_objErrorLog Is Nothing Then Return False

    Catch Ex As Exception
      'Not a critical within the function error it only means that 
      'the log file is not available but data access can happen unlogged
      'do not log because it will result an infinitive recursion (endless loop)
      Return False
    End Try

  End Function

  'Description: Checks that the error log is available for a Warning message
  'Returns   : False
  Public Function WriteWarning(ByVal v_strWarningMessage As String) As Boolean

    Try
      'Check for an error log
      If m_objErrorLog Is Nothing Then Return False

    Catch Ex As Exception
      'Not a critical within the function error it only means that 
      'the log file is not available but data access can happen unlogged
      'do not log because it will result an infinitive recursion (endless loop)
      Return False
    End Try

  End Function

  'Description : Initialises the ErrorLog Xml document
  Private Function Initialise(ByVal v_strErrorLogName As String, ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String) As Boolean

    Try
      'Store the name and directory of the ErrorLog
      m_strErrorLogName = v_strErrorLogName
      ' Name and directory must be stored before GetErrorLog, because ErrorLogPath reads them
      ' through the properties.
      m_strErrorLogDirectory = v_strErrorLogDirectory

      'Create/retrieve the error log 
      m_objErrorLog = GetErrorLog(v_strApplicationName)

      'Failure retrieving error log
      If m_objErrorLog Is Nothing Then Status = ClassStatus.STATUS_INVALID : Return False

      'Save the initialise error log
      Save()

      'Set current status to valid
      Status = ClassStatus.STATUS_VALID

      Return True

    Catch Ex As Exception
      SetError(Ex.ToString)
      Return False
    End Try

  End Function

  'Description : Retrieve the file path to the ErrorLog
  Private Function ErrorLogPath() As String

    Try
      ' For example, directory "C:\Logs" and name "Error" give "C:\Logs\Error.Log". Combine throws
      ' on a null or invalid path, so the result is then "".
      Return System.IO.Path.Combine(ErrorLogDirectory, ErrorLogFileName)
    Catch Ex As Exception
      'Failure return an empty string
      Return ""
    End Try

  End Function

  'Description : Retrieve a reference to the ErrorLog, if no error log 
  '              exists create a new xml document, returns null if there are 
  '              any errors
  Private Function GetErrorLog(ByVal v_strApplicationName As String) As XmlDocument

    Dim objDoc As XmlDocument
    Dim objNode As XmlNode

    Try
      'Create a new Xml document 
      objDoc = New XmlDocument
      ' With no resolver, Load does not fetch external DTDs or entities referenced by an existing
      ' log file.
      objDoc.XmlResolver = Nothing

      'If an error log already exists load it
      If System.IO.File.Exists(ErrorLogPath) Then
        ' An existing file keeps its own root element, so ApplicationName reports that root even
        ' if a different application name was passed in.
        objDoc.Load(ErrorLogPath)

        'Create a new XML-Document for the ErrorLog
      Else

        'Add the root node named after the application
        objNode = objDoc.CreateElement(v_strApplicationName)
        ' With a null reference node the element is inserted first and becomes the
        ' DocumentElement. The application name must be a valid XML name, or CreateElement throws
        ' and the log is Nothing.
        objDoc.InsertAfter(objNode, Nothing)

      End If

      Return objDoc

    Catch Ex As Exception
      SetError(Ex.ToString)
      Return Nothing
    End Try

  End Function

  'Description : Create an error node to be appended onto the 
  '              XMLDocument containing the message, date and time
  Private Function GetErrorNode(ByVal v_objParentNode As XmlNode, ByVal v_strMessage As String, ByVal v_strDate As String, ByVal v_strTime As String) As XmlNode

    Dim objErrorNode As XmlNode, objDetailsNode As XmlNode

    Try
      'retrieve the error node 
      objErrorNode = GetSetNode(v_objParentNode.OwnerDocument, m_strNODE_ERROR, "", False)

      ' Every node helper returns Nothing on any exception, so callers must test for Nothing
      ' rather than catch.
      If objErrorNode Is Nothing Then Return Nothing

      'Set it's details node, append it to and return the error node
      If SetDetailsNode(objErrorNode, v_strMessage, v_strDate, v_strTime) Then Return objErrorNode

      'Failure
      Return Nothing

    Catch Ex As Exception
      Return Nothing
    End Try

  End Function

  'Description : Create a details node to contain the message, date and 
  '              time information
  Private Function SetDetailsNode(ByVal v_objParent As XmlNode, ByVal v_strMessage As String, ByVal v_strDate As String, ByVal v_strTime As String) As Boolean

    Dim objMessageNode As XmlNode, objDateNode As XmlNode, objTimeNode As XmlNode

    Try
      'Retrieve the message date and time nodes
      objMessageNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_MESSAGE, v_strMessage, True)
      ' Date and time are created without CDATA, so their text is parsed as markup by InnerXml.
      objDateNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_DATE, v_strDate, False)
      objTimeNode = GetSetNode(v_objParent.OwnerDocument, m_strNODE_TIME, v_strTime, False)

      'Append the message, date and time nodes to the parent node
      v_objParent.AppendChild(objMessageNode)
      v_objParent.AppendChild(objDateNode)
      v_objParent.AppendChild(objTimeNode)
      Return True

    Catch Ex As Exception
      'Failure
      Return False
    End Try

  End Function

  'Description : Retrieve a reference to a newly created node with 
  '              the specifed value
  Private Function GetSetNode(ByVal v_objErrorLog As XmlDocument, ByVal v_strNodeName As String, ByVal v_NodeValue As String, ByVal v_blnCDATA As Boolean) As XmlNode

    Dim objNode As XmlNode, objTextNode As XmlNode

    Try

      'Create the node with the specifed property
      objNode = v_objErrorLog.CreateElement(v_strNodeName)

      'Failure creating node
      If objNode Is Nothing Then Return Nothing

      'Node has text
      If v_NodeValue <> "" Then

        'Text as CData
        If v_blnCDATA Then

          'create a new Text Node
          objTextNode = v_objErrorLog.CreateCDataSection(v_NodeValue)
          ' The message is wrapped in CDATA so that exception text with "<" or "&" is kept as
          ' literal characters.
          objNode.AppendChild(objTextNode)

          'Text as without tags
        Else
          ' InnerXml parses the value as XML, so text containing "<" or "&" can throw here and the
          ' node comes back as Nothing.
          objNode.InnerXml = v_NodeValue
        End If

      End If

      'Return the node
      Return objNode

    Catch Ex As Exception
      Return Nothing
    End Try

  End Function

  'Description : Save the current instance of the 
  '              Function ErrorLog object.
  Private Function Save() As Boolean

    Try
      ' If ErrorLogPath returned "", Save throws and this returns False.
      m_objErrorLog.Save(ErrorLogPath)
      Return True
    Catch Ex As Exception
      Return False
    End Try

  End Function

#End Region

#Region " Private Members"

  Private m_strErrorMessage As String
  Private m_strErrorLogDirectory As String
  Private m_lngStatus As ClassStatus
  Private m_objErrorLog As XmlDocument
  Private m_strErrorLogName As String

#End Region

#Region " Public properties"

  'Description: Returns the current error log name
  Public ReadOnly Property ErrorLogName() As String
    Get
      Return m_strErrorLogName
    End Get
  End Property

  'Description : Returns the current ErrorLogDirectory
  Public ReadOnly Property ErrorLogDirectory() As String
    Get
      Return m_strErrorLogDirectory
    End Get
  End Property

  'Description : Returns the current ErrorLogFileName
  Public ReadOnly Property ErrorLogFileName() As String
    Get
      ' For example, the name "Error" gives "Error.Log".
      Return ErrorLogName & m_strERROR_LOG_FILE_NAME_EXTENSION
    End Get
  End Property

  'Description : Returns the last error message
  Public Property ErrorMessage() As String
    Get
      Try
        Return m_strErrorMessage
      Catch
        Return "Error getting error message"
      End Try
    End Get
    Set(ByVal Value As String)
      m_strErrorMessage = Value
      ' Every assignment is also written to the log file, including the ones made by SetError.
      WriteError(Value)
    End Set
  End Property

  'Description : Returns the status of the ErrorLog class
  Public Property Status() As ClassStatus
    Get
      Try
        Return m_lngStatus
      Catch
        Return ClassStatus.STATUS_INVALID
      End Try
    End Get
    Set(ByVal Value As ClassStatus)
      Try
        m_lngStatus = Value
      Catch Ex As Exception
        'When the value cannot be set log the error
        ErrorMessage = Ex.ToString
        m_lngStatus = ClassStatus.STATUS_INVALID
      End Try

    End Set
  End Property

  'Description: Returns the Application Name
  Public ReadOnly Property ApplicationName() As String
    Get
      Try
        ' This returns "" when the log failed to load and DocumentElement cannot be reached.
        Return m_objErrorLog.DocumentElement.Name
      Catch Ex As Exception
        Return ""
      End Try
    End Get
  End Property

#End Region

End Class

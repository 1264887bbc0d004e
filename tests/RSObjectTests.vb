Imports System.Xml

Public Class RSObjectTests
    Implements IDisposable

    ' xunit makes a new instance for each test, so each test has a log folder of its own.
    Private ReadOnly m_strFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "RSObject." & Guid.NewGuid.ToString("N"))).FullName

    <Fact>
    Public Sub WritesErrorsIntoTheNamedLogUnderTheApplicationRoot()
        ' The first argument names the file, Caller.Log, under the given folder; the third names
        ' the root element.
        Dim l_objLog As New RSObject("Caller", m_strFolder, "CallerApp")
        Assert.Equal(RSObject.ClassStatus.STATUS_VALID, l_objLog.Status)
        ' The < and & in the message come back unchanged at the Message check, so the text is
        ' stored escaped.
        Assert.True(l_objLog.WriteError("First <failure> & more"))
        ' A second object on the same log keeps the entries and root already there.
        Assert.True(New RSObject("Caller", m_strFolder, "OtherApp").WriteError("Second failure"))

        Dim l_objDoc As New XmlDocument
        l_objDoc.Load(Path.Combine(m_strFolder, "Caller.Log"))
        ' The root comes from the first object; OtherApp on the second one does not rename it.
        Assert.Equal("CallerApp", l_objDoc.DocumentElement.Name)
        Dim l_objErrors As XmlNodeList = l_objDoc.DocumentElement.SelectNodes("Error")
        Assert.Equal(2, l_objErrors.Count)
        Assert.Equal("First <failure> & more", l_objErrors(0)("Message").InnerText)
        Assert.Equal(Today.ToLongDateString, l_objErrors(0)("Date").InnerText)
        Assert.False(String.IsNullOrEmpty(l_objErrors(0)("Time").InnerText))
        Assert.Equal("Second failure", l_objErrors(1)("Message").InnerText)
    End Sub

    <Fact>
    Public Sub AnApplicationNameThatIsNoXmlNameLeavesTheObjectInvalid()
        ' A name with spaces cannot be an XML element name.
        Dim l_objLog As New RSObject("Caller", m_strFolder, "Not a name")
        Assert.Equal(RSObject.ClassStatus.STATUS_INVALID, l_objLog.Status)
        Assert.False(l_objLog.WriteError("Lost"))
        ' No log file is made at all for an invalid object.
        Assert.Empty(Directory.GetFiles(m_strFolder))
    End Sub

    ''' <summary>
    ''' Removes the folder and its log once the test is done.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_strFolder, True)
    End Sub

End Class

Imports System.IO
Imports System.Xml
Imports Xunit

Public Class ErrorLogTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test writes App.Log into its own random
    ''' temp folder.
    ''' </summary>
    Private ReadOnly m_strDirectory As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Function ReadLog() As XmlDocument
        Dim objLog As New XmlDocument
        ' The file name the test expects is the first constructor argument with ".Log" added.
        objLog.Load(Path.Combine(m_strDirectory, "App.Log"))
        Return objLog
    End Function

    <Fact>
    Public Sub ErrorInfoAndWarningAreSavedInOrderUnderTheApplicationRoot()
        ' The arguments are the log name, the folder and the root element name.
        Dim objLog As New DalneTec.ErrorLog("App", m_strDirectory, "MyApp")

        Assert.True(objLog.WriteError("failed <here> & there"))
        Assert.True(objLog.WriteInfo("started"))
        Assert.True(objLog.WriteWarning("slow"))

        Dim objRoot As XmlElement = ReadLog().DocumentElement
        Assert.Equal("MyApp", objRoot.Name)
        Assert.Equal(3, objRoot.ChildNodes.Count)
        ' The entries are expected in call order, with each element named after the write method
        ' used.
        Dim strExpected(,) As String = {{"Error", "failed <here> & there"}, {"Info", "started"}, {"Warning", "slow"}}
        For i As Integer = 0 To 2
            Dim objEntry As XmlNode = objRoot.ChildNodes(i)
            Assert.Equal(strExpected(i, 0), objEntry.Name)
            Assert.Equal(strExpected(i, 1), objEntry("Message").InnerText)
            Assert.IsType(GetType(XmlCDataSection), objEntry("Message").FirstChild)
            ' Only non-empty values are checked, since the date and time depend on the clock.
            Assert.NotEqual("", objEntry("Date").InnerText)
            Assert.NotEqual("", objEntry("Time").InnerText)
        Next
    End Sub

    <Fact>
    Public Sub ASecondLogOnTheSameFileAppends()
        Dim objFirst As New DalneTec.ErrorLog("App", m_strDirectory, "MyApp")
        objFirst.WriteError("first")
        ' A second instance on the same file adds to the existing root instead of replacing the
        ' file.
        Dim objSecond As New DalneTec.ErrorLog("App", m_strDirectory, "MyApp")
        objSecond.WriteInfo("second")

        Dim objRoot As XmlElement = ReadLog().DocumentElement
        Assert.Equal(2, objRoot.ChildNodes.Count)
        Assert.Equal("first", objRoot.ChildNodes(0)("Message").InnerText)
        Assert.Equal("second", objRoot.ChildNodes(1)("Message").InnerText)
    End Sub

    <Fact>
    Public Sub AnApplicationNameThatIsNoXmlNameLeavesTheLogInvalid()
        ' "My App" has a space, so it is not a valid XML element name. The log is expected to be
        ' invalid, to refuse writes and to create no file.
        Dim objLog As New DalneTec.ErrorLog("App", m_strDirectory, "My App")

        Assert.Equal(DalneTec.ErrorLog.ClassStatus.STATUS_INVALID, objLog.Status)
        Assert.False(objLog.WriteError("lost"))
        Assert.False(File.Exists(Path.Combine(m_strDirectory, "App.Log")))
    End Sub
End Class

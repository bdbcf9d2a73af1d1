Imports System.Configuration
Imports System.IO
Imports Xunit

''' <summary>
''' Runs against the FTP server that the test command starts with the ftp* settings.
''' </summary>
Public Class FtpClientTests
    ''' <summary>
    ''' Shared with DSUploadTests. Only the password is a parameter, so a test can log in with a
    ''' wrong one; the other settings come from configuration.
    ''' </summary>
    Friend Shared Function NewClient(ByVal strPassword As String) As RDMFTPClient.FtpClient
        Dim config As Specialized.NameValueCollection = ConfigurationSettings.AppSettings
        Return New RDMFTPClient.FtpClient(config("ftpHost"), config("ftpPath"), config("ftpUsername"), _
                                          strPassword, CInt(config("ftpPort")))
    End Function

    <Fact>
    Public Sub RefusedLoginReturnsFalseWithTheReply()
        Dim client As RDMFTPClient.FtpClient = NewClient("wrong password")

        ' The connection stays open after a refused login, so CloseConnection can still send QUIT,
        ' and Connected then reads False.
        Assert.False(client.Login())
        Assert.StartsWith("530", client.MessageString)
        client.CloseConnection()
        Assert.False(client.Connected)
    End Sub

    <Fact>
    Public Sub MissingRemoteFileLeavesNoLocalFileAndSetsMessageString()
        Dim client As RDMFTPClient.FtpClient = NewClient(ConfigurationSettings.AppSettings("ftpPassword"))
        Dim strLocal As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

        Assert.True(client.Login())
        ' RETR is refused with 550 before File.Create runs in Transfer, so no local file appears.
        client.DownloadFile("NoSuchFile.xml", strLocal)
        Assert.False(File.Exists(strLocal))
        Assert.StartsWith("550", client.MessageString)
        ' DELE of an absent file is refused the same way, and the refusal replaces MessageString.
        client.DeleteFile("NoSuchFile.xml")
        Assert.StartsWith("550", client.MessageString)
        client.CloseConnection()
    End Sub
End Class

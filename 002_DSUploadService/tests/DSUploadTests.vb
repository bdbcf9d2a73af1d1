Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports LorneZa.OLEDBDataServices
Imports Xunit

''' <summary>
''' Each job of the service, run once through DSUpload's timer handler after OnStart, with the
''' service's own settings, against the FTP and SMTP servers and the web-service stand-in that the
''' test command starts (their logs are in RUN_DIR). Each test starts from a fresh staging
''' database and empty folders.
''' </summary>
Public Class DSUploadTests
    ''' <summary>
    ''' This is the exact text the tests expect in DSError.Log and in the mail when the publish
    ''' folder is absent; smtp.log is counted for it before and after a run.
    ''' </summary>
    Private Const m_strNoPublishFolder As String = "Error occur in DSUpload service : Folder for publish documents does not exist."

    Public Sub New()
        ' Deleting and recreating these folders empties them, so checks such as the absence of
        ' DSError.Log or of a trace file see only this test's run.
        For Each strFolder As String In New String() {"logs", "publish", "staging"}
            If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
            Directory.CreateDirectory(strFolder)
        Next
        ' File.Delete does not throw when the file is absent, so the first test on a clean machine
        ' also starts here; the schema script then starts with no existing tables.
        File.Delete("staging.db")
        RunActionQuery(File.ReadAllText("Staging.sql"))
    End Sub

    ''' <summary>
    ''' Starts the service as its host does, runs its timer handler once and stops it.
    ''' </summary>
    Private Sub RunService()
        ' OnStart, Timer1_Elapsed and OnStop are not public, so they are reached by reflection on
        ' the instance.
        Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim objOnStart As MethodInfo = GetType(DSUploadService.DSUpload).GetMethod("OnStart", Flags)
        Dim objElapsed As MethodInfo = GetType(DSUploadService.DSUpload).GetMethod("Timer1_Elapsed", Flags)
        Dim objOnStop As MethodInfo = GetType(DSUploadService.DSUpload).GetMethod("OnStop", Flags)
        Dim objService As New DSUploadService.DSUpload
        ' The empty String array is wrapped in an Object array because a bare String() would be
        ' taken as the argument list itself, giving zero arguments where OnStart takes one.
        objOnStart.Invoke(objService, New Object() {New String() {}})
        ' Sender and event arguments are both Nothing, and Invoke runs the handler on this thread,
        ' so one whole job has finished before the asserts run.
        objElapsed.Invoke(objService, New Object() {Nothing, Nothing})
        objOnStop.Invoke(objService, Nothing)
    End Sub

    Private Function LoggedIn() As RDMFTPClient.FtpClient
        ' This passes the configured password, unlike the wrong-password login test.
        Dim client As RDMFTPClient.FtpClient = FtpClientTests.NewClient(ConfigurationSettings.AppSettings("ftpPassword"))
        Assert.True(client.Login())
        Return client
    End Function

    ''' <summary>
    ''' The file's text on the FTP server, or Nothing when the server does not send it.
    ''' </summary>
    Private Function RemoteText(ByVal strName As String) As String
        Dim client As RDMFTPClient.FtpClient = LoggedIn()
        ' A random temp name means no older file can make a failed download look like a success:
        ' DownloadFile creates the local file only once the server starts sending.
        Dim strLocal As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        client.DownloadFile(strName, strLocal)
        client.CloseConnection()
        If Not File.Exists(strLocal) Then Return Nothing
        Return File.ReadAllText(strLocal)
    End Function

    Private Function Count(ByVal strLog As String, ByVal strText As String) As Integer
        ' The log is split on the text and the pieces are counted less one. For example, "a X b X"
        ' split on "X" gives 3 pieces, so 2 matches. The logs in RUN_DIR outlive each test, so
        ' tests compare counts taken before and after a run.
        Return Split(File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("RUN_DIR"), strLog)), strText).Length - 1
    End Function

    <Fact>
    Public Sub ReturnedStatusFileIsAppliedAndTraced()
        ' Row 7 starts at status 1 and row 8 at status 3. A ServiceStatus of 1 is what the service
        ' must see for it to take up a returned file.
        RunActionQuery("Insert into TblPublish(FileID, FilePath, PublishStatus) values (7, ""./publish/7.pdf"", 1)")
        RunActionQuery("Insert into TblPublish(FileID, FilePath, PublishStatus) values (8, ""./publish/8.pdf"", 3)")
        RunActionQuery("INSERT INTO TblWebServiceStatus(ServiceStatus, LastExecuted) VALUES (1,Now())")
        ' UploadFile stores a file under its own name, so the file is named UpdateStagingData.xml
        ' inside a fresh random folder.
        Dim strReturned As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName, "UpdateStagingData.xml")
        ' The elements follow dsUpdateStaging: the DataSet name as the root, with one
        ' VTblUpdateStaging element per row holding FileID and PublishStatus.
        File.WriteAllText(strReturned, "<dsUpdateStaging><VTblUpdateStaging><FileID>7</FileID><PublishStatus>1</PublishStatus></VTblUpdateStaging>" & _
                                       "<VTblUpdateStaging><FileID>8</FileID><PublishStatus>3</PublishStatus></VTblUpdateStaging></dsUpdateStaging>")
        Dim client As RDMFTPClient.FtpClient = LoggedIn()
        client.UploadFile(strReturned)
        client.CloseConnection()

        RunService()

        ' The test expects a returned status of 1 to leave row 7 at 2, and a returned 3 to leave
        ' row 8 at 4, each with a StatusDate.
        Assert.Equal(1, RunScalarQuery("Select count(*) from TblPublish where FileID = 7 and PublishStatus = 2 and StatusDate is not null"))
        Assert.Equal(1, RunScalarQuery("Select count(*) from TblPublish where FileID = 8 and PublishStatus = 4 and StatusDate is not null"))
        Assert.Equal(1, RunScalarQuery("Select count(*) from PublishAuditEvents where FileID = 7 and OldStatus = 1 and NewStatus = 2"))
        Assert.Equal(1, RunScalarQuery("Select count(*) from PublishAuditEvents where FileID = 8 and OldStatus = 3 and NewStatus = 4"))
        Assert.Equal(0, RunScalarQuery("Select ServiceStatus from TblWebServiceStatus"))
        ' Nothing comes back because the server refuses RETR once the service has removed the
        ' returned file.
        Assert.Null(RemoteText("UpdateStagingData.xml"))
        Assert.False(File.Exists("./staging/UpdateStagingData.xml"))
        ' The trace file is named by day, month and two-digit year.
        Dim strTrace As String = File.ReadAllText("./logs/DSUpload" & Date.Now.ToString("ddMMyy") & ".txt")
        Assert.Contains("7- Update staging database with returned XML file and set ServiceStatus flag = 0.", strTrace)
        Assert.Contains("19- DSUpload service completed successfully", strTrace)
    End Sub

    <Fact>
    Public Sub PublishedDocumentsAndMetadataAreUploadedAndTheWebServiceStarted()
        ' The FTP server's folder persists across tests, so a new GUID name ensures that the text
        ' read back was uploaded by this run.
        Dim strDocument As String = Guid.NewGuid().ToString("N") & ".txt"
        File.WriteAllText("./publish/" & strDocument, "published document")
        RunActionQuery("Insert into TblPublish(FileID, FilePath, PublishStatus) values (1, ""./publish/" & strDocument & """, 1)")
        ' FileID 2 points to a file that is not there; the test expects it to be left out of the
        ' metadata and to get no audit event.
        RunActionQuery("Insert into TblPublish(FileID, FilePath, PublishStatus) values (2, ""./publish/missing.txt"", 1)")
        Dim client As RDMFTPClient.FtpClient = LoggedIn()
        ' The old metadata file is removed first, so the copy read afterwards comes from this run.
        ' If the file is absent, the refusal only sets MessageString.
        client.DeleteFile("DSUploadMetaData.xml")
        client.CloseConnection()
        Dim intCalls As Integer = Count("webservice.log", "StartService")

        RunService()

        Assert.Equal("published document", RemoteText(strDocument))
        Dim strMetaData As String = RemoteText("DSUploadMetaData.xml")
        Assert.Contains("<FileID>1</FileID>", strMetaData)
        Assert.DoesNotContain("<FileID>2</FileID>", strMetaData)
        ' After an accepted upload the local metadata file is gone. Compare
        ' RefusedUploadKeepsTheBatchForALaterRun, where it stays.
        Assert.False(File.Exists("./publish/DSUploadMetaData.xml"))
        Assert.Equal(1, RunScalarQuery("Select count(*) from PublishAuditEvents where FileID = 1 and NewStatus = 1"))
        Assert.Equal(0, RunScalarQuery("Select count(*) from PublishAuditEvents where FileID = 2"))
        Assert.Equal(1, RunScalarQuery("Select count(*) from TblWebServiceStatus where ServiceStatus = 1 and LastExecuted is not null"))
        Assert.Equal(intCalls + 1, Count("webservice.log", "StartService"))
    End Sub

    <Fact>
    Public Sub StallEmailIsSentOnlyOnceTheFlagIsSetOverTwoHours()
        Dim strSubject As String = "Subject: " & ConfigurationSettings.AppSettings("wssubject")
        Dim intSent As Integer = Count("smtp.log", strSubject)
        RunActionQuery("INSERT INTO TblWebServiceStatus(ServiceStatus, LastExecuted) VALUES (1, datetime('now', 'localtime', '-119 minutes'))")
        RunService()
        Assert.Equal(intSent, Count("smtp.log", strSubject))

        ' At 121 minutes the flag is over two hours old, so exactly one more mail is expected.
        RunActionQuery("UPDATE TblWebServiceStatus SET LastExecuted = datetime('now', 'localtime', '-121 minutes')")
        RunService()
        Assert.Equal(intSent + 1, Count("smtp.log", strSubject))
        Assert.False(File.Exists("./logs/DSError.Log"))
    End Sub

    <Fact>
    Public Sub MissingPublishFolderIsLoggedAndEmailed()
        ' A non-recursive delete is enough because the constructor left the folder empty.
        Directory.Delete("publish")
        Dim intSent As Integer = Count("smtp.log", m_strNoPublishFolder)

        RunService()

        Assert.Contains(m_strNoPublishFolder, File.ReadAllText("./logs/DSError.Log"))
        Assert.Equal(intSent + 1, Count("smtp.log", m_strNoPublishFolder))
    End Sub

    <Fact>
    Public Sub RefusedUploadKeepsTheBatchForALaterRun()
        ' A folder of the metadata file's name on the server makes it refuse the upload.
        Dim strRemote As String = Path.Combine(Environment.GetEnvironmentVariable("RUN_DIR"), "ftp", "DSUploadMetaData.xml")
        ' A file of this name left by an earlier upload is removed so that a folder can be created
        ' in its place.
        File.Delete(strRemote)
        Directory.CreateDirectory(strRemote)
        RunActionQuery("Insert into TblPublish(FileID, FilePath, PublishStatus) values (5, ""./publish/5.pdf"", 3)")
        ' Finally removes the folder even if the run throws, so later tests can upload the
        ' metadata file again.
        Try
            RunService()
        Finally
            Directory.Delete(strRemote)
        End Try

        Assert.True(File.Exists("./publish/DSUploadMetaData.xml"))
        ' No status row means the web service was not started for a batch that failed to upload.
        Assert.Equal(0, RunScalarQuery("Select count(*) from TblWebServiceStatus"))
        ' The server's 550 refusal is expected to reach the error log.
        Assert.Contains("550", File.ReadAllText("./logs/DSError.Log"))
    End Sub

    <Fact>
    Public Sub TimerWaitsForOnStart()
        Dim objService As New DSUploadService.DSUpload
        ' The service is built without OnStart. After half a second no trace file exists, which
        ' shows that the timer has not run.
        Threading.Thread.Sleep(500)
        Assert.False(File.Exists("./logs/DSUpload" & Date.Now.ToString("ddMMyy") & ".txt"))
    End Sub
End Class

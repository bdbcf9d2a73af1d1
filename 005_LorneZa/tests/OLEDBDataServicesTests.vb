Imports System.IO
Imports LorneZa.OLEDBDataServices
Imports Xunit

''' <summary>
''' Each test starts from a fresh staging database, made from DSUploadService's Staging.sql, in the
''' file that the dbStaging setting names.
''' </summary>
Public Class OLEDBDataServicesTests
    Public Sub New()
        ' Deleting the database file lets Staging.sql build every table from nothing for each
        ' test.
        File.Delete("LorneZaTests.db")
        RunActionQuery(File.ReadAllText("Staging.sql"))
    End Sub

    <Fact>
    Public Sub ActionQueriesUpdateWithNowAndInsert()
        RunActionQuery("Insert into TblPublish(FileID, FilePath, PublishStatus) values (7, ""./a.pdf"", 1)")
        RunActionQuery("Update TblPublish SET PublishStatus = 2, StatusDate=Now() Where FileID = 7")
        RunActionQuery("Insert into PublishAuditEvents(FileID, OldStatus, NewStatus) values (7,1,2)")

        Dim ds As New DataSet
        ' RunDatasetQuery is expected to return 0 on success.
        Assert.Equal(0, RunDatasetQuery("Select * from TblPublish", ds))
        Dim row As DataRow = ds.Tables(0).Rows(0)
        Assert.Equal(2, CInt(row("PublishStatus")))
        ' A minute either side allows for the time the queries take.
        Assert.InRange(CDate(row("StatusDate")), Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.Equal(1, RunScalarQuery("Select count(*) from PublishAuditEvents where NewStatus = 2"))
    End Sub

    <Fact>
    Public Sub Query1FormReturnsOnlyQualifyingRowsLowestFileIDFirst()
        ' Row 2 has an empty path and rows 3 and 4 have statuses 2 and 4, so 9, 8 and 5 qualify.
        ' In FileID order these are 5, 8, 9, and TOP 2 keeps 5 and 8.
        For Each strValues As String In New String() {"9, ""./9.pdf"", 1", "2, """", 1", "3, ""./3.pdf"", 2", _
                                                      "4, ""./4.pdf"", 4", "8, ""./8.pdf"", 3", "5, ""./5.pdf"", 1"}
            RunActionQuery("Insert into TblPublish(FileID, FilePath, PublishStatus) values (" & strValues & ")")
        Next

        Dim ds As New DataSet
        Assert.Equal(0, RunDatasetQuery("SELECT TOP 2 * from TblPublish WHERE FilePath <>  """" and PublishStatus not in (2,4) Order BY FileID", ds))
        ' CLng is used because SQLite returns integers as 64-bit values.
        Assert.Equal(New Long() {5, 8}, ds.Tables(0).Select().Select(Function(r) CLng(r("FileID"))).ToArray())
    End Sub

    <Fact>
    Public Sub RefusedSqlReturnsTheEngineErrorCode()
        ' A refused query is expected to return the engine's error code rather than throw.
        Assert.NotEqual(0, RunDatasetQuery("Select * from NoSuchTable", New DataSet))
    End Sub

    <Fact>
    Public Sub FailedActionAndScalarQueriesCloseTheirConnection()
        Dim intOpen As Integer = OpenHandles()
        Assert.ThrowsAny(Of Exception)(Sub() RunActionQuery("Insert into NoSuchTable(FileID) values (1)"))
        ' A text result is expected to make RunScalarQuery throw.
        Assert.ThrowsAny(Of Exception)(Sub() RunScalarQuery("Select 'not a number'"))
        ' An unchanged handle count shows that both failing calls closed the database file.
        Assert.Equal(intOpen, OpenHandles())
    End Sub

    ''' <summary>
    ''' How many of this process's open files are the test database.
    ''' </summary>
    Private Shared Function OpenHandles() As Integer
        Dim strDatabase As String = Path.GetFullPath("LorneZaTests.db")
        ' Each entry in /proc/self/fd is a link to an open file, so the entries whose target is
        ' the database's full path are counted; this works only on Linux.
        Return Directory.GetFiles("/proc/self/fd").Count(Function(f) Mono.Unix.UnixPath.TryReadLink(f) = strDatabase)
    End Function
End Class

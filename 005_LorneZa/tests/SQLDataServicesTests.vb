Imports System.Data.SqlClient
Imports LorneZa.SQLDataServices
Imports Xunit

''' <summary>
''' Runs against the SQL Server stand-in that the test command starts on the procedures in
''' tests/procedures. Each test starts from an empty People table.
''' </summary>
Public Class SQLDataServicesTests
    ''' <summary>
    ''' One connection, built from the dbSqlServer setting, serves every call in the test.
    ''' </summary>
    Private ReadOnly m_objCon As SqlConnection = NewConnection("dbSqlServer")

    Public Sub New()
        ' The table is emptied, then four people are added. Dee gets DBNull.Value, so her score is
        ' NULL.
        RunSPExecuteNonQuery("ResetPeople", Nothing, m_objCon)
        AddPerson("Ann", 7.5)
        AddPerson("Bob", 3.0)
        AddPerson("Cy", 9.25)
        AddPerson("Dee", DBNull.Value)
    End Sub

    Private Sub AddPerson(ByVal strName As String, ByVal objScore As Object)
        Dim prms() As SqlParameter = {New SqlParameter("@Name", strName), New SqlParameter("@Score", objScore)}
        Assert.Equal(0, RunSPExecuteNonQuery("AddPerson", prms, m_objCon))
    End Sub

    <Fact>
    Public Sub InsertedRowsAreCountedAndQueried()
        ' CountPeople is expected to count the four rows added by the constructor.
        Assert.Equal(4, RunSPReturnScalarValue("CountPeople", Nothing, m_objCon))

        Dim dt As New DataTable
        ' With a minimum of 5, Ann (7.5) and Cy (9.25) qualify; Bob's 3 and Dee's NULL do not. Ids
        ' 1 and 3 follow insertion order, with Bob as 2.
        Dim prms() As SqlParameter = {New SqlParameter("@MinScore", 5)}
        Assert.Equal(0, RunSPReturnDataTable(dt, "PeopleAbove", prms, m_objCon))
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(New Object() {1L, "Ann", 7.5}, dt.Rows(0).ItemArray)
        Assert.Equal(New Object() {3L, "Cy", 9.25}, dt.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub DataRowTakesOneRowAndThrowsOnTwo()
        ' The row comes from an empty table, and the test expects the call to fill it from the
        ' procedure's single result row.
        Dim dr As DataRow = New DataTable().NewRow()
        RunSPReturnDataRow(dr, "PersonByName", New SqlParameter() {New SqlParameter("@Name", "Dee")}, m_objCon)
        Assert.Equal("Dee", dr("Name"))
        Assert.Equal(DBNull.Value, dr("Score"))

        ' A second Dee makes the procedure return two rows, which is expected to throw with the
        ' count in the message.
        AddPerson("Dee", 1.0)
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() RunSPReturnDataRow(dr, "PersonByName", New SqlParameter() {New SqlParameter("@Name", "Dee")}, m_objCon))
        Assert.Contains("{2} records returned", ex.Message)
    End Sub

    <Fact>
    Public Sub UnknownProcedureThrowsNamingIt()
        ' The exception is expected to carry both the procedure name and the server's text.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() RunSPExecuteNonQuery("NoSuchProcedure", Nothing, m_objCon))
        Assert.Contains("NoSuchProcedure", ex.Message)
        Assert.Contains("Could not find stored procedure", ex.Message)
    End Sub
End Class

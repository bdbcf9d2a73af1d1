' Runs plain-text SQL against the OLE DB connection string stored under the "dbStaging" app
' setting, in three ways: action, scalar and DataSet fill. Each method opens its own connection
' and closes and disposes it in a Finally block, so calls share no state and may be made in any
' order.
Imports System.Data.OleDb

Public Class OLEDBDataServices
    Public Shared Sub RunActionQuery(ByVal strsql As String)
        Dim objCon As New OleDbConnection(System.Configuration.ConfigurationSettings.AppSettings("dbStaging"))
        Dim objCommand As New OleDbCommand(strsql, objCon)
        objCommand.CommandType = CommandType.Text
        objCon.Open()
        Try
            objCommand.ExecuteNonQuery()
        Finally
            objCommand.Dispose()
            objCon.Close()
            objCon.Dispose()
        End Try

        objCommand = Nothing
        objCon = Nothing
    End Sub

    ''' <summary>
    ''' The first column of the first row is converted to Integer on assignment, so the query must
    ''' return a value that converts to a whole number.
    ''' </summary>
    Public Shared Function RunScalarQuery(ByVal strsql As String) As Integer
        Dim objCon As New OleDbConnection(System.Configuration.ConfigurationSettings.AppSettings("dbStaging"))
        Dim objCommand As New OleDbCommand(strsql, objCon)
        objCommand.CommandType = CommandType.Text
        objCon.Open()
        Try
            RunScalarQuery = objCommand.ExecuteScalar()
        Finally
            objCommand.Dispose()
            objCon.Close()
            objCon.Dispose()
        End Try
        objCommand = Nothing
        objCon = Nothing
    End Function
    Public Shared Function RunDatasetQuery(ByVal strsql As String, ByRef ObjDataSet As DataSet) As Integer
        Dim objCon As New OleDbConnection(System.Configuration.ConfigurationSettings.AppSettings("dbStaging"))
        Dim objCommand As New OleDbCommand(strsql, objCon)
        objCommand.CommandType = CommandType.Text
        objCon.Open()
        Try
            Dim oDataAdapter As New OleDbDataAdapter
            oDataAdapter.SelectCommand = objCommand
            ' Fill adds tables and rows to the caller's DataSet, which must already exist, rather
            ' than replacing it.
            oDataAdapter.Fill(ObjDataSet)
            RunDatasetQuery = 0
        Catch oExc As OleDbException
            RunDatasetQuery = oExc.ErrorCode
        Finally
            objCommand.Dispose()
            objCon.Close()
            objCon.Dispose()
        End Try
    End Function
End Class

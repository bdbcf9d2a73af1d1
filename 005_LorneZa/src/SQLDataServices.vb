''' <summary>
''' Runs stored procedures on a connection the caller supplies, usually one built by NewConnection
''' from an app setting. Each public method builds a command with CreateStoredProcCommand and then
''' hands it to one of the private runners. RunSp and RunScalarQuerySP open the connection only if
''' it is closed, and always close it afterwards. Errors from execution are rethrown as a plain
''' Exception whose message holds the procedure name and the original message.
''' </summary>
Public Class SQLDataServices
    Public Shared Function RunSPReturnDataTable(ByRef dtToPop As DataTable, ByVal sSPName As String, ByRef ParamsToUse() As SqlClient.SqlParameter, ByRef ConToUse As SqlClient.SqlConnection) As Integer
        Dim comToUse As SqlClient.SqlCommand = CreateStoredProcCommand(sSPName, ParamsToUse, ConToUse)
        RunSPReturnDataTable = RunSp(dtToPop, comToUse)
    End Function
    Public Shared Function RunSPExecuteNonQuery(ByVal sSPName As String, ByRef ParamsToUse() As SqlClient.SqlParameter, ByRef contouse As SqlClient.SqlConnection) As Integer
        Dim comToUse As SqlClient.SqlCommand = CreateStoredProcCommand(sSPName, ParamsToUse, contouse)
        RunSPExecuteNonQuery = RunSp(comToUse)
    End Function
    Public Shared Function RunSPReturnScalarValue(ByVal sSPName As String, ByRef ParamsToUse() As SqlClient.SqlParameter, ByRef contouse As SqlClient.SqlConnection) As Integer
        Dim comToUse As SqlClient.SqlCommand = CreateStoredProcCommand(sSPName, ParamsToUse, contouse, False)
        RunSPReturnScalarValue = RunScalarQuerySP(comToUse)
    End Function
    ''' <summary>
    ''' The row's parent table is cleared and refilled. Exactly one result row replaces dr with that
    ''' row, zero rows leave dr as it was, and two or more throw.
    ''' </summary>
    Public Shared Function RunSPReturnDataRow(ByRef dr As DataRow, ByVal sSPName As String, ByRef ParamsToUse() As SqlClient.SqlParameter, ByRef contouse As SqlClient.SqlConnection) As Integer
        Dim dt As DataTable
        dt = dr.Table
        dt.Clear()
        RunSPReturnDataRow = RunSPReturnDataTable(dt, sSPName, ParamsToUse, contouse)
        If dt.Rows.Count > 1 Then
            Throw New Exception("{" & dt.Rows.Count.ToString & "} records returned when expecting a single row" & vbCr & vbLf & "stored procedure {" & sSPName & "}")
        ElseIf dt.Rows.Count > 0 Then
            dr = dt.Rows(0)
        End If
    End Function
    Public Shared Function NewConnection(ByVal cAppSetting As String) As SqlClient.SqlConnection
        Dim cConstr As String
        cConstr = Configuration.ConfigurationSettings.AppSettings(cAppSetting)
        NewConnection = New SqlClient.SqlConnection(cConstr)
    End Function
    ''' <summary>
    ''' The return-value parameter is added by default. RunSp reads it after execution, so both
    ''' RunSp overloads depend on blnSPReturnVal staying True.
    ''' </summary>
    Private Shared Function CreateStoredProcCommand(ByVal sprocName As String, ByVal parameters() As SqlClient.SqlParameter, ByVal contoUse As SqlClient.SqlConnection, Optional ByVal blnSPReturnVal As Boolean = True)
        Dim comm As New SqlClient.SqlCommand(sprocName, contoUse)
        comm.CommandType = System.Data.CommandType.StoredProcedure
        ' A Nothing array means the procedure takes no parameters; the caller's SqlParameter
        ' objects are added to this command's collection as they are.
        If Not (parameters Is Nothing) Then
            Dim prm As SqlClient.SqlParameter
            For Each prm In parameters
                comm.Parameters.Add(prm)
            Next
        End If
        If (blnSPReturnVal) Then
            comm.Parameters.Add("@RETURN_VALUE", SqlDbType.Int).Direction = System.Data.ParameterDirection.ReturnValue
        End If
        Return comm
    End Function
    ''' <summary>
    ''' A connection that is already open, or in any state other than Closed, is left alone and is
    ''' not opened again.
    ''' </summary>
    Private Shared Function CheckAndOpen(ByRef aCon As SqlClient.SqlConnection)
        If aCon.State = ConnectionState.Closed Then aCon.Open()
    End Function
    Private Shared Function RunScalarQuerySP(ByRef sptorun As SqlClient.SqlCommand) As Integer
        With sptorun
            CheckAndOpen(.Connection)
            Try
                ' No @RETURN_VALUE exists here, so the result is the first column of the first
                ' row, converted to Integer.
                RunScalarQuerySP = sptorun.ExecuteScalar
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure {" & sptorun.CommandText & "}" & vbCr & vbLf & ex.Message)
            Finally
                ' The connection is closed even if the caller opened it beforehand, so it ends up
                ' closed after every call.
                sptorun.Connection.Close()
            End Try
        End With
    End Function
    Private Shared Function RunSp(ByRef sptorun As SqlClient.SqlCommand) As Integer
        With sptorun
            CheckAndOpen(.Connection)
            Try
                sptorun.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure {" & sptorun.CommandText & "}" & vbCr & vbLf & ex.Message)
            Finally
                sptorun.Connection.Close()

            End Try
            ' The return value is read after the connection closes; by then ExecuteNonQuery has
            ' finished and the value is already set.
            RunSp = sptorun.Parameters("@RETURN_VALUE").Value
        End With
    End Function
    Private Shared Function RunSp(ByRef PopDataTable As DataTable, ByRef commandToUse As SqlClient.SqlCommand) As Integer
        Dim SqlAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

        With commandToUse
            CheckAndOpen(.Connection)
            Try
                SqlAdapter.SelectCommand = commandToUse
                SqlAdapter.Fill(PopDataTable)
            Catch ex As Exception
                Throw New Exception("Error executing stored procedure {" & commandToUse.CommandText & "}" & vbCr & vbLf & ex.Message)
            Finally
                commandToUse.Connection.Close()
            End Try
            ' Fill has consumed and closed its reader by this point, so the procedure's RETURN
            ' value is available here.
            RunSp = commandToUse.Parameters("@RETURN_VALUE").Value
        End With
    End Function
End Class

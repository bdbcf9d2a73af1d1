' Stand-in for the OLE DB client, which Mono does not implement: only the members that
' LorneZa.OLEDBDataServices calls. It hands the work on to SQLite (Mono.Data.Sqlite) on the file
' that the connection string's Data Source names, and turns only what SQLite lacks of the given
' Jet SQL: "SELECT TOP n ..." becomes "SELECT ... LIMIT n", and Now() the current local date and
' time. An error of the engine surfaces as an OleDbException with SQLite's error code.
' LorneZa compiles it in only when not building on Windows; it then wins over Mono's types.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim objBuilder As New DbConnectionStringBuilder()
            objBuilder.ConnectionString = connectionString
            Connection = New SqliteConnection("Data Source=" & CStr(objBuilder("Data Source")))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose()
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Command As SqliteCommand
        ' Only CommandType.Text is given, which is how SQLite takes every command.
        Public Property CommandType As CommandType

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Dim strSql As String = Regex.Replace(sql, "\bNow\(\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
            Dim objTop As Match = Regex.Match(strSql, "^(\s*SELECT\s+)TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If objTop.Success Then
                strSql = objTop.Groups(1).Value & objTop.Groups(3).Value & " LIMIT " & objTop.Groups(2).Value
            End If
            Command = New SqliteCommand(strSql, connection.Connection)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return OleDbException.Engine(AddressOf Command.ExecuteNonQuery)
        End Function

        Public Function ExecuteScalar() As Object
            Return OleDbException.Engine(AddressOf Command.ExecuteScalar)
        End Function

        Public Sub Dispose()
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return OleDbException.Engine(Function() New SqliteDataAdapter(SelectCommand.Command).Fill(dataSet))
        End Function
    End Class

    Public Class OleDbException
        Inherits DbException

        Public Sub New(ByVal message As String, ByVal errorCode As Integer)
            MyBase.New(message, errorCode)
        End Sub

        Friend Shared Function Engine(Of T)(ByVal work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, CInt(ex.ErrorCode))
            End Try
        End Function
    End Class
End Namespace

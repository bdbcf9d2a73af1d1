''' <summary>
''' Typed DataSet for the returned status file UpdateStagingData.xml: one VTblUpdateStaging row per
''' document, with the status the remote server returned for it.
''' </summary>
Public Class dsUpdateStaging
    Inherits DataSet

    Public Sub New()
        MyBase.New("dsUpdateStaging")
        ' Adding the table here gives the DataSet its schema before any data is read into it, so
        ' VTblUpdateStaging rows get these two Integer columns.
        Tables.Add(New VTblUpdateStagingDataTable)
    End Sub

    Public Class VTblUpdateStagingDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("VTblUpdateStaging")
            Columns.Add("FileID", GetType(Integer))
            Columns.Add("PublishStatus", GetType(Integer))
        End Sub

        ''' <summary>
        ''' Together with NewRowFromBuilder, this makes every row the table creates a
        ''' VTblUpdateStagingRow, so callers can cast rows and use the typed properties below.
        ''' </summary>
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(VTblUpdateStagingRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New VTblUpdateStagingRow(builder)
        End Function
    End Class

    Public Class VTblUpdateStagingRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property FileID() As Integer
            Get
                ' CInt of DBNull.Value throws InvalidCastException, so a row whose FileID is empty
                ' cannot be read through this property; PublishStatus behaves the same way.
                Return CInt(Me("FileID"))
            End Get
        End Property

        Public ReadOnly Property PublishStatus() As Integer
            Get
                Return CInt(Me("PublishStatus"))
            End Get
        End Property
    End Class
End Class

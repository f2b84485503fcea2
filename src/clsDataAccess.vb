''' <summary>
''' Runs SQL on db. BackgroundWorker1_DoWork closes db after every run, so each method opens it
''' again when it is closed. SQL errors reach the caller.
''' </summary>
Public Class clsDataAccess
    Private Function NewCommand(ByVal lSql As String) As SqlClient.SqlCommand
        If db.State = ConnectionState.Closed Then db.Open()
        Return New SqlClient.SqlCommand(lSql, db)
    End Function

    Public Function GetRecords(ByVal lSql As String) As SqlClient.SqlDataReader
        Return NewCommand(lSql).ExecuteReader()
    End Function

    ''' <summary>The first value of the first row.</summary>
    Public Function GetRecordsCount(ByVal lSql As String) As Integer
        Return NewCommand(lSql).ExecuteScalar()
    End Function

    ''' <summary>Runs a statement with lTimeout seconds to finish (0: no limit).</summary>
    Public Function InsertUpdateDeleteRecord(ByVal lSql As String, ByVal lTimeout As Integer) As Integer
        Dim lCommand = NewCommand(lSql)
        lCommand.CommandTimeout = lTimeout
        Return lCommand.ExecuteNonQuery()
    End Function

    Public Function ExecuteDataTable(ByVal lSql As String) As DataTable
        Dim lTable As New DataTable
        Using lAdapter As New SqlClient.SqlDataAdapter(NewCommand(lSql))
            lAdapter.Fill(lTable)
        End Using
        Return lTable
    End Function
End Class

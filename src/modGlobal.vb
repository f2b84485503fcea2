''' <summary>
''' Globals shared by the forms: the settings read from ServerDetail.txt, the database connection
''' and the data access object that every query goes through.
''' </summary>
Module modGlobal
    Public gAppName As String
    ' Upload interval in hours, as typed in ServerDetails.
    Public gInterval As String
    Public gBranchCode As String
    Public db As New SqlClient.SqlConnection
    Public gda As New clsDataAccess

    ''' <summary>
    ''' Reads ServerDetail.txt (server, database, user, password, branch code, interval: one per
    ''' line), sets gBranchCode and gInterval, and opens db. False when the database can't be opened.
    ''' </summary>
    Public Function Connect() As Boolean
        Try
            Dim lDetail() As String = File.ReadAllLines(Application.StartupPath & "\ServerDetail.txt")
            gBranchCode = lDetail(4).Trim
            gInterval = lDetail(5).Trim
            Dim lBuilder As New SqlClient.SqlConnectionStringBuilder
            lBuilder.DataSource = lDetail(0).Trim
            lBuilder.InitialCatalog = lDetail(1).Trim
            lBuilder.UserID = lDetail(2).Trim
            lBuilder.Password = lDetail(3)
            db = New SqlClient.SqlConnection(lBuilder.ConnectionString)
            db.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module

''' <summary>
''' Asks for the database server, database, user, password, branch code and upload interval
''' (hours), and saves them to ServerDetail.txt beside the program, one value per line, for Connect().
''' </summary>
Public Class ServerDetails
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", {txtServer.Text, txtDatabase.Text, txtUser.Text, txtPassword.Text, txtBranchCode.Text, txtInterval.Text})
        Me.Close()
    End Sub
End Class

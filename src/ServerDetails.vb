''' <summary>
''' First-start dialog: saves the server details to ServerDetail.txt, one a line, in the order
''' Connect reads them.
''' </summary>
Public Class ServerDetails
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", New String() {txtServer.Text, txtDatabase.Text, txtUserID.Text, txtPassword.Text, txtInterval.Text, txtBranchCode.Text})
        Me.Close()
    End Sub
End Class

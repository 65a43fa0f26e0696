Imports System.IO

Public Class ServerDetails
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Writes the six lines in the order Connect reads them back: server, database, user,
        ' password, branch code, interval.
        File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", {txtServer.Text, txtDatabase.Text, txtUser.Text, txtPassword.Text, txtBranchCode.Text, txtInterval.Text})
        Me.Close()
    End Sub
End Class

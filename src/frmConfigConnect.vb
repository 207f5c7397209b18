''' <summary>
''' Saves the five fields, each passed through MaHoa, as A1 to A5 under [DB1] in connect.sys beside
''' the program, then closes the form.
''' </summary>
Public Class frmConfigConnect
    Private Sub btnLuu_Click(sender As Object, e As EventArgs) Handles btnLuu.Click
        IO.File.WriteAllLines(My.Application.Info.DirectoryPath & "\connect.sys", {"[DB1]",
            "A1=" & MaHoa(txtServer.Text), "A2=" & MaHoa(txtUserID.Text), "A3=" & MaHoa(txtPassword.Text),
            "A4=" & MaHoa(txtDataSource.Text), "A5=" & MaHoa(txtServer2.Text)})
        Me.Close()
    End Sub
End Class

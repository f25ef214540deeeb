''' <summary>
''' Collects a command plus SQL and FTP credentials. The button only closes the form, and
''' FormClosing copies each control's text into AutoUpload's fields, so the values are handed over
''' however the form closes.
''' </summary>
Public Class Dati

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Close()
    End Sub

    Private Sub Dati_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        AutoUpload._command = ComboBox1.Text
        AutoUpload._userSql = TextBox1.Text
        AutoUpload._passwordSql = TextBox2.Text
        AutoUpload._password = TxtPasswordFtp.Text
        AutoUpload._user = TxtUserFTP.Text
    End Sub
End Class

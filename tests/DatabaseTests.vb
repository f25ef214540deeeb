Imports System.Reflection

' The database avvisi as the program calls it, against the SQL Server stand-in that stubs/start runs.
Public Class DatabaseTests

    Friend Const AdminUser As String = "amministratore"
    Friend Const AdminPassword As String = "admin-pw"

    Private ReadOnly _f As New AutoUpload With {._userSql = AdminUser, ._passwordSql = AdminPassword}
    Private ReadOnly _app As String = "prova" & Guid.NewGuid().ToString("N").Substring(0, 8)

    ' Calls one of the window's own private methods, as its menus and commands do.
    Friend Shared Function Chiama(f As AutoUpload, metodo As String, ParamArray args As Object()) As Object
        Return GetType(AutoUpload).GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
    End Function

    Private Function UltimaRelease(destinatario As String) As String()
        Dim args As Object() = {_app, "", destinatario}
        Dim rel As String = Chiama(_f, "OttieniRelease", args)
        Return {rel, args(1)}
    End Function

    <Fact>
    Public Sub FirstVerOfAnAppIsTheFirstRelease()
        Assert.Equal({"0", ""}, UltimaRelease("ALL"))
        Assert.Contains("Ultima release pubblicata per 'ALL' = 0", _f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub ReleaseForAllGoesToEveryImpresa()
        Chiama(_f, "aggiornaAzure", _app, "/tmp/AvvisiSetup1.2.3.4.zip", "1.2.3.4", "ALL", "1.0.0.0")

        Assert.Matches("Inserimento nuova release: id=\d+ rel=1.2.3.4 App=" & _app & " NomeFile=AvvisiSetup1.2.3.4.zip", _f.TextBox1.Text)
        Assert.Equal({"1.2.3.4", "AvvisiSetup1.2.3.4.zip"}, UltimaRelease("ALL"))
        Assert.Equal({"1.2.3.4", "AvvisiSetup1.2.3.4.zip"}, UltimaRelease("IMPRESA9"))
    End Sub

    <Fact>
    Public Sub ReleaseForOneImpresaGoesToItAlone()
        Chiama(_f, "aggiornaAzure", _app, "/tmp/AvvisiSetup1.0.0.1.zip", "1.0.0.1", "ALL", "1.0.0.0")
        Chiama(_f, "aggiornaAzure", _app, "/tmp/AvvisiSetup2.0.0.0.zip", "2.0.0.0", "IMPRESA1", "1.0.0.0")

        Assert.Equal({"2.0.0.0", "AvvisiSetup2.0.0.0.zip"}, UltimaRelease("impresa1"))
        Assert.Equal({"1.0.0.1", "AvvisiSetup1.0.0.1.zip"}, UltimaRelease("ALL"))
        Assert.Equal({"1.0.0.1", "AvvisiSetup1.0.0.1.zip"}, UltimaRelease("IMPRESA2"))
    End Sub

    <Fact>
    Public Sub WrongSqlPasswordCancels()
        _f._passwordSql = "sbagliata"

        Assert.Equal("-1", UltimaRelease("ALL")(0))
        Assert.Contains("Errore valutazione rel. Annullato", _f.TextBox1.Text)
    End Sub

End Class

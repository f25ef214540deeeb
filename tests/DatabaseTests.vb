' The database avvisi as the program calls it, against the SQL Server stand-in that stubs/start runs.
Public Class DatabaseTests

    Private ReadOnly _f As AutoUpload = Amministratore()
    Private ReadOnly _app As String = "prova" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Private Function UltimaRelease(destinatario As String) As String()
        Return Aiuti.UltimaRelease(_f, _app, destinatario)
    End Function

    <Fact>
    Public Sub FirstVerOfAnAppIsTheFirstRelease()
        ' An app with no release row yet comes back as release "0" with an empty file name.
        Assert.Equal({"0", ""}, UltimaRelease("ALL"))
        Assert.Contains("Ultima release pubblicata per 'ALL' = 0", _f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub ReleaseForAllGoesToEveryImpresa()
        Chiama(_f, "aggiornaAzure", _app, "/tmp/AvvisiSetup1.2.3.4.zip", "1.2.3.4", "ALL", "1.0.0.0")

        Assert.Matches("Inserimento nuova release: id=\d+ rel=1.2.3.4 App=" & _app & " NomeFile=AvvisiSetup1.2.3.4.zip", _f.TextBox1.Text)
        Assert.DoesNotContain("Errore", _f.TextBox1.Text)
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

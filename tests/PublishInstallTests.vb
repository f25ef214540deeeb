Imports System.Net

' Publishing to the FTP site and the database, and installing from the web site, as the users do,
' against the stand-ins that stubs/start runs.
Public Class PublishInstallTests

    ''' <summary>
    ''' These fixed absolute folders are where the program takes its releases from, so the tests
    ''' write their new programs into them.
    ''' </summary>
    Private Const Avvisi As String = "/Progetti/AvvisiClient/AvvisiClient/bin/Release"
    Private Const Distribuzione As String = "/Users/utente/Documents/Visual Studio 2013/Projects/ClassLibrary1/ClassLibrary1/bin/Release"
    ''' <summary>
    ''' The customer's SQL login, in the key=value form that the program's parameters use.
    ''' </summary>
    Private Const Cliente As String = "usersql=cliente;passwordsql=cliente-pw"

    Private ReadOnly _f As AutoUpload = Amministratore()

    Public Sub New()
        ' the AutoUpdate.exe that each publish uploads beside the zip
        Directory.CreateDirectory("/Progetti/AutoUpdate/AutoUpdate/bin/Release")
        ' Overwriting makes the copy succeed again on reruns.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AutoUpdate.exe"), "/Progetti/AutoUpdate/AutoUpdate/bin/Release/AutoUpdate.exe", True)
    End Sub

    ' The release is on the web site, beside AutoUpdate.exe, and ver gives it to the destinatario.
    Private Sub Pubblicata(app As String, rel As String, zip As String, destinatario As String)
        Using web As New WebClient
            ' Downloading from the web site shows that the FTP upload reached the folder the site
            ' serves.
            Assert.NotEmpty(web.DownloadData("https://www.updates.example/AvvisiUpdate/" & zip))
            Assert.NotEmpty(web.DownloadData("https://www.updates.example/AvvisiUpdate/AutoUpdate.exe"))
        End Using
        Assert.Equal({rel, zip}, UltimaRelease(_f, app, destinatario))
    End Sub

    ' A release of Avvisi Client published for the SQL user cliente alone, and an earlier install in place.
    Private Function PubblicaPerCliente(cartella As String) As String
        Dim rel As String = NuovaRelease(Avvisi, "Avvisi Client.exe")
        ' This publishes for the destinatario "cliente", the same user the install tests log in
        ' as; the earlier install is set up only after publishing.
        _f.CreaZipAvvisi(Avvisi, "", "cliente")
        InstallazionePrecedente(cartella, "Avvisi Client.exe")
        Return rel
    End Function

    ' An earlier install in the app's folder, and its program not yet run.
    Private Shared Sub InstallazionePrecedente(cartella As String, eseguibile As String)
        Directory.CreateDirectory(cartella)
        ' vecchia.txt marks the earlier install, so Installata can tell that it was moved to the
        ' _oldVer folder.
        File.WriteAllText(Path.Combine(cartella, "vecchia.txt"), "")
        ' Removing the marker file means the wait in Installata only passes once the newly
        ' installed program has run.
        File.Delete(Avviato(eseguibile))
    End Sub

    ' The release is installed, the earlier one kept aside, both shortcuts written, the program run and the zip gone.
    Private Sub Installata(cartella As String, eseguibile As String, link As String, rel As String, zip As String)
        ' The FileVersion comes from the AssemblyFileVersion attribute that NuovaRelease sets, so
        ' it equals rel only when the new build is the one installed.
        Assert.Equal(rel, FileVersionInfo.GetVersionInfo(Path.Combine(cartella, eseguibile)).FileVersion)
        Assert.True(File.Exists(Path.Combine(cartella & "_oldVer", "vecchia.txt")))
        Assert.False(File.Exists(Path.Combine(cartella, "vecchia.txt")))
        Dim desktop As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), link & ".lnk")
        ' In this environment a shortcut is a text file naming its target, so the executable's
        ' name must appear in its text.
        Assert.Contains(eseguibile, File.ReadAllText(desktop))
        ' The second shortcut goes under the root, named after the last part of the install
        ' folder: /opt/AvvisiClient gives /AvvisiClient/Avvisi Client per il Marketing.lnk.
        Assert.True(File.Exists("/" & Path.GetFileName(cartella) & "/" & link & ".lnk"))
        ' The installed program is started and not waited for, so this polls 50 times at 200 ms,
        ' up to about 10 seconds.
        For i As Integer = 1 To 50
            If File.Exists(Avviato(eseguibile)) Then Exit For
            Threading.Thread.Sleep(200)
        Next
        ' The marker holds the version written by the program that ran, which shows the new
        ' release was the one started.
        Assert.Equal(rel, File.ReadAllText(Avviato(eseguibile)))
        ' The zip downloaded into Documents must be gone after the install.
        Assert.False(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), zip)))
    End Sub

    <Fact>
    Public Sub ZippaPublishesTheX86ReleaseForAll()
        Dim rel As String = NuovaRelease("/Progetti/AvvisiClient/AvvisiClient/bin/x86/Release", "Avvisi Client.exe")

        ' The whole parameter string is passed as a single quoted argument; zippa takes its
        ' release from the x86 folder.
        Esegui("""command=zippa;usersql=amministratore;passwordsql=admin-pw;user=ftpuser@ftp.example;password=ftp-pw""")

        Pubblicata("avvisiclient", rel, "AvvisiSetup" & rel & ".zip", "ALL")
    End Sub

    <Fact>
    Public Sub TuttiPublishesTheReleaseForAll()
        Dim rel As String = NuovaRelease(Avvisi, "Avvisi Client.exe")

        ' Chiama picks the overload by argument count, so Nothing and EventArgs.Empty stand for
        ' the sender and event arguments of a click.
        Chiama(_f, "CreaZipToolStripMenuItem_Click", Nothing, EventArgs.Empty)

        ' A release published for ALL is also given to an impresa that has no release of its own,
        ' such as IMPRESA7.
        Pubblicata("avvisiclient", rel, "AvvisiSetup" & rel & ".zip", "IMPRESA7")
        Assert.Contains("Operazione Completata", _f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub UnClientePublishesForThatImpresaAlone()
        Dim rel As String = NuovaRelease(Avvisi, "Avvisi Client.exe")

        _f.CreaZipAvvisi(Avvisi, "", "IMPRESA3")

        Pubblicata("avvisiclient", rel, "AvvisiSetup" & rel & ".zip", "IMPRESA3")
        ' A release for IMPRESA3 alone leaves the newest release for ALL unchanged.
        Assert.NotEqual(rel, UltimaRelease(_f, "avvisiclient", "ALL")(0))
    End Sub

    <Fact>
    Public Sub DistribuzionePublishesFromItsReleaseFolder()
        Dim rel As String = NuovaRelease(Distribuzione, "AvvisiDistribuzione.exe")

        Chiama(_f, "CreaNuovoDistribuzioneToolStripMenuItem_Click", Nothing, EventArgs.Empty)

        ' The Distribuzione zip is named with a capital-Z ".Zip" extension.
        Pubblicata("distr", rel, "distrSetup" & rel & ".Zip", "ALL")
    End Sub

    <Fact>
    Public Sub PublishWithAWrongSqlPasswordIsNotReportedCompleted()
        NuovaRelease(Avvisi, "Avvisi Client.exe")
        _f._passwordSql = "sbagliata"

        _f.CreaZipAvvisi(Avvisi, "", "IMPRESA5")

        Assert.Contains("Errore dati su Azure: Login failed", _f.TextBox1.Text)
        Assert.DoesNotContain("Operazione Completata", _f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub SameReleaseIsNotPublishedTwice()
        Dim rel As String = NuovaRelease(Avvisi, "Avvisi Client.exe")
        _f.CreaZipAvvisi(Avvisi, "", "IMPRESA4")
        ' The log is cleared so that the assertions below see only the second publish.
        _f.TextBox1.Text = ""

        _f.CreaZipAvvisi(Avvisi, "", "IMPRESA4")

        Assert.Contains("Release " & rel & " già pubblicata con questi parametri: IMPRESA4", _f.TextBox1.Text)
        ' With no "Compressione" in the log, the second run stopped before zipping anything.
        Assert.DoesNotContain("Compressione", _f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub InstallaCommandInstallsTheUsersRelease()
        Dim rel As String = PubblicaPerCliente("/opt/AvvisiClient")

        Esegui("""command=installa;" & Cliente & """")

        Installata("/opt/AvvisiClient", "Avvisi Client.exe", "Avvisi Client per il Marketing", rel, "AvvisiSetup" & rel & ".zip")
    End Sub

    <Fact>
    Public Sub ParameterFileIsReadDeletedAndRun()
        Dim rel As String = PubblicaPerCliente("/opt/AvvisiClient")
        Dim par As String = Path.Combine(Path.GetTempPath(), "AvvisiClient", "AutoUpdate.par")
        Directory.CreateDirectory(Path.GetDirectoryName(par))
        ' The parameter file is written encrypted, with the program's own utility, in the temp
        ' folder where the program looks for it.
        Global.AutoUpdate.Utility.SalvaFileCriptato(par, "command=aggiorna;" & Cliente)

        ' With no parameters, the program falls back on the parameter file.
        Esegui()

        ' The program deletes the file once it has read it.
        Assert.False(File.Exists(par))
        Installata("/opt/AvvisiClient", "Avvisi Client.exe", "Avvisi Client per il Marketing", rel, "AvvisiSetup" & rel & ".zip")
    End Sub

    <Fact>
    Public Sub InstallaAvvisiMenuInstallsTheUsersRelease()
        Dim rel As String = PubblicaPerCliente("/opt/AvvisiClient")
        Dim f As New AutoUpload With {._userSql = "cliente", ._passwordSql = "cliente-pw"}

        ' With no extra arguments, Chiama finds the overload that takes no parameters.
        Chiama(f, "SetupToolStripMenuItem_Click")

        Installata("/opt/AvvisiClient", "Avvisi Client.exe", "Avvisi Client per il Marketing", rel, "AvvisiSetup" & rel & ".zip")
    End Sub

    <Fact>
    Public Sub InstallaDistribuzioneMenuInstallsDistr()
        Dim rel As String = NuovaRelease(Distribuzione, "AvvisiDistribuzione.exe")
        _f.CreaZip(_f.AppDistribuzione(), "cliente")
        InstallazionePrecedente("/opt/AvvisiDistribuzione", "AvvisiDistribuzione.exe")
        Dim f As New AutoUpload With {._userSql = "cliente", ._passwordSql = "cliente-pw"}

        Chiama(f, "DistribuzioneToolStripMenuItem1_Click", Nothing, EventArgs.Empty)

        Installata("/opt/AvvisiDistribuzione", "AvvisiDistribuzione.exe", "Avvisi per i Distributori", rel, "distrSetup" & rel & ".Zip")
    End Sub

    <Fact>
    Public Sub CorruptPackageIsNeitherReportedInstalledNorRun()
        Dim rel As String = PubblicaPerCliente("/opt/AvvisiClient")
        File.WriteAllText("/tmp/autoupdate-stubs/ftp/updates.example/AvvisiUpdate/AvvisiSetup" & rel & ".zip", "non uno zip")
        Dim f As New AutoUpload With {._userSql = "cliente", ._passwordSql = "cliente-pw"}

        Chiama(f, "SetupToolStripMenuItem_Click")

        Assert.Contains("Errore Estrazione files dallo zip", f.TextBox1.Text)
        ' Neither the success message nor the start of the app may follow a failed extraction.
        Assert.DoesNotContain("successo", f.TextBox1.Text)
        Assert.DoesNotContain("Avvio App", f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub InstallWithoutAReleaseDownloadsNothing()
        ' An app for which no release was ever recorded.
        Dim app As New AutoUpload.App With {.Nome = "nessuna", .CartellaDestinazione = "Nessuna", .Eseguibile = "Nessuna.exe"}
        Dim f As New AutoUpload With {._userSql = "cliente", ._passwordSql = "cliente-pw"}

        Chiama(f, "Installa", app)

        ' Ver gives 0 for this app, the download then fails, and no install folder is ever
        ' created.
        Assert.Contains("Ultima release pubblicata per 'cliente' = 0", f.TextBox1.Text)
        Assert.Contains("Errore download file", f.TextBox1.Text)
        Assert.False(Directory.Exists("/opt/Nessuna"))
    End Sub

End Class

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Jobs of the main window that need no server: start, parameters, credentials, file list.
Public Class FormTests

    ' Starts the main window anew as the program does (its default instance) and lets it handle Load and Shown.
    Friend Shared Function MainWindow() As AutoUpload
        ' Setting the My.Forms default instance to Nothing disposes it, so the next read builds a
        ' fresh window and no state carries over from an earlier test.
        Global.AutoUpdate.My.MyProject.Forms.AutoUpload = Nothing
        Dim f As AutoUpload = Global.AutoUpdate.My.MyProject.Forms.AutoUpload
        f.Show()
        ' Load and Shown arrive as window messages, so a fixed twenty passes of DoEvents give them
        ' time to run; nothing here checks that they actually finished.
        For i As Integer = 1 To 20
            Application.DoEvents()
        Next
        Return f
    End Function

    ' Repaints the menu bar, as the window does when it is shown or uncovered, and waits until it is painted.
    Private Shared Sub Ridisegna(menu As MenuStrip)
        Dim dipinto As Boolean = False
        ' The Paint handler only raises a flag; the loop below gives up after 5 seconds so that a
        ' menu which never paints cannot hang the test.
        Dim segna As PaintEventHandler = Sub() dipinto = True
        AddHandler menu.Paint, segna
        menu.Invalidate()
        Dim limite As Date = Now.AddSeconds(5)
        While Not dipinto AndAlso Now < limite
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        ' The handler is removed so that later repaints do not keep writing to this method's local
        ' variable.
        RemoveHandler menu.Paint, segna
    End Sub

    <Fact>
    Public Sub StartsInShellModeWithAdminMenusForAdminOnly()
        Dim f As AutoUpload = MainWindow()
        Ridisegna(f.MenuStrip1)

        Assert.StartsWith("Auto Upload ver ", f.Text)
        Assert.Contains(" shell" & vbCrLf, f.TextBox1.Text)
        Assert.Contains(f.Text, f.TextBox1.Text)
        Assert.True(f.MenuStrip1.Visible)
        Assert.True(f.StrumentiToolStripMenuItem.Visible)
        Assert.True(f.InstallaToolStripMenuItem1.Visible)
        ' The administrator items follow _userSql only after a repaint, which is why Ridisegna is
        ' called again after the user changes.
        Assert.False(f.CreaSetup.Available)
        Assert.False(f.DistribuzioneToolStripMenuItem1.Available)

        ' The capitalised name differs from AdminUser only in case, yet the assertions below
        ' expect it to count as the administrator.
        f._userSql = "Amministratore"
        Ridisegna(f.MenuStrip1)

        Assert.True(f.CreaSetup.Available)
        Assert.True(f.DistribuzioneToolStripMenuItem1.Available)
    End Sub

    <Fact>
    Public Sub ReadsParametersFromKeyValuePairs()
        Dim f As New AutoUpload
        Dim icona As String = Path.Combine(Path.GetTempPath(), "prova.ico")
        Using s As FileStream = File.Create(icona)
            Drawing.SystemIcons.Question.Save(s)
        End Using
        Dim param As New Collections.ObjectModel.Collection(Of String)
        ' One argument holds several pairs separated by semicolons, and a second argument adds
        ' another pair, so both forms are read.
        param.Add("command=zippa;usersql=utente;passwordsql=segreta;user=ftpuser;password=ftppass;nomeapp=Prova")
        param.Add("icon=" & icona)

        f.CaricaParametri(param)

        Assert.Equal("zippa", f._command)
        Assert.Equal("utente", f._userSql)
        Assert.Equal("segreta", f._passwordSql)
        Assert.Equal("ftpuser", f._user)
        Assert.Equal("ftppass", f._password)
        Assert.Equal("Auto Update Prova", f.Text)
        ' The icon loaded from the file is a new object, so it is compared by size only.
        Assert.Equal(Drawing.SystemIcons.Question.Size, f.Icon.Size)
    End Sub

    <Fact>
    Public Sub CredentialsDialogFillsTheRunningMainWindow()
        Dim f As AutoUpload = MainWindow()
        Dim d As Dati = Global.AutoUpdate.My.MyProject.Forms.Dati
        d.Show()
        d.ComboBox1.Text = "Installa"
        d.TextBox1.Text = "amministratore"
        d.TextBox2.Text = "sqlpass"
        d.TxtUserFTP.Text = "ftpuser"
        d.TxtPasswordFtp.Text = "ftppass"

        ' The dialog fills the default main window, the one that MainWindow created, not a new
        ' instance.
        d.Button1.PerformClick()

        Assert.Equal("Installa", f._command)
        Assert.Equal("amministratore", f._userSql)
        Assert.Equal("sqlpass", f._passwordSql)
        Assert.Equal("ftpuser", f._user)
        Assert.Equal("ftppass", f._password)
    End Sub

    <Fact>
    Public Sub ListsEachReleaseFileOnce()
        Dim root As String = Path.Combine(Path.GetTempPath(), "elenco-test")
        ' The folder is removed first so that a rerun starts with exactly the three files written
        ' below.
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Directory.CreateDirectory(Path.Combine(root, "sub", "deep"))
        File.WriteAllText(Path.Combine(root, "a.exe"), "a")
        File.WriteAllText(Path.Combine(root, "sub", "b.dll"), "b")
        File.WriteAllText(Path.Combine(root, "sub", "deep", "c.txt"), "c")

        ' Each line is "name;folder relative to the root", with an empty folder for files in the
        ' root itself; the lines are sorted before comparing because file enumeration order is not
        ' fixed.
        Dim elenco As String = New AutoUpload().CreaElencoFile(root)

        Dim sep As String = Path.DirectorySeparatorChar
        Assert.Equal({"a.exe;", "b.dll;" & sep & "sub", "c.txt;" & sep & "sub" & sep & "deep"},
                     elenco.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(l) l))
        ' CreaElencoFile also writes the same text to elenco.csv in the temp folder.
        Assert.Equal(elenco, File.ReadAllText(Path.Combine(Path.GetTempPath(), "elenco.csv")))
    End Sub

End Class

Imports System.IO
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports System.Net

''' <summary>
''' A Windows form that installs and publishes application packages. When the form is shown, it
''' gathers key=value parameters from the command line, or from a one-use encrypted file in the temp
''' folder, and then runs the chosen command. To install or update, it looks up the latest package
''' file name through SQL Server stored procedures, downloads the zip over HTTPS, moves the old
''' install folder aside, extracts the package and creates shortcuts. To publish, it zips a release
''' folder, uploads it and the updater executable over FTP with TLS, and inserts a release record.
''' Progress goes through Mess, which pumps messages because all work runs on the UI thread.
''' _userSql and _passwordSql must be set before any database call.
''' </summary>
Public Class AutoUpload

    ''' <summary>
    ''' FTP user name, sent by depositaFile together with _password; set by the "user" parameter.
    ''' </summary>
    Public _user As String
    ''' <summary>
    ''' SQL login, used in every connection string. Installa also passes it as the recipient when
    ''' looking up the release, and MenuStrip1_Paint compares it with "amministratore" to show the
    ''' admin menu items.
    ''' </summary>
    Public _userSql As String
    Private _percorso As String
    Public _password As String
    Public _passwordSql As String
    ''' <summary>
    ''' Holds the lines read from the file named by the "elenco" parameter, one entry per line,
    ''' appended in file order.
    ''' </summary>
    Private _elenco As New List(Of String)
    Private _nomefileUpdate As String
    ''' <summary>
    ''' Set from the "ver" parameter through CInt, so a non-numeric value throws while the
    ''' parameters are being parsed.
    ''' </summary>
    Private _oldVer As Integer
    Private _release As Integer

    ''' <summary>
    ''' Command selected by the parameters and dispatched in AutoUpload_Shown. An empty value there
    ''' switches the form to "shell" mode.
    ''' </summary>
    Public _command As String = ""

    ' Variabile contenente il percorso delle App 
    Private _cartellaAPP As String = "c:\programmi\AvvisiClient"

    Private Sub AutoUpload_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.Text & " ver " & System.Version.Parse(System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath).FileVersion).ToString

        Mess(Me.Text)

    End Sub

    ''' <summary>
    ''' Collects raw parameter strings and passes them to the overload that parses them. With no
    ''' arguments, or a first argument not containing "user" (a case-sensitive check), it falls back
    ''' to the encrypted file in the temp folder.
    ''' </summary>
    Private Sub CaricaParametri()

        Dim param As New Collections.ObjectModel.Collection(Of String)
        Dim ParCript As String

        ' Carica i parametri da linea di comando
        ' se sono stati inseriti 
        If My.Application.CommandLineArgs.Count = 0 OrElse Not My.Application.CommandLineArgs(0).Contains("user") Then

            ' aggiornamento automatico
            ParCript = My.Computer.FileSystem.SpecialDirectories.Temp & "\AvvisiClient\AutoUpdate.par"
            If System.IO.File.Exists(ParCript) Then
                ' The file is read and then deleted, so its parameters apply to one run only. A
                ' later call finds no file and adds nothing.
                param.Add(Utility.LeggiFileCriptato(ParCript))
                System.IO.File.Delete(ParCript)
            End If

        Else
            ' Carica i parametri da linea di comando
            For Each item In My.Application.CommandLineArgs
                ' Each argument becomes its own item, and each item may itself hold several
                ' ";"-separated pairs.
                param.Add(item)
            Next
        End If


        CaricaParametri(param)


    End Sub

    Private Sub Mess(testo As String)

        ' New lines are prepended, so the newest message is at the top. Each line is stamped like
        ' "31/12/24 23:59:59 ".
        Me.TextBox1.Text = Format(Now, "dd/MM/yy HH:mm:ss ") & testo & vbCrLf & Me.TextBox1.Text
        ' Lets the text box repaint, because the download, extraction and SQL calls run
        ' synchronously on the UI thread.
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ' lo scarica e lo installa.
    Private Sub Installa()

        Try

            ' This variable receives the server file name through OttieniRelease's ByRef
            ' parameter, not the release number. That file name is what gets appended to the
            ' download URL.
            Dim rel As String = ""

            Mess("Avvio download dati ...")

            Dim wclient As New System.Net.WebClient
            Dim fn As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\AvvisiSetup2.7z"

            Mess("Ottengo ultima rel per " & _userSql)

            ' If the lookup fails, the file-name argument is never assigned, so rel stays "" and
            ' the URL points at the folder itself. The download then fails and is reported.
            OttieniRelease("avvisiclient", rel, _userSql)

            Dim Fname As String = "https://www.updates.example/AvvisiUpdate/" & rel

            If My.Computer.FileSystem.FileExists(fn) Then
                My.Computer.FileSystem.DeleteFile(fn)
            End If

            Try
                wclient.DownloadFile(Fname, fn)
            Catch ex As Exception
                Mess("Errore download file. Nome del file: " & Fname & "; destinazione: " & fn)
                Mess(ex.Message)
                wclient.Dispose()
                Windows.Forms.Application.DoEvents()
                ' Failure paths sleep so the user can read the log before the process ends.
                Threading.Thread.Sleep(10000)
                Exit Sub
            End Try
            wclient.Dispose()

            ' Deve scompattare ed installare il file

            _cartellaAPP = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\AvvisiClient"

            If System.IO.Directory.Exists(_cartellaAPP) Then
                ' e' presente un'installazione precedente
                ' la vecchia versione é rinominata togliendo la rel e aggiungendo con _oldver

                If System.IO.Directory.Exists(_cartellaAPP & "_oldVer") Then
                    Try
                        System.IO.Directory.Delete(_cartellaAPP & "_oldVer", True)
                    Catch ex As Exception
                        Mess("Errore eliminazione vecchia installazione _oldver")
                    End Try
                End If

                Try
                    ' The current install is renamed to the "_oldVer" folder rather than deleted.
                    ' This keeps it as a backup and leaves the target folder empty for extraction.
                    System.IO.Directory.Move(_cartellaAPP, _cartellaAPP & "_oldVer")
                Catch ex As Exception
                    ' When the rename fails, the files under the current install are deleted
                    ' (directories are kept), and the install is then abandoned.
                    verificaFile(_cartellaAPP)
                    Mess(ex.Message & vbCrLf & ex.StackTrace)
                    Mess("operazione annullata ")
                    Windows.Forms.Application.DoEvents()

                    Threading.Thread.Sleep(10000)
                    Exit Sub
                End Try

            End If

            Mess("Installazione in corso ...")
            ' effettuo la copia 

            Try
                ' ExtractToDirectory creates the folder if needed, but it throws if a file it
                ' extracts already exists there.
                Compression.ZipFile.ExtractToDirectory(fn, _cartellaAPP)
            Catch ex As Exception
                Mess("Errore Estrazione files dallo zip: " & ex.Message)
                Threading.Thread.Sleep(10000)
                Exit Sub
            End Try

            ' CReo l'icona sul desktop
            Mess("Creo Icona Programma sul Desktop")
            CreaShortcut(_cartellaAPP & "\Avvisi Client.exe", My.Computer.FileSystem.SpecialDirectories.Desktop, "Avvisi Client per il Marketing")


            ' Creo i menu' si "Tutti i programmi e ctr menu"
            Dim pathMenuPrg As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonStartMenu) & "\" & "Avvisi"

            Mess("Creo Menù si 'Tutti i programmi\Avvisi'")

            If Not IO.Directory.Exists(pathMenuPrg) Then
                IO.Directory.CreateDirectory(pathMenuPrg)
            End If

            CreaShortcut(_cartellaAPP & "\Avvisi Client.exe", pathMenuPrg, "Avvisi Client per il Marketing")

            Mess("Installazione/aggiornamento avvenuto con successo")
            Mess("Avvio App Avvisi Client ...")

            ' Shell starts the application without waiting for it, so this method goes on to its
            ' final sleep straight away.
            Shell(_cartellaAPP & "\Avvisi Client.exe", AppWinStyle.NormalFocus)

        Catch ex As Exception

            Mess(ex.Message & vbCrLf & ex.StackTrace)
            Threading.Thread.Sleep(20000)

        End Try

        ' This runs on success as well as after a caught error, giving time to read the log.
        Threading.Thread.Sleep(5000)

    End Sub

    ''' <summary>
    ''' verifica dei file e ctr delle dir
    ''' </summary>
    Private Function verificaFile(cart As String) As Boolean

        ' Result becomes False only when listing a directory (at any depth) throws. A file that
        ' cannot be deleted is logged but does not change the result.
        Dim ris As Boolean = True

        Try
            ' effettuo il ctr delle dir
            For Each dir As String In My.Computer.FileSystem.GetDirectories(cart)

                ' Recurses first, so files are deleted bottom-up. The directories themselves are
                ' left in place.
                If verificaFile(dir) = False Then ris = False

            Next

            ' Effettuo la cancellazione dei file 
            For Each fil In My.Computer.FileSystem.GetFiles(cart)

                Try
                    My.Computer.FileSystem.DeleteFile(fil)
                Catch ex As Exception
                    Mess("impossibile eliminare il file: " & fil)
                End Try

            Next

        Catch ex As Exception
            ris = False
        End Try

        Return ris

    End Function

    ''' <summary>
    ''' Parses strings such as "command=installa;usersql=utente". Each item is split on ";" into
    ''' pairs, and each pair on "=" into a key (matched case-insensitively) and a value.
    ''' </summary>
    Public Sub CaricaParametri(param As Collections.ObjectModel.Collection(Of String))

        'carico i parametri in input
        'E.G.
        'command=installa;usersql=utente

        For Each item In param

            ' lavoro su ogni coppia
            Dim parametriCoppia As String() = item.Split(";")

            ' An empty pair, for example after a trailing ";", yields key "", which matches no
            ' case and is skipped.
            For i As Integer = 0 To parametriCoppia.Count - 1

                ' Only the text between the first and second "=" is used as the value, so a value
                ' containing "=" is cut short. A recognised key with no "=" makes voce(1) throw.
                Dim voce As String() = parametriCoppia(i).Split("=")


                Select Case voce(0).ToLower


                    Case "icon"
                        If IO.File.Exists(voce(1)) Then
                            Me.Icon = New System.Drawing.Icon(voce(1))
                        End If

                    Case "wait"
                        ' The value is in seconds. Val("2") gives 2000 ms, and a non-numeric value
                        ' gives 0, which means no wait.
                        Threading.Thread.Sleep(Val(voce(1)) * 1000)


                    Case "command"
                        _command = voce(1)

                    Case "percorso"
                        _percorso = voce(1)

                    Case "user"
                        _user = voce(1)

                    Case "elenco"
                        If IO.File.Exists(voce(1)) Then

                            Using InFile As StreamReader = New StreamReader(voce(1))
                                Do Until InFile.EndOfStream
                                    _elenco.Add(InFile.ReadLine)
                                Loop
                            End Using
                        End If

                    Case "nomeapp"
                        Me.Text = "Auto Update " & voce(1)

                    Case "password"
                        _password = voce(1)

                    Case "nomefileupdate"
                        _nomefileUpdate = voce(1)


                    Case "ver"
                        _oldVer = CInt(voce(1))

                    Case "passwordsql"
                        _passwordSql = voce(1)

                    Case "usersql"
                        _userSql = voce(1)

                    Case "release"
                        ' Val accepts a leading number and ignores the rest. For example, "12abc"
                        ' gives 12.
                        _release = Val(voce(1))


                End Select

            Next

        Next

    End Sub

#Region "Crea Setup"

    ''' <summary>
    ''' Crea Un file contenente l'elenco dei file presenti nella directory passata come parametro
    ''' E' usato x l'update
    ''' </summary>
    Public Function CreaElencoFile(percorso As String) As String

        ' Builds the whole list as one string through AggiungiFile, then writes it to elenco.csv
        ' in the temp folder, replacing any earlier file.
        Dim var As String = ""

        AggiungiFile(var, percorso, percorso)

        Using sw As System.IO.StreamWriter = New StreamWriter(My.Computer.FileSystem.SpecialDirectories.Temp & "\elenco.csv", False)
            sw.Write(var)

        End Using

        Return var

    End Function

    ''' <summary>
    ''' Appends one "name;relative-folder" line per file, handling subfolders before the folder's
    ''' own files. For orig "C:\R" and file "C:\R\sub\a.dll", the line is "a.dll;\sub". Files
    ''' directly in the root give "a.dll;".
    ''' </summary>
    Private Sub AggiungiFile(ByRef var As String, percorso As String, orig As String)

        For Each item In My.Computer.FileSystem.GetDirectories(percorso)
            AggiungiFile(var, item, orig)
        Next

        For Each f In My.Computer.FileSystem.GetFiles(percorso)

            ' var is passed ByRef, so every recursion level appends to the caller's same string.
            var = var & Path.GetFileName(f) & ";" & percorso.Substring(orig.Length) & vbCrLf

        Next

    End Sub

    Private Sub CreaElencoFileToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CreaElencoFileToolStripMenuItem1.Click

        Dim percorso As String = "\Progetti\AvvisiClient\AvvisiClient\bin\Release"
        Me.TextBox1.Text = CreaElencoFile(percorso)

    End Sub

    ''' <summary>
    ''' Legge la release dell'app manager (di default) oppure di qualsiasi App
    ''' </summary>
    Private Function ReleaseApp(percorso As String, Optional Eseguibile As String = "\Avvisi Client.exe") As String

        ' Legege la release della nuova versione di AvvisiClientManager da pachettare
        ' la ottiene dall'eseguibile
        If IO.File.Exists(percorso & Eseguibile) Then
            ' Returns the normalised file version of the executable, or "" when it is missing.
            ' Callers treat "" as "abort".
            Return System.Version.Parse(System.Diagnostics.FileVersionInfo.GetVersionInfo(percorso & Eseguibile).FileVersion).ToString
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Verifica se la release pasasse risulta valida per un destinatario
    ''' </summary>
    Private Function VerificaRelease(rel As String, destinatario As String, App As String, relSetup As String) As Boolean

        ' Returns False only when the procedure returns one row whose release is non-null and
        ' either the release or the relSetup differs. No row, several rows or a null release all
        ' leave True.
        Dim ris As Boolean = True
        Dim con As SqlConnection = New SqlConnection("Data Source=tcp:sqlserver.example,1433;Initial Catalog=avvisi;user=" & _userSql.Trim & ";password=" & _passwordSql & ";Encrypt=Yes")

        Dim param(1) As System.Data.SqlClient.SqlParameter
        param(0) = New System.Data.SqlClient.SqlParameter("@app", App)
        param(1) = New System.Data.SqlClient.SqlParameter("@impresa", destinatario)
        Dim res As DataTable
        ' The "ver" stored procedure is keyed by application and recipient. The same lookup feeds
        ' OttieniRelease.
        res = StoredProcedureTable("ver", con, param, 60)

        If Not res Is Nothing AndAlso res.Rows.Count = 1 Then

            ' è un successo
            If Not IsDBNull(res.Rows(0).Item("release")) Then

                ' nome della release OK
                If rel = res.Rows(0).Item("release") And relSetup = res.Rows(0).Item("relSetup") Then
                    ris = True
                Else
                    ris = False
                End If

            End If

            Mess("Ultima release " & rel)

        End If

        con.Dispose()
        con = Nothing

        Return ris

    End Function

    ' Crea un zip contente una versione di AvvisiClient (come exe relativo)
    Public Sub CreaZipAvvisi(percorso As String, destinazione As String, Optional destinatario As String = "ALL")

        ' Publishing pipeline: read the executable's version, stop if that version is already
        ' registered for the recipient, zip the folder, upload the zip and the updater, then
        ' insert the release record.
        Dim rel As String = ReleaseApp(percorso)
        Mess("")
        If rel = "" Then
            Mess("Errore ottenimento release. Operazione annullata.")
            Exit Sub
        End If

        Mess("Nuova release APP " & rel)

        ' verifico se la rel va bene x quel destinatario
        Dim rel1 As String = ""

        ' OttieniRelease returns "-1" on any lookup error and "0" when nothing has been published
        ' yet. Neither equals a real version string, so publishing continues in both cases.
        If rel = OttieniRelease("avvisiclient", rel1, destinatario) Then
            Mess("Release " & rel & " già pubblicata con questi parametri: " & destinatario)
            Mess("Operazione Annullata")
            Exit Sub
        End If

        'Ottengo il PercorsoAvvisiSetup e il relativo nome del file da mettere sul server fpt
        Dim NomefileSetup As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\AvvisiSetup" & rel & ".zip"

        If System.IO.File.Exists(NomefileSetup) Then
            System.IO.File.Delete(NomefileSetup)
        End If

        Mess("Compressione in corso dei file ...")
        ' CreateFromDirectory throws if the zip already exists, which is why any earlier file of
        ' the same name is deleted first.
        System.IO.Compression.ZipFile.CreateFromDirectory(percorso, NomefileSetup)

        ' Avvio trasferimento in ftp 
        Mess("Avvio trasferimento file installazione su ftp ....")
        ' Upload errors are not caught here, so they propagate out before aggiornaAzure runs, and
        ' no release record is written for a failed upload.
        depositaFile(NomefileSetup)

        ' deposito anche l'eseguibile AutoUpdate???
        Mess("Trasferimento file AutoUpdate.exe su ftp ....")
        depositaFile("\Progetti\AutoUpdate\AutoUpdate\bin\Release\AutoUpdate.exe")

        ' Inserisco il record in Avvisi
        Mess("Aggiorno dati aggiornamento su Azure")
        ' The updater's own file version is stored as relSetup, next to the application release.
        Dim relSetup As System.Version = System.Version.Parse(System.Diagnostics.FileVersionInfo.GetVersionInfo("\Progetti\AutoUpdate\AutoUpdate\bin\Release\AutoUpdate.exe").FileVersion)

        Mess("Release Setup " & relSetup.ToString)
        ' The record stores only the zip's file name. That name is what OttieniRelease later
        ' returns and what the installers append to the download URL.
        If Not aggiornaAzure("avvisiclient", NomefileSetup, rel, destinatario, relSetup.ToString) Then Exit Sub

        Mess("Operazione Completata")

    End Sub

    ' Crea un zip contete una versione di AvvisiDistribuzione.exe
    Public Sub CreaZipDistr(percorso As String, destinazione As String, Optional destinatario As String = "ALL")

        ' Same pipeline as CreaZipAvvisi, but it reads the version from AvvisiDistribuzione.Exe
        ' and registers it under application "distr".
        Dim rel As String = ReleaseApp(percorso, "\AvvisiDistribuzione.Exe")
        Mess("")

        If rel = "" Then
            Mess("Errore ottenimento release. Operazione annullata.")
            Exit Sub
        End If

        Mess("Nuova release APP " & rel)

        ' verifico se la rel va bene x quel destinatario
        Dim rel1 As String = ""

        If rel = OttieniRelease("distr", rel1, destinatario) Then
            Mess("Release " & rel & " già pubblicata con questi parametri: " & destinatario)
            Mess("Operazione Annullata")
            Exit Sub
        End If

        'Ottengo il PercorsoAvvisiSetup e il relativo nome del file da mettere sul server fpt
        Dim NomefileSetup As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\DistrSetup" & rel & ".zip"

        If System.IO.File.Exists(NomefileSetup) Then
            System.IO.File.Delete(NomefileSetup)
        End If

        Mess("Compressione in corso dei file ...")
        System.IO.Compression.ZipFile.CreateFromDirectory(percorso, NomefileSetup)

        ' Avvio trasferimento in ftp 
        Mess("Avvio trasferimento file installazione su ftp ....")
        depositaFile(NomefileSetup)

        ' deposito anche l'eseguibile AutoUpdate???
        Mess("Trasferimento file AutoUpdate.exe su ftp ....")
        depositaFile("C:\Progetti\AutoUpdate\AutoUpdate\bin\Release\AutoUpdate.exe")

        ' Inserisco il record in Avvisi
        Mess("Aggiorno dati aggiornamento su Azure")
        Dim relSetup As System.Version = System.Version.Parse(System.Diagnostics.FileVersionInfo.GetVersionInfo("C:\Progetti\AutoUpdate\AutoUpdate\bin\Release\AutoUpdate.exe").FileVersion)

        Mess("Release Setup " & relSetup.ToString)

        If Not aggiornaAzure("distr", NomefileSetup, rel, destinatario, relSetup.ToString) Then Exit Sub

        Mess("Operazione Completata")

    End Sub

    ' restituisce la rel x un'app (nomeApp)
    ' e il relativo nomefile su Server ftp
    Private Function OttieniRelease(APP As String, ByRef nomefile As String, Optional destinatario As String = "ALL") As String

        ' The return value is a String. The numeric literals 0 and -1 become "0" (no release yet)
        ' and "-1" (lookup failed). The release file name goes out through the ByRef nomefile.
        Try
            ' recupero i dati da azure
            Dim rel As String
            Dim con As SqlConnection = New SqlConnection("Data Source=tcp:sqlserver.example,1433;Initial Catalog=avvisi;user=" & _userSql.Trim & ";password=" & _passwordSql & ";Encrypt=Yes")
            Dim param(1) As System.Data.SqlClient.SqlParameter
            param(0) = New System.Data.SqlClient.SqlParameter("@app", APP)
            param(1) = New System.Data.SqlClient.SqlParameter("@impresa", destinatario)
            Dim res As DataTable
            res = StoredProcedureTable("ver", con, param, 60)

            ' Exactly one row counts as an answer. StoredProcedureTable returns Nothing or an
            ' empty table on error, and both land in the "-1" branch.
            If Not res Is Nothing AndAlso res.Rows.Count = 1 Then

                ' è un successo
                If Not IsDBNull(res.Rows(0).Item("release")) Then

                    ' ok 
                    rel = CStr(res.Rows(0).Item("release"))
                    nomefile = CStr(res.Rows(0).Item("Nomefile"))

                Else
                    ' sono alla prima release
                    rel = 0
                    nomefile = ""
                End If

                Mess("Ultima release pubblicata per '" & destinatario & "' = " & rel)

                OttieniRelease = rel
            Else

                Mess("Errore valutazione rel. Annullato")
                OttieniRelease = -1

            End If

            con.Dispose()
            con = Nothing

        Catch ex As Exception
            Mess("Err Routine 'OttieniRelease': " & ex.Message)
            Threading.Thread.Sleep(10000)
            ' Exceptions, including connection failures, are logged and turned into "-1" after a
            ' pause so the message can be read.
            Return -1
        End Try

    End Function

    ' effettua l'inserimento sul database aVVISI x far vedere che è stata aggiunta una release al sistema 
    Private Function aggiornaAzure(APP As String, nomefile As String, rel As String, destinatario As String, relSetup As String) As Boolean

        Dim con As SqlConnection = New SqlConnection("Data Source=tcp:sqlserver.example,1433;Initial Catalog=avvisi;user=" & _userSql.Trim & ";password=" & _passwordSql & ";Encrypt=Yes")

        Dim param(5) As System.Data.SqlClient.SqlParameter
        param(0) = New System.Data.SqlClient.SqlParameter("@app", APP)
        param(1) = New System.Data.SqlClient.SqlParameter("@release", rel)
        ' Today has no time part, so the release date is recorded at day precision.
        param(2) = New System.Data.SqlClient.SqlParameter("@DataRilascio", Today)
        param(3) = New System.Data.SqlClient.SqlParameter("@destinatario", destinatario)
        param(4) = New System.Data.SqlClient.SqlParameter("@NomeFile", IO.Path.GetFileName(nomefile))
        param(5) = New System.Data.SqlClient.SqlParameter("@RelSetup", relSetup)

        Dim res As DataTable
        res = StoredProcedureTable("SPApp0InsReleaseAvvisi", con, param, 60)

        ' Success means the insert procedure returned exactly one row. Its first column is logged
        ' as the new record id.
        aggiornaAzure = Not res Is Nothing AndAlso res.Rows.Count = 1
        If aggiornaAzure Then
            Mess("Inserimento nuova release: id=" & res.Rows(0)(0).ToString & " rel=" & rel & " App=" & APP & " NomeFile=" & Path.GetFileName(nomefile))
        End If

        con.Dispose()
        con = Nothing


    End Function

    ''' <summary>
    ''' Runs a stored procedure and returns its result set. Results: Nothing if opening the
    ''' connection or adding parameters throws; an empty table if the fill fails, with the error
    ''' logged; otherwise the filled table. The connection is opened here if needed and is left open
    ''' for the caller to dispose.
    ''' </summary>
    Public Function StoredProcedureTable(ByVal SqlText As String, ByVal Connessione As SqlClient.SqlConnection, ByVal parametri() As SqlClient.SqlParameter, Optional ByVal TimeOut As Integer = 60) As DataTable

        Try
            Dim ris As New DataTable
            If Not Connessione.State = ConnectionState.Open Then
                Connessione.Open()
            End If
            Dim i As Integer
            Dim Cmd As New Data.SqlClient.SqlCommand


            With Cmd
                .Connection = Connessione
                .CommandTimeout = TimeOut
                .CommandText = SqlText
                .CommandType = CommandType.StoredProcedure
            End With

            ' The adapter is created with the procedure name, but its SelectCommand is replaced
            ' below by Cmd, which carries the stored-procedure type, the timeout and the
            ' parameters.
            Dim da As New SqlDataAdapter(SqlText, Connessione)
            Dim cb As New SqlCommandBuilder(da)

            Try
                ' aggiungo gli eventuali parametri inviati dalla procedure 
                If Not parametri Is Nothing Then
                    ' UBound covers the whole array, so every slot must already be filled. The
                    ' callers fill all of param(0..n) before calling.
                    For i = 0 To UBound(parametri)
                        Cmd.Parameters.Add(parametri(i))
                    Next
                End If

                ' se è tutto ok, eseguo la procedura 
                da.SelectCommand = Cmd
                Try
                    ' A failure here is reported but not rethrown, so callers receive an empty
                    ' table and treat it as "no row".
                    da.Fill(ris)
                Catch ex As Exception
                    Mess("Errore dati su Azure: " & ex.Message)
                End Try
            Catch ex1 As Exception
                Return Nothing
            End Try

            Cmd.Dispose()
            da.Dispose()
            cb.Dispose()
            Cmd = Nothing
            da = Nothing
            cb = Nothing

            Return ris

        Catch ex As Exception
            Mess("Errore dati su Azure: " & ex.Message)
        End Try

        Return Nothing

    End Function

    ' Crea un shortcut su Desktop 
    Private Sub CreaShortcut(ByVal PathExe As String, ByVal Destinazione As String, ByVal nomeLink As String, Optional ByVal argomenti As String = "")

        Try
            'creo un collegamento sul desktop
            Dim nomeFileLink As String
            ' The link file is named after the description, for example "<Destinazione>\Avvisi
            ' Client per il Marketing.lnk".
            nomeFileLink = Destinazione & "\" & nomeLink & ".lnk"

            If IO.File.Exists(nomeFileLink) Then
                ' Any existing link is removed so it can be created again with the new target.
                My.Computer.FileSystem.DeleteFile(nomeFileLink)
            End If

            Dim WshShell As IWshRuntimeLibrary.WshShell = New IWshRuntimeLibrary.WshShell
            Dim Shortcut As IWshRuntimeLibrary.IWshShortcut = CType(WshShell.CreateShortcut(nomeFileLink), IWshRuntimeLibrary.IWshShortcut)

            Shortcut.TargetPath = PathExe
            ' The working directory is set to the executable's own folder.
            Shortcut.WorkingDirectory = System.IO.Path.GetDirectoryName(PathExe)

            If argomenti.Length > 0 Then
                Shortcut.Arguments = argomenti
            End If

            Shortcut.Save()

        Catch ex As Exception
            Mess(ex.Message)
        End Try


    End Sub

    ' deposita un file su ftp
    Private Sub depositaFile(nomefile As String)

        ' Copio su ftp

        ' Caricamento  
        Using ftp As System.Net.WebClient = New FtpSicuro()
            ftp.Credentials = New NetworkCredential(_user, _password)

            Dim uploadedFile As Uri = New Uri("ftp://ftp.updates.example/updates.example/AvvisiUpdate/" & Path.GetFileName(nomefile))
            ftp.UploadFile(uploadedFile, nomefile)
        End Using


    End Sub

    ' WebClient che usa ftp su TLS (credenziali e file cifrati)
    Private Class FtpSicuro
        Inherits WebClient

        Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
            Dim req As FtpWebRequest = CType(MyBase.GetWebRequest(address), FtpWebRequest)
            req.EnableSsl = True
            Return req
        End Function

    End Class

    Private Sub CreaZipToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles TuttiToolStripMenuItem.Click

        ' The drop-down is closed before the long, blocking publish starts.
        Me.StrumentiToolStripMenuItem.HideDropDown()

        Dim percorso As String = "\Progetti\AvvisiClient\AvvisiClient\bin\Release"
        Dim destinazione As String = "ftp://ftp.updates.example/updates.example/AvvisiUpdate"

        CreaZipAvvisi(percorso, destinazione)

    End Sub

#End Region


#Region " Form loader "

    ' se si è in modalità update, al termine dell'esecuzione riparte l'app (gestita da setup)
    Private Sub AutoUpload_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown

        ' Carica i parametri
        CaricaParametri()

        ' Dichiara il comando da eseguire
        Mess(_command)
        Mess("")

        ' MenuStrip(s)
        MenuStrip1.Visible = False

        Select Case _command.ToLower
            Case ""
                ' With no command, fixed SQL credentials are loaded, the command is set to
                ' "shell", and the handler is re-entered. On re-entry the one-use temp file is
                ' gone, so _command normally stays "shell" unless arguments set another command.
                Me._userSql = "XXAAA"
                Me._passwordSql = "<PASSWORD>"
                Me._command = "shell"
                AutoUpload_Shown(sender, e)
            Case "installa"
                ' "installa" and "aggiorna" both run the same install of the client app. End then
                ' terminates the process without closing the form normally.
                SetupToolStripMenuItem_Click()
                End

            Case "aggiorna"
                SetupToolStripMenuItem_Click()
                End

            Case "zippa"
                ' This path reads from the x86 Release folder, unlike the menu items, which use
                ' bin\Release.
                Dim percorso As String = "\Progetti\AvvisiClient\AvvisiClient\bin\x86\Release"
                Dim destinazione As String = "ftp://ftp.updates.example/updates.example/AvvisiUpdate"

                CreaZipAvvisi(percorso, destinazione, "ALL")
                Beep()
                Beep()
                Beep()
                Threading.Thread.Sleep(3000)
                End

            Case "shell"
                ' mostro il MenuStrip(s)
                Beep()
                ' Only "shell" mode leaves the form open, with the menu shown.
                MenuStrip1.Visible = True

        End Select

    End Sub

#End Region


#Region " MenuClick "

    ' Aggiorna la versione su ftp e su Azure
    Private Sub NuovoAvvisiPerUnUtenteToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles UnClienteToolStripMenuItem.Click

        Dim percorso As String = "\Progetti\AvvisiClient\AvvisiClient\bin\Release"
        Dim destinazione As String = "ftp://ftp.updates.example/updates.example/AvvisiUpdate"
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ' Cancel returns "", which fails the length check. Codes of 1 to 10 characters are
        ' accepted and uppercased before publishing.
        Dim impresa As String = InputBox("Immettere il Codice Impresa da Aggiornare").ToUpper
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Fixed3D

        If impresa.Length > 0 And impresa.Length < 11 Then
            CreaZipAvvisi(percorso, destinazione, impresa)
        End If

    End Sub

    ' inserisce le credenziali x accedere con le informazioni giuste
    Private Sub InserisciCredenzialiToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles InserisciCredenzialiToolStripMenuItem.Click

        Dim pw As String = InputBox("Inserire credenziali per accedere", "password").ToLower

        ' The input is lowercased before comparison, so the check ignores case. A match opens the
        ' Dati form as a modal dialog.
        If pw = "<password>" Then
            Dati.ShowDialog()
        End If

    End Sub

    ' Chiude l'applicazione
    Private Sub ChiudiToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ChiudiToolStripMenuItem.Click
        End
    End Sub

    Private Sub StrumentiToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles StrumentiToolStripMenuItem.Click


    End Sub

    ' Crea il zip di aggiornamento dell'app Distribuzione
    Private Sub CreaNuovoDistribuzioneToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles DistribuzioneToolStripMenuItem.Click
        StrumentiToolStripMenuItem.HideDropDown()
        ' Publishes the distribution app using the descriptor from AppDistribuzione.
        CreaZip(AppDistribuzione)
    End Sub

    ' Avvisi setup per Client da ftp e Azure
    Private Sub DistribuzioneToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles DistribuzioneToolStripMenuItem1.Click
        ' Installs the distribution app. The release lookup uses _userSql as the recipient, as in
        ' the client install.
        Installa(AppDistribuzione)
    End Sub


#End Region

#Region "Nuovo Setup App Generico"


    ''' <summary>
    ''' Installs the client app. Only the four descriptor fields that Installa(App) reads are set.
    ''' </summary>
    Private Sub SetupToolStripMenuItem_Click() Handles AvvisiToolStripMenuItem1.Click

        Dim App As New App
        App.CartellaDestinazione = "AvvisiClient"
        App.DescrizioneLink = "Avvisi Client per il Marketing"
        App.Eseguibile = "Avvisi Client.exe"
        App.Nome = "avvisiclient"
        Installa(App)

    End Sub

    ' Crea l'app VPN e si auto installa in un direcotyr utente (che può essere aggiornata x installare nuove App)
    Private Sub InstallaSetup()

        Dim distDir As String
        ' The updater copies itself here, so start-menu shortcuts can point at a stable location.
        distDir = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\" & "AvvisiAutoUpdate"

        ' When already running from the target folder, nothing is copied.
        If Windows.Forms.Application.StartupPath = distDir Then
            ' Sono già operarivo nel direcotyr giusto

        Else

            If Not My.Computer.FileSystem.DirectoryExists(distDir) Then
                My.Computer.FileSystem.CreateDirectory(distDir)
            End If

            If My.Computer.FileSystem.FileExists(distDir & "\AutoUpdate.exe") Then
                My.Computer.FileSystem.DeleteFile(distDir & "\AutoUpdate.exe")
            End If

            ' An existing copy is deleted first, because CopyFile without overwrite throws when
            ' the destination exists.
            My.Computer.FileSystem.CopyFile(Windows.Forms.Application.ExecutablePath, distDir & "\AutoUpdate.exe")

            ' creo il colelgamento su menù 
            CreaShortcut(distDir & "\AutoUpdate.exe", System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonStartMenu) & "\" & "Avvisi", "Avvisi Update")
            ' The second shortcut passes a full parameter string ending in command=installa.
            ' Launching it therefore skips the temp-file fallback and runs the install directly.
            CreaShortcut(distDir & "\AutoUpdate.exe", System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonStartMenu) & "\" & "Avvisi", "Avvisi Update Automatico", "percorso=www.updates.example/AvviUpdate;passwordsql=<PASSWORD>;userSql=installa;command=installa")

        End If

    End Sub

#End Region


#Region " Definizione App - Setup "

    ''' <summary>
    ''' Describes one installable or publishable app. Installa reads Nome, CartellaDestinazione,
    ''' Eseguibile and DescrizioneLink. CreaZip reads PercorsoRelease, Eseguibile, NomeCompleto and
    ''' Nome.
    ''' </summary>
    Public Class App
        ''' <summary>
        ''' Key used for the release lookup and the release record, for example "distr". It also
        ''' prefixes the zip name in CreaZip.
        ''' </summary>
        Public Nome As String         ' nome dell'app come su my document (sottodirectory)
        Public NomeCompleto As String   ' nome Completo dell'app
        Public CartellaDestinazione As String ' Destination dir nomeapplication
        Public Eseguibile As String
        Public DescrizioneLink As String
        Public ZipName As String
        Public PercorsoRelease As String
        Public PercorsoFtp As String

    End Class

    ''' <summary>
    ''' A fresh descriptor is built on every call, so callers can change it without affecting other
    ''' callers.
    ''' </summary>
    Public Function AppDistribuzione() As App

        Dim App As New App
        App.CartellaDestinazione = "AvvisiDistribuzione"
        App.DescrizioneLink = "Avvisi per i Distributori"
        App.Eseguibile = "AvvisiDistribuzione.exe"
        App.Nome = "distr"
        App.NomeCompleto = "Avvisi Distribuzione"
        App.ZipName = "AvvisiSetup2.7z"
        ' Percorso dove creare e pubblicare l'app
        App.PercorsoRelease = "\Users\utente\Documents\Visual Studio 2013\Projects\ClassLibrary1\ClassLibrary1\bin\Release"
        App.PercorsoFtp = "ftp://ftp.updates.example/updates.example/AvvisiUpdateDistr" ' cartella su ftp

        Return App

    End Function


    ''' <summary>
    ''' Crea un zip e inserisce i records su Azure
    ''' </summary>
    ''' <param name="App">Definizione dell'app</param>
    ''' <param name="destinatario">ovvero a quale utente (o categoria) è indirizzato il pack</param>
    Public Sub CreaZip(App As App, Optional destinatario As String = "ALL")

        ' Eseguibile holds only the file name, so the "\" separator is added here before it is
        ' appended to the release folder.
        Dim rel As String = ReleaseApp(App.PercorsoRelease, "\" & App.Eseguibile)
        Mess("")

        If rel = "" Then
            Mess("Errore ottenimento release. Operazione annullata.")
            Exit Sub
        End If

        Mess("Nuova release APP " & App.NomeCompleto & " " & rel)

        ' verifico se la rel va bene x quel destinatario
        Dim rel1 As String = ""

        If rel = OttieniRelease("distr", rel1, destinatario) Then
            Mess("Release " & rel & " già pubblicata con questi parametri: " & destinatario)
            Mess("Operazione Annullata")
            Exit Sub
        End If

        'Ottengo il PercorsoAvvisiSetup e il relativo nome del file da mettere sul server fpt
        Dim NomefileSetup As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & App.Nome & "Setup" & rel & ".Zip"

        If System.IO.File.Exists(NomefileSetup) Then
            System.IO.File.Delete(NomefileSetup)
        End If

        Mess("Compressione In corso dei file ...")
        System.IO.Compression.ZipFile.CreateFromDirectory(App.PercorsoRelease, NomefileSetup)

        ' Avvio trasferimento in ftp 
        Mess("Avvio trasferimento file installazione su ftp ....")
        depositaFile(NomefileSetup)

        ' deposito anche l'eseguibile AutoUpdate???
        Mess("Trasferimento file AutoUpdate.exe su ftp ....")
        depositaFile("\Progetti\AutoUpdate\AutoUpdate\bin\Release\AutoUpdate.exe")

        ' Inserisco il record in Avvisi
        Mess("Aggiorno dati aggiornamento su Azure")
        Dim relSetup As System.Version = System.Version.Parse(System.Diagnostics.FileVersionInfo.GetVersionInfo("\Progetti\AutoUpdate\AutoUpdate\bin\Release\AutoUpdate.exe").FileVersion)

        Mess("Release Setup " & relSetup.ToString)
        ' Registers the release under App.Nome, using the uploaded zip's file name and the updater
        ' version.
        If Not aggiornaAzure(App.Nome, NomefileSetup, rel, destinatario, relSetup.ToString) Then Exit Sub

        Mess("Operazione Completata")

    End Sub

    ''' <summary>
    ''' Generic installer driven by the descriptor. Steps: look up the package file name, download
    ''' it to My Documents, move any current install to "_oldVer", extract the package, create
    ''' desktop and start-menu shortcuts, start the app and delete the downloaded zip.
    ''' </summary>
    Private Sub Installa(App As App)
        Try
            ' se esiste rimuove il zip precedente scaricato

            Dim rel As String = ""

            Mess("Avvio download dati ...")

            Dim wclient As New System.Net.WebClient

            Mess("Ottengo ultima rel per " & _userSql)

            ' As in the older overload, rel receives the server file name through the ByRef
            ' argument. It names both the download URL and the local file.
            OttieniRelease(App.Nome, rel, _userSql)

            Dim Fname As String = "https://www.updates.example/AvvisiUpdate/" & rel
            Dim fn As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\" & rel

            If My.Computer.FileSystem.FileExists(fn) Then

                Try
                    ' A stale zip is removed first, and a failure to delete it is only logged.
                    My.Computer.FileSystem.DeleteFile(fn)
                    Mess("Eliminato vecchio file Zip")
                Catch ex As Exception
                    Mess("Errore eliminazione vecchio file zip " & fn & vbCrLf & ex.Message)
                End Try

            End If

            Try
                Mess("Inizio il download del file")
                wclient.DownloadFile(Fname, fn)
                Mess("Download completato")
            Catch ex As Exception
                Mess("Errore download file. Nome del file: " & Fname & "; destinazione: " & fn)
                Mess(ex.Message)
                wclient.Dispose()
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10000)
                Exit Sub
            End Try

            wclient.Dispose()

            ' Deve scompattare ed installare il file

            _cartellaAPP = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\" & App.CartellaDestinazione

            If System.IO.Directory.Exists(_cartellaAPP) Then
                ' e' presente un'installazione precedente
                ' la vecchia versione é rinominata togliendo la rel e aggiungendo con _oldver

                If System.IO.Directory.Exists(_cartellaAPP & "_oldVer") Then
                    Try
                        Mess("Elimino vecchia oldVersion")
                        System.IO.Directory.Delete(_cartellaAPP & "_oldVer", True)
                    Catch ex As Exception
                        Mess("Errore eliminazione vecchia installazione _oldver")
                    End Try
                End If

                Try
                    Mess("Sposto la versione corrente in oldVersion")
                    System.IO.Directory.Move(_cartellaAPP, _cartellaAPP & "_oldVer")
                Catch ex As Exception
                    ' If the rename fails, the current install's files are deleted instead. The
                    ' install is abandoned only when a directory listing fails. Otherwise
                    ' extraction goes ahead into the emptied folder.
                    If verificaFile(_cartellaAPP) = False Then
                        Mess("Errore rinomina versione corrente in OldVersion" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
                        Mess("operazione annullata ")
                        Windows.Forms.Application.DoEvents()
                        Threading.Thread.Sleep(10000)
                        Exit Sub
                    End If

                End Try

            End If

            Mess("Installazione in corso ...")
            ' effettuo la copia 

            Try
                Compression.ZipFile.ExtractToDirectory(fn, _cartellaAPP)
            Catch ex As Exception
                Mess("Errore Estrazione files dallo zip: " & ex.Message)
                Threading.Thread.Sleep(10000)
                Exit Sub
            End Try

            ' CReo l'icona sul desktop
            Mess("Creo Icona Programma sul Desktop")
            CreaShortcut(_cartellaAPP & "\" & App.Eseguibile, My.Computer.FileSystem.SpecialDirectories.Desktop, App.DescrizioneLink)

            ' Creo i menu' si "Tutti i programmi e ctr menu"
            Dim pathMenuPrg As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonStartMenu) & "\" & App.CartellaDestinazione

            Mess("Creo Icone di 'Tutti i programmi " & App.DescrizioneLink)

            If Not IO.Directory.Exists(pathMenuPrg) Then
                IO.Directory.CreateDirectory(pathMenuPrg)
            End If

            CreaShortcut(_cartellaAPP & "\" & App.Eseguibile, pathMenuPrg, App.DescrizioneLink)

            Mess("Installazione/aggiornamento avvenuto con successo")
            Threading.Thread.Sleep(2000)
            Mess("Avvio App " & App.Nome & " ...")

            Shell(_cartellaAPP & "\" & App.Eseguibile, AppWinStyle.NormalFocus)

            Mess("Elimino file Zip: " & fn)
            ' The downloaded zip is deleted only after a successful extraction and launch. Failure
            ' paths leave it in My Documents, where the next run deletes it.
            My.Computer.FileSystem.DeleteFile(fn)

        Catch ex As Exception
            Mess(ex.Message & vbCrLf & ex.StackTrace)
            Threading.Thread.Sleep(20000)
        End Try

        Threading.Thread.Sleep(5000)

    End Sub


    Private Sub MenuStrip1_ItemClicked(sender As Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

    End Sub

    Private Sub MenuStrip1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles MenuStrip1.Paint
        ' Runs on every repaint of the menu, so admin-only items follow the current _userSql.
        ' Nothing is turned into "" first so that ToLower cannot fail.
        If _userSql Is Nothing Then _userSql = ""

        ' The comparison ignores case, so "Amministratore" also unlocks the items.
        Dim UtenteAdmin As Boolean = (_userSql.ToLower = "amministratore")

        ' Menu x distribuzione 
        Me.CreaSetup.Visible = UtenteAdmin
        Me.DistribuzioneToolStripMenuItem1.Visible = UtenteAdmin

    End Sub

#End Region


End Class

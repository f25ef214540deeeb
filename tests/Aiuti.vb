Imports System.Reflection
Imports System.Reflection.Emit

' What the tests share: the stand-ins' logins, the window's own private methods, and the programs
' that the jobs publish and install.
Friend Module Aiuti

    Friend Const AdminUser As String = "amministratore"
    Friend Const AdminPassword As String = "admin-pw"
    Private _contatore As Integer = Now.Second * 1000

    ' The main window with the administrator's SQL login and the FTP site's user.
    Friend Function Amministratore() As AutoUpload
        Return New AutoUpload With {._userSql = AdminUser, ._passwordSql = AdminPassword, ._user = "ftpuser@ftp.example", ._password = "ftp-pw"}
    End Function

    ' Calls one of the window's own private methods, as its menus and commands do.
    Friend Function Chiama(f As AutoUpload, metodo As String, ParamArray args As Object()) As Object
        Dim metodi = GetType(AutoUpload).GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance)
        Return metodi.Single(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = args.Length).Invoke(f, args)
    End Function

    ' OttieniRelease: the newest release of an app for a destinatario, and its file's name.
    Friend Function UltimaRelease(f As AutoUpload, app As String, destinatario As String) As String()
        Dim args As Object() = {app, "", destinatario}
        Dim rel As String = Chiama(f, "OttieniRelease", args)
        Return {rel, args(1)}
    End Function

    ' Writes into a release folder a program of a new version, which leaves a file beside the
    ' system's temp folder when it runs; gives the version.
    Friend Function NuovaRelease(cartella As String, eseguibile As String) As String
        _contatore += 1
        Dim versione As String = String.Format("1.{0}.{1}.{2}", Now.DayOfYear, Now.Hour * 60 + Now.Minute, _contatore)
        Directory.CreateDirectory(cartella)
        File.Delete(Path.Combine(cartella, eseguibile))
        Dim ab As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(
            New AssemblyName(Path.GetFileNameWithoutExtension(eseguibile)) With {.Version = New Version(versione)},
            AssemblyBuilderAccess.Save, cartella)
        ab.SetCustomAttribute(New CustomAttributeBuilder(GetType(AssemblyFileVersionAttribute).GetConstructor({GetType(String)}), {versione}))
        ab.DefineVersionInfoResource()
        Dim tipo As TypeBuilder = ab.DefineDynamicModule(eseguibile, eseguibile).DefineType("Programma")
        Dim main As MethodBuilder = tipo.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, Nothing, Type.EmptyTypes)
        Dim il As ILGenerator = main.GetILGenerator()
        il.Emit(OpCodes.Ldstr, Avviato(eseguibile))
        il.Emit(OpCodes.Ldstr, versione)
        il.Emit(OpCodes.Call, GetType(File).GetMethod("WriteAllText", {GetType(String), GetType(String)}))
        il.Emit(OpCodes.Ret)
        tipo.CreateType()
        ab.SetEntryPoint(main, PEFileKinds.WindowApplication)
        ab.Save(eseguibile)
        Return versione
    End Function

    ' The file that a program of NuovaRelease leaves when it runs.
    Friend Function Avviato(eseguibile As String) As String
        Return Path.Combine(Path.GetTempPath(), eseguibile & ".avviato")
    End Function

    ' Starts AutoUpdate.exe as its users do, with its parameters, and waits for it to end.
    Friend Sub Esegui(Optional parametri As String = "")
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AutoUpdate.exe")
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & parametri) With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(120000), "AutoUpdate.exe did not end")
        End Using
    End Sub

End Module

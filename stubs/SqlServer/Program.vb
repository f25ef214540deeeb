' Stand-in for the SQL Server that AutoUpdate reaches at sqlserver.example:1433 (database avvisi):
' a TDS server on 127.0.0.1:1433 that talks TLS, accepts only the logins it is given and answers
' the procedures ver and SPApp0InsReleaseAvvisi of src/avvisi.sql from rows it holds while it runs.
' Arguments: certificate.pem key.pem user=password [user=password ...]
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim cert As X509Certificate2 = X509Certificate2.CreateFromPemFile(args(0), args(1))
        Dim logins As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each login As String In args.Skip(2)
            Dim i As Integer = login.IndexOf("="c)
            logins(login.Substring(0, i)) = login.Substring(i + 1)
        Next

        Dim db As New Avvisi
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, logins: " & String.Join(", ", logins.Keys))

        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(logins, db)
            Dim t As New Thread(Sub()
                                    Try
                                        session.Run(client, cert)
                                    Catch ex As Exception
                                        Console.WriteLine("connection ended: " & ex.Message)
                                    End Try
                                End Sub)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

End Module

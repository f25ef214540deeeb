' One client connection of the SQL Server stand-in, in the TDS protocol that SqlClient speaks:
' PRELOGIN, the TLS handshake carried in PRELOGIN packets, then TLS carrying LOGIN7 and the RPC
' calls of the two procedures.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Only the TLS 1.2 handshake is done here, whereas SQL Server also negotiates the other TLS
''' versions that its settings allow, so a client limited to another version fails at this step.
''' </summary>
Public Class TdsSession

    Private Const TypeRpc As Byte = &H3
    Private Const TypeReply As Byte = &H4
    Private Const TypePrelogin As Byte = &H12
    Private Const PacketSize As Integer = 4096
    ' Latin1_General_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly _logins As Dictionary(Of String, String)
    Private ReadOnly _db As Avvisi

    Public Sub New(logins As Dictionary(Of String, String), db As Avvisi)
        _logins = logins
        _db = db
    End Sub

    Public Sub Run(client As TcpClient, cert As X509Certificate2)
        Using client
            Dim tcp As Stream = client.GetStream()
            Dim type As Byte
            ReadMessage(tcp, type)
            ' VERSION 15.0.2000, ENCRYPTION on, INSTOPT 0, THREADID empty, MARS off
            Send(tcp, {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                       15, 0, 7, &HD0, 0, 0, 1, 0, 0})

            Dim carrier As New PreloginCarrier(tcp)
            Using tls As New SslStream(carrier)
                ' Only TLS 1.2 is offered, unlike SQL Server, which can negotiate other TLS
                ' versions too.
                tls.AuthenticateAsServer(cert, False, SslProtocols.Tls12, False)
                carrier.Handshake = False
                If Not Login(tls, ReadMessage(tls, type)) Then Exit Sub
                Do
                    Dim message As Byte() = ReadMessage(tls, type)
                    If message Is Nothing Then Exit Do
                    ' Only RPC messages are answered; a SQL batch or any other message type gets
                    ' no reply at all, unlike SQL Server, which answers each request, so a client
                    ' sending plain command text would wait here for ever.
                    If type = TypeRpc Then Send(tls, CallProcedure(message))
                Loop
            End Using
        End Using
    End Sub

    ' LOGIN7: accepts only a user and password that it was given.
    Private Function Login(tls As Stream, message As Byte()) As Boolean
        Dim user As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 40), 2 * BitConverter.ToUInt16(message, 42))
        Dim start As Integer = BitConverter.ToUInt16(message, 44)
        Dim password(2 * BitConverter.ToUInt16(message, 46) - 1) As Byte
        For i As Integer = 0 To password.Length - 1
            Dim b As Byte = message(start + i) Xor CByte(&HA5)
            password(i) = (b << 4) Or (b >> 4)
        Next

        Dim known As String = Nothing
        Dim ok As Boolean = _logins.TryGetValue(user, known) AndAlso known = Encoding.Unicode.GetString(password)
        Dim w As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        If ok Then
            w.Write({&HE3, 8, 0, 7, 5}) ' ENVCHANGE collation
            w.Write(Collation)
            w.Write(CByte(0))
            Dim name As String = "Microsoft SQL Server"
            w.Write(CByte(&HAD)) ' LOGINACK, TDS 7.4
            w.Write(CShort(10 + 2 * name.Length))
            w.Write({1, &H74, 0, 0, 4, CByte(name.Length)})
            w.Write(name.ToCharArray())
            w.Write({15, 0, 7, &HD0})
            Done(w, &HFD, 0)
        Else
            ErrorToken(w, 18456, 14, "Login failed for user '" & user & "'.")
            Done(w, &HFD, 2)
        End If
        Send(tls, CType(w.BaseStream, MemoryStream).ToArray())
        Return ok
    End Function

    ' RPC: the procedure's name, then its parameters, NVARCHAR or DATETIMN, answered as a result set.
    Private Function CallProcedure(message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim proc As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadUInt16()))
        r.ReadUInt16()
        Dim p As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Only NVARCHAR and DATETIMN parameters are read; any other type throws and ends the
        ' connection, whereas SQL Server accepts every parameter type.
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            r.ReadByte()
            Select Case r.ReadByte()
                Case &HE7
                    r.ReadBytes(7)
                    Dim size As Integer = r.ReadUInt16()
                    p(name) = If(size = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(size)))
                Case &H6F
                    r.ReadByte()
                    p(name) = If(r.ReadByte() = 0, Nothing,
                                 CType(New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10 / 3), DateTime?))
                Case Else
                    Throw New NotSupportedException("parameter type of " & name)
            End Select
        End While

        Dim w As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        ' The name is matched whole, so a schema-qualified call such as dbo.ver gets error 2812
        ' here, while SQL Server would resolve it to the same procedure.
        Select Case proc.ToLowerInvariant()
            Case "ver"
                Dim row As String() = _db.Ver(p("@app"), p("@impresa"))
                Dim columns As String() = {"release", "relSetup", "Nomefile"}
                w.Write({&H81, 3, 0})
                For Each column As String In columns
                    w.Write({0, 0, 0, 0, 1, 0, &HE7, 100, 0})
                    w.Write(Collation)
                    BVarChar(w, column)
                Next
                w.Write(CByte(&HD1))
                For Each value As String In row
                    If value Is Nothing Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        w.Write(CUShort(2 * value.Length))
                        w.Write(value.ToCharArray())
                    End If
                Next
                Done(w, &HFE, &H10)
            Case "spapp0insreleaseavvisi"
                Dim id As Integer = _db.Inserisci(p("@app"), p("@release"), p("@DataRilascio"), p("@destinatario"),
                                                  p("@NomeFile"), p("@RelSetup"))
                ' one nullable INTN column: SqlClient reads a column that is not nullable as fixed INT4
                w.Write({&H81, 1, 0, 0, 0, 0, 0, 1, 0, &H26, 4})
                BVarChar(w, "id")
                w.Write({&HD1, 4})
                w.Write(id)
                Done(w, &HFE, &H10)
            Case Else
                ErrorToken(w, 2812, 16, "Could not find stored procedure '" & proc & "'.")
                Done(w, &HFE, 2)
        End Select
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(text.ToCharArray())
    End Sub

    Private Shared Sub ErrorToken(w As BinaryWriter, number As Integer, severity As Byte, text As String)
        w.Write(CByte(&HAA))
        w.Write(CShort(4 + 1 + 1 + 2 + 2 * text.Length + 1 + 1 + 4))
        w.Write(number)
        w.Write({1, severity})
        w.Write(CShort(text.Length))
        w.Write(text.ToCharArray())
        w.Write({0, 0})
        w.Write(0)
    End Sub

    ' DONE (FD) or DONEPROC (FE) with its status; one row counted when the status says so.
    Private Shared Sub Done(w As BinaryWriter, token As Byte, status As Short)
        w.Write(token)
        w.Write(status)
        w.Write(CShort(0))
        w.Write(If((status And &H10) <> 0, 1L, 0L))
    End Sub

    ' A whole message: its packets up to the one marked end of message; Nothing when the client has gone.
    Private Shared Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(s, header) Then Return Nothing
            type = header(0)
            Dim payload((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExactly(s, payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Function ReadExactly(s As Stream, buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = s.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' A reply message, in packets of at most PacketSize bytes.
    Private Shared Sub Send(s As Stream, message As Byte())
        Send(s, TypeReply, message)
    End Sub

    Friend Shared Sub Send(s As Stream, type As Byte, message As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, message.Length - offset)
            Dim last As Boolean = offset + size = message.Length
            Dim total As Integer = size + 8
            s.Write({type, If(last, CByte(1), CByte(0)), CByte(total >> 8), CByte(total And &HFF), 0, 0, 1, 0}, 0, 8)
            s.Write(message, offset, size)
            offset += size
        Loop Until offset = message.Length
        s.Flush()
    End Sub

    ' Carries the TLS handshake inside PRELOGIN packets, then passes the TLS stream through as it is.
    Private Class PreloginCarrier
        Inherits Stream

        Private ReadOnly _inner As Stream
        Private _left As Integer
        Public Handshake As Boolean = True

        Public Sub New(inner As Stream)
            _inner = inner
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            If Not Handshake Then Return _inner.Read(buffer, offset, count)
            If _left = 0 Then
                Dim header(7) As Byte
                If Not TdsSession.ReadExactly(_inner, header) Then Return 0
                _left = header(2) * 256 + header(3) - 8
            End If
            Dim n As Integer = _inner.Read(buffer, offset, Math.Min(count, _left))
            _left -= n
            Return n
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            If Handshake Then
                Send(_inner, TypePrelogin, buffer.Skip(offset).Take(count).ToArray())
            Else
                _inner.Write(buffer, offset, count)
            End If
        End Sub

        Public Overrides Sub Flush()
            _inner.Flush()
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class

End Class

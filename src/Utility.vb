Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

''' <summary>
''' Round-trips strings through TripleDES. Text becomes UTF-16 bytes, is encrypted with the fixed
''' key and IV below, and is stored as Base64.
''' </summary>
Module Utility

    'chiave di crypto
    Private m_key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, _
    13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24}
    'vettore di inizializzazione
    Private m_iv() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}

    ''' <summary>
    ''' One provider is shared by both functions, and each call sets Key and IV before making its
    ''' transform.
    ''' </summary>
    Private m_tripledes As New TripleDESCryptoServiceProvider

    Public Sub SalvaFileCriptato(ByVal File As String, ByVal Testo As String)
        Testo = CriptaStringa(Testo)
        ' False overwrites any existing file rather than appending.
        Using TW As New StreamWriter(File, False)
            TW.Write(Testo)
        End Using
    End Sub

    Public Function LeggiFileCriptato(ByVal File As String) As String
        Try
            Using TR As New StreamReader(File)
                LeggiFileCriptato = TR.ReadToEnd
            End Using
            LeggiFileCriptato = DeCriptaStringa(LeggiFileCriptato)
        Catch ex As Exception
            LeggiFileCriptato = ""
        End Try
    End Function

    Public Function CriptaStringa(ByVal plaintext As String) As String
        m_tripledes.Key = m_key
        m_tripledes.IV = m_iv
        ' UTF-16 uses two bytes per character, and DeCriptaStringa must decode with the same
        ' encoding.
        Dim buffer() As Byte = Encoding.Unicode.GetBytes(plaintext)
        Dim stream As New MemoryStream

        Dim cs As New CryptoStream(stream, m_tripledes.CreateEncryptor, CryptoStreamMode.Write)
        cs.Write(buffer, 0, buffer.Length)
        ' Pads to whole 8-byte blocks. For example, 5 characters make 10 bytes, which pad to 16
        ' bytes and give 24 Base64 characters.
        cs.FlushFinalBlock()
        Return Convert.ToBase64String(stream.ToArray)
    End Function

    Public Function DeCriptaStringa(ByVal encryptedtext As String) As String
        m_tripledes.Key = m_key
        m_tripledes.IV = m_iv
        ' Throws FormatException on text that is not Base64.
        Dim buffer() As Byte = Convert.FromBase64String(encryptedtext)
        Dim stream As New MemoryStream

        Dim cs As New CryptoStream(stream, m_tripledes.CreateDecryptor, CryptoStreamMode.Write)
        cs.Write(buffer, 0, buffer.Length)
        ' Removes the padding, and throws CryptographicException when the padding is invalid.
        cs.FlushFinalBlock()
        Return Encoding.Unicode.GetString(stream.ToArray)
    End Function

End Module

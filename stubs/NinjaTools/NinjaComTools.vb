' STAND-IN for the NinjaTools COM component (NinjaTools.NinjaComTools), the maker's native
' string/buffer cipher and APR buffer builder, which is not available here. It is written from
' the way HelpersAutoprov/HelpersNinjaTools.vb, XLicense.vb, IncomingParams.vb, licensing.aspx.vb,
' API_v_1_8.vb and PhoneLicensing.vb call it. Its output is NOT compatible with the real
' component (which cannot be matched): data encrypted by the real component (licence files,
' phone requests) does not decrypt here and gives "".
'
' Ciphers (System.Security.Cryptography only):
'  - Keys are derived per salt: HMAC-SHA256 keyed with "NinjaComTools/" & salt over a purpose
'    label ("enc", "mac", "buf", "buf-nonce"). An empty salt is allowed and gives a fixed key,
'    the way the callers use "" for the built-in key.
'  - Strings: AES-256-CBC with a random IV, then HMAC-SHA256 over IV and cipher text
'    (encrypt-then-MAC). The result is standard Base64 of IV(16) | cipher text | tag(32).
'    "" encrypts to "" and decrypts to "".
'  - Buffers: AES-256 in counter mode (keystream of AES blocks over a per-salt nonce and a block
'    counter). Callers allocate outBuff with the length of inBuff and expect it filled in place,
'    so the cipher keeps the length and carries no IV: the same salt always gives the same
'    keystream. BufferCryptType only names the real component's modes; every mode uses this
'    cipher here.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace NinjaTools

    ''' <summary>
    ''' Cipher selector of the real component. The stand-in accepts it and uses AES-CTR for every
    ''' value.
    ''' </summary>
    Public Enum BufferCryptType
        bctBlowFish = 0
    End Enum

    ''' <summary>
    ''' Stateless, so one instance can be shared by all requests (HelpersNinjaTools keeps one in
    ''' application state).
    ''' </summary>
    Public Class NinjaComTools

        Private Const KeyPrefix As String = "NinjaComTools/"
        Private Const IvLength As Integer = 16
        Private Const TagLength As Integer = 32

        Public Sub New()

        End Sub

#Region "Keys"

        Private Shared Function DeriveKey(ByVal salt As String, ByVal purpose As String) As Byte()
            Using h As New HMACSHA256(Encoding.UTF8.GetBytes(KeyPrefix & If(salt, "")))
                Return h.ComputeHash(Encoding.UTF8.GetBytes(purpose))
            End Using
        End Function

        Private Shared Function CreateAes(ByVal key As Byte()) As Aes
            Dim a As Aes = Aes.Create()
            a.KeySize = 256
            a.Key = key
            Return a
        End Function

        ''' <summary>
        ''' Compares two byte arrays in time independent of where they differ.
        ''' </summary>
        Private Shared Function SameBytes(ByVal a As Byte(), ByVal b As Byte()) As Boolean
            If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
            Dim diff As Integer = 0
            For i As Integer = 0 To a.Length - 1
                diff = diff Or (CInt(a(i)) Xor CInt(b(i)))
            Next
            Return diff = 0
        End Function

#End Region

#Region "Strings"

        ''' <summary>
        ''' Encrypts UTF-8 text with the salt. Each call uses a fresh IV, so the same text gives a
        ''' different result every time. Nothing or "" gives "".
        ''' </summary>
        Public Function EncryptString(ByVal plainStr As String, ByVal saltKey As String) As String
            If String.IsNullOrEmpty(plainStr) Then Return ""

            Dim iv(IvLength - 1) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(iv)
            End Using

            Dim cipher As Byte()
            Using a As Aes = CreateAes(DeriveKey(saltKey, "enc"))
                a.Mode = CipherMode.CBC
                a.Padding = PaddingMode.PKCS7
                a.IV = iv
                Using enc As ICryptoTransform = a.CreateEncryptor()
                    Dim plain As Byte() = Encoding.UTF8.GetBytes(plainStr)
                    cipher = enc.TransformFinalBlock(plain, 0, plain.Length)
                End Using
            End Using

            Dim body(iv.Length + cipher.Length - 1) As Byte
            Buffer.BlockCopy(iv, 0, body, 0, iv.Length)
            Buffer.BlockCopy(cipher, 0, body, iv.Length, cipher.Length)

            Dim tag As Byte()
            Using h As New HMACSHA256(DeriveKey(saltKey, "mac"))
                tag = h.ComputeHash(body)
            End Using

            Dim result(body.Length + tag.Length - 1) As Byte
            Buffer.BlockCopy(body, 0, result, 0, body.Length)
            Buffer.BlockCopy(tag, 0, result, body.Length, tag.Length)
            Return Convert.ToBase64String(result)
        End Function

        ''' <summary>
        ''' Reverses EncryptString with the same salt. Anything that is not such a text (not
        ''' Base64, too short, altered, or encrypted with another salt) gives "", never an
        ''' exception.
        ''' </summary>
        Public Function DecryptString(ByVal encryptedStr As String, ByVal saltKey As String) As String
            If String.IsNullOrEmpty(encryptedStr) Then Return ""
            Try
                Dim data As Byte() = Convert.FromBase64String(encryptedStr.Trim())
                ' IV, at least one AES block, tag.
                If data.Length < IvLength + 16 + TagLength Then Return ""
                Dim bodyLength As Integer = data.Length - TagLength
                If (bodyLength - IvLength) Mod 16 <> 0 Then Return ""

                Dim tag(TagLength - 1) As Byte
                Buffer.BlockCopy(data, bodyLength, tag, 0, TagLength)
                Dim expected As Byte()
                Using h As New HMACSHA256(DeriveKey(saltKey, "mac"))
                    expected = h.ComputeHash(data, 0, bodyLength)
                End Using
                If Not SameBytes(tag, expected) Then Return ""

                Dim iv(IvLength - 1) As Byte
                Buffer.BlockCopy(data, 0, iv, 0, IvLength)
                Using a As Aes = CreateAes(DeriveKey(saltKey, "enc"))
                    a.Mode = CipherMode.CBC
                    a.Padding = PaddingMode.PKCS7
                    a.IV = iv
                    Using dec As ICryptoTransform = a.CreateDecryptor()
                        Dim plain As Byte() = dec.TransformFinalBlock(data, IvLength, bodyLength - IvLength)
                        Return Encoding.UTF8.GetString(plain)
                    End Using
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

#End Region

#Region "Buffers"

        ''' <summary>
        ''' XORs inBuff with the AES-CTR keystream of the salt into outBuff. outBuff keeps its array
        ''' when it already has the length of inBuff (the callers allocate it so); otherwise it gets
        ''' a new array of that length. Nothing as input gives an empty output.
        ''' </summary>
        Private Shared Sub ApplyKeystream(ByVal inBuff As Byte(), ByRef outBuff As Byte(), ByVal salt As String)
            If inBuff Is Nothing Then
                outBuff = New Byte() {}
                Return
            End If
            If outBuff Is Nothing OrElse outBuff.Length <> inBuff.Length Then
                outBuff = New Byte(inBuff.Length - 1) {}
            End If
            If inBuff.Length = 0 Then Return

            Dim nonce As Byte() = DeriveKey(salt, "buf-nonce")
            Dim counterBlock(15) As Byte
            Buffer.BlockCopy(nonce, 0, counterBlock, 0, 8)
            Dim keyBlock(15) As Byte

            Using a As Aes = CreateAes(DeriveKey(salt, "buf"))
                a.Mode = CipherMode.ECB
                a.Padding = PaddingMode.None
                Using enc As ICryptoTransform = a.CreateEncryptor()
                    Dim counter As ULong = 0
                    Dim pos As Integer = 0
                    While pos < inBuff.Length
                        ' Big-endian block counter in the last 8 bytes.
                        Dim c As ULong = counter
                        For i As Integer = 15 To 8 Step -1
                            counterBlock(i) = CByte(c And &HFFUL)
                            c >>= 8
                        Next
                        enc.TransformBlock(counterBlock, 0, 16, keyBlock, 0)
                        Dim n As Integer = Math.Min(16, inBuff.Length - pos)
                        For i As Integer = 0 To n - 1
                            outBuff(pos + i) = inBuff(pos + i) Xor keyBlock(i)
                        Next
                        pos += n
                        counter += 1UL
                    End While
                End Using
            End Using
        End Sub

        Public Sub EncryptBuffer(ByVal inBuff As Byte(), ByRef outBuff As Byte(), ByVal salt As String, ByVal cryptType As BufferCryptType)
            ApplyKeystream(inBuff, outBuff, salt)
        End Sub

        Public Sub DecryptBuffer(ByVal inBuff As Byte(), ByRef outBuff As Byte(), ByVal salt As String, ByVal cryptType As BufferCryptType)
            ApplyKeystream(inBuff, outBuff, salt)
        End Sub

#End Region

#Region "APR buffer"

        ''' <summary>
        ''' Builds an APR (the phone's provisioning settings file) and returns it as Base64.
        ''' The template is a UTF-8 text file of "\Path\Name=Value" lines (lines starting with ";"
        ''' and lines without "=" are kept as they are). allParams holds "\Path\Name=Value" entries
        ''' separated by "|" or line breaks; each one replaces the template line of the same name
        ''' (names compare case-insensitively) or is appended. paramsWritten is the number of
        ''' entries of allParams that went into the result. The text is encrypted with the buffer
        ''' cipher of the salt ("" is the built-in key). A missing template throws
        ''' FileNotFoundException.
        ''' </summary>
        Public Function CreateBufferBase64(ByVal templateFileName As String, ByVal allParams As String, ByRef paramsWritten As Integer, ByVal salt As String) As String
            paramsWritten = 0
            If String.IsNullOrEmpty(templateFileName) OrElse Not File.Exists(templateFileName) Then
                Throw New FileNotFoundException("APR template not found", templateFileName)
            End If

            Dim lines As New List(Of String)(File.ReadAllText(templateFileName, Encoding.UTF8).Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None))
            ' A trailing line break leaves one empty entry at the end.
            If lines.Count > 0 AndAlso lines(lines.Count - 1) = "" Then lines.RemoveAt(lines.Count - 1)

            Dim index As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To lines.Count - 1
                Dim name As String = ParamName(lines(i))
                If name IsNot Nothing AndAlso Not index.ContainsKey(name) Then index.Add(name, i)
            Next

            If Not String.IsNullOrEmpty(allParams) Then
                For Each entry As String In allParams.Split(New String() {"|", vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    Dim name As String = ParamName(entry)
                    If name Is Nothing Then Continue For
                    If index.ContainsKey(name) Then
                        lines(index(name)) = entry
                    Else
                        index.Add(name, lines.Count)
                        lines.Add(entry)
                    End If
                    paramsWritten += 1
                Next
            End If

            Dim plain As Byte() = Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines) & vbCrLf)
            Dim encrypted As Byte() = Nothing
            ApplyKeystream(plain, encrypted, salt)
            Return Convert.ToBase64String(encrypted)
        End Function

        ''' <summary>
        ''' The name part of a "name=value" line, or Nothing for comments, blank lines and lines
        ''' without "=".
        ''' </summary>
        Private Shared Function ParamName(ByVal line As String) As String
            If String.IsNullOrEmpty(line) OrElse line.StartsWith(";") Then Return Nothing
            Dim p As Integer = line.IndexOf("="c)
            If p < 1 Then Return Nothing
            Return line.Substring(0, p).Trim()
        End Function

#End Region

    End Class

End Namespace

Imports HelpersObnorelPublic
Imports System.Text
Imports System.Security.Cryptography

Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Starting value of ExpiryDays in Tools.InitResponseLicense. Tools.SetExpiryDays later
    ''' overwrites it with zero or with the time left on a trial, so only a reply that never passes
    ''' through SetExpiryDays keeps this default.
    ''' </summary>
    Private Const pDefaultTrialDays As Integer = 7
    ''' <summary>
    ''' Shared key string for every encrypt and decrypt call here and in Services, Testing and
    ''' Tools, so both sides must use the same string. AesKeyBytes keeps only its first 16
    ''' characters as ASCII bytes, so characters beyond the sixteenth have no effect.
    ''' </summary>
    Public Shared AES_Encryption_SDK_INTERN_KEY = "<AES-SDK-KEY>"

    ''' <summary>
    ''' Nested helpers for AES in CBC mode with zero padding, using Base64 as the text form.
    ''' Encryption and Decryption share the same key setup, so data written by one can be read by
    ''' the other.
    ''' </summary>
    Public Class AESCrypto

        ''' <summary>
        ''' Encrypts one fixed request string and writes the Base64 result as the HTTP response. The
        ''' string uses the same semicolon-separated name=value form that Services.DoTask decrypts
        ''' and parses.
        ''' </summary>
        Public Shared Sub DoTask()
            Dim value As String = ""
            value = "sessionid=65412vsv213;schemeguid=b45c9d00c8b7478083eb4c58fb73e6bf;brandid=100;partnerid=12940;machineid=JAr93I1WBBZlBXj1Ay0VbjtwOuN7Y7ZL;prevmachineid=0hYbtIod2ydFBllOV6eNCFybk4MxJCUt;lcid=1033;id=;customernumber=4060000;licensekey=<LICENSE-KEY>;parentwindow=splashscreen"


            Dim encValue As String = AESCrypto.Encryption.String2String(value, AES_Encryption_SDK_INTERN_KEY)
            HTTP.ResponseString(encValue)
        End Sub

        Private Shared Function RedimAesKey(ByVal key As String) As String
            If key.Length Mod 16 <> 0 Then
                'pad it out to next byte boundary
                key = key.PadRight(16 * ((key.Length \ 16) + 1), Chr(0))
            End If

            Return key.Substring(0, Math.Min(key.Length, 16))
        End Function
        ''' <summary>
        ''' Returns exactly keyLength bytes: the key is cut to keyLength characters, ASCII-encoded,
        ''' then zero-filled by Array.Resize. For example, a 10-character key with keyLength 16
        ''' gives its 10 bytes followed by 6 zero bytes. ASCII encoding turns any non-ASCII
        ''' character into '?'.
        ''' </summary>
        Private Shared Function AesKeyBytes(ByVal key As String, ByVal keyLength As Integer) As Byte()
            Dim results() As Byte = New Byte(0 To keyLength - 1) {}
            If Not String.IsNullOrEmpty(key) Then
                If key.Length > keyLength Then
                    key = key.Substring(0, keyLength)
                End If
                ' GetBytes returns a new array sized to the string, so the Resize on the next line
                ' is what restores the fixed key length.
                results = System.Text.Encoding.ASCII.GetBytes(key)
                Array.Resize(results, keyLength)
            End If
            Return results
        End Function
        ''' <summary>
        ''' Any Base64 decoding error is swallowed and a one-byte array is returned instead, because
        ''' New Byte(0) declares index 0 only. Callers therefore always get a byte array to decrypt
        ''' rather than an exception.
        ''' </summary>
        Private Shared Function FromBase64(ByVal inString As String) As Byte()
            Try
                Return Convert.FromBase64String(inString)
            Catch ex As System.Exception
            End Try
            Return New Byte(0) {}
        End Function
        ''' <summary>
        ''' Null or empty input gives an empty string instead of an exception, and
        ''' Base64FormattingOptions.None keeps the output on a single line.
        ''' </summary>
        Private Shared Function ToBase64(ByVal inBytes() As Byte) As String
            If (inBytes IsNot Nothing) AndAlso (inBytes.Length > 0) Then
                Return Convert.ToBase64String(inBytes, Base64FormattingOptions.None)
            Else
                Return ""
            End If

        End Function
        Private Shared Function ToHexString(ByVal inBytes() As Byte) As String
            If (inBytes IsNot Nothing) AndAlso (inBytes.Length > 0) Then
                Dim sb As StringBuilder = New StringBuilder
                For Each b As Byte In inBytes
                    sb.AppendFormat("0x{0:x2} ", b)
                Next
                Return sb.ToString
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' All four entry points funnel into AESEncrypt and differ only in form. String inputs are
        ''' UTF-8 encoded first, and the *2String variants return Base64 text instead of raw bytes.
        ''' </summary>
        Public Class Encryption

            Public Shared Function Bytes2Bytes(ByVal inBytes As Byte(), ByVal key As String) As Byte()
                Return AESEncrypt(inBytes, key)
            End Function
            Public Shared Function Bytes2String(ByVal inBytes As Byte(), ByVal key As String) As String
                Return AESCrypto.ToBase64(AESEncrypt(inBytes, key))
            End Function
            Public Shared Function String2Bytes(ByVal inString As String, ByVal key As String) As Byte()
                Return AESEncrypt(System.Text.Encoding.UTF8.GetBytes(inString), key)
            End Function
            Public Shared Function String2String(ByVal inString As String, ByVal key As String) As String
                Return AESCrypto.ToBase64(String2Bytes(inString, key))
            End Function

            ''' <summary>
            ''' Key and IV are the same 16 bytes from AesKeyBytes, so the same plaintext and key
            ''' string always give the same ciphertext, and AESDecrypt must set both the same way.
            ''' Zero padding extends the data to a multiple of 16 bytes without adding a length
            ''' marker; for example, 20 bytes in give 32 bytes out.
            ''' </summary>
            Private Shared Function AESEncrypt(inBytes As Byte(), key As String) As Byte()
                Dim cryptoServiceProvider As New AesCryptoServiceProvider
                cryptoServiceProvider.Padding = PaddingMode.Zeros
                cryptoServiceProvider.Mode = CipherMode.CBC
                cryptoServiceProvider.Key = AesKeyBytes(key, 16)
                cryptoServiceProvider.IV = cryptoServiceProvider.Key

                Dim encryptor As ICryptoTransform = cryptoServiceProvider.CreateEncryptor()
                Dim res() As Byte = encryptor.TransformFinalBlock(inBytes, 0, inBytes.Length)
                Return res
            End Function

        End Class

        ''' <summary>
        ''' Mirrors Encryption with the same key derivation, mode, padding and key-as-IV. Input
        ''' produced any other way decrypts to unusable bytes or to AESDecrypt's error text.
        ''' </summary>
        Public Class Decryption

            Public Shared Function Bytes2Bytes(ByVal inBytes As Byte(), ByVal key As String) As Byte()
                Return AESDecrypt(inBytes, key)
            End Function
            Public Shared Function String2Bytes(ByVal inString As String, ByVal key As String) As Byte()
                Return AESDecrypt(AESCrypto.FromBase64(inString), key)
            End Function

            ''' <summary>
            ''' Zero padding leaves trailing zero bytes after decryption; these become Chr(0)
            ''' characters and are removed here. Any Chr(0) inside the text is removed as well.
            ''' </summary>
            Public Shared Function Bytes2String(ByVal inBytes As Byte(), ByVal key As String) As String
                Dim tmp As Byte() = AESDecrypt(inBytes, key)
                Dim tmpString As String = InOut.ByteArrayToString(tmp, System.Text.Encoding.UTF8)
                tmpString = Replace(tmpString, Chr(0), "")
                Return tmpString
            End Function
            Public Shared Function String2String(ByVal inString As String, ByVal key As String) As String
                Return Bytes2String(AESCrypto.FromBase64(inString), key)
            End Function


            ''' <summary>
            ''' Exceptions from the transform never reach the caller. On failure, for instance input
            ''' that is not a whole number of 16-byte blocks, this returns the ASCII bytes of an
            ''' '[ERROR]' line plus the exception text, and callers receive that as if it were the
            ''' plaintext.
            ''' </summary>
            Private Shared Function AESDecrypt(inBytes As Byte(), key As String) As Byte()
                Dim cryptoServiceProvider As New AesCryptoServiceProvider
                cryptoServiceProvider.Padding = PaddingMode.Zeros
                cryptoServiceProvider.Mode = CipherMode.CBC
                cryptoServiceProvider.Key = AesKeyBytes(key, 16)
                cryptoServiceProvider.IV = cryptoServiceProvider.Key

                Dim decryptor As ICryptoTransform = cryptoServiceProvider.CreateDecryptor()
                Dim decrypted() As Byte = Nothing
                Try
                    decrypted = decryptor.TransformFinalBlock(inBytes, 0, inBytes.Length)
                Catch ex As System.Exception
                    Dim message As String = $"[ERROR] - Exception while trying to decrypt{Environment.NewLine}{ex.Message}"
                    decrypted = Encoding.ASCII.GetBytes(message)
                End Try

                Return decrypted
            End Function
        End Class

    End Class

End Class
End Namespace

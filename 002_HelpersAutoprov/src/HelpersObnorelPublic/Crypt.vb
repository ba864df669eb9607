Imports System.Security.Cryptography
Imports System.Text

Namespace HelpersObnorelPublic
    Public Class Crypt

        Public Class MD5

            ''' <summary>
            ''' Hex: 32 lower-case hex digits (the default; used for IDs and the GUID/MD5 columns).
            ''' MD5Half: 32 upper-case hex digits, one per half byte (the form Windows Installer
            ''' wants when the hash becomes a GUID). md5H32: 32 lower-case hex digits, as Hex (used
            ''' as 32-byte AES key and IV text).
            ''' </summary>
            Public Enum MD5Format
                Hex
                MD5Half
                md5H32
            End Enum

            ''' <summary>MD5 of the UTF-8 bytes of text (Nothing counts as "") in the given format.</summary>
            Public Shared Function MD5Hash(ByVal text As String, Optional ByVal format As MD5Format = MD5Format.Hex) As String
                Dim hash As Byte()
                Using md As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                    hash = md.ComputeHash(Encoding.UTF8.GetBytes(If(text, "")))
                End Using
                Dim sb As New StringBuilder(32)
                Dim fmt As String = If(format = MD5Format.MD5Half, "X2", "x2")
                For Each b As Byte In hash
                    sb.Append(b.ToString(fmt))
                Next
                Return sb.ToString
            End Function

        End Class

        ''' <summary>
        ''' AES with key and IV given as text: their bytes in the given encoding, cut or padded with
        ''' zeros to keySize/8 bytes (key) and 16 bytes (IV). Padding is Zeros, as in the other AES
        ''' helpers of this code base (AutoprovLibs.v2017.Cloud.AESCrypto), so a receiver decrypts
        ''' with the same key/IV text and removes trailing NUL characters.
        ''' </summary>
        Public Class AES
            Private ReadOnly _key As Byte()
            Private ReadOnly _iv As Byte()
            Private ReadOnly _mode As CipherMode
            Private ReadOnly _encoding As Encoding

            Public Sub New(ByVal key As String, ByVal iv As String, ByVal keySize As Integer, ByVal mode As CipherMode, ByVal encoding As Encoding)
                _encoding = If(encoding, Encoding.UTF8)
                _key = ToLength(_encoding.GetBytes(If(key, "")), keySize \ 8)
                _iv = ToLength(_encoding.GetBytes(If(iv, "")), 16)
                _mode = mode
            End Sub

            ''' <summary>The Base64 text of the cipher of the text's bytes in the encoding.</summary>
            Public Function EncryptData(ByVal text As String) As String
                Using alg As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                    alg.KeySize = _key.Length * 8
                    alg.Key = _key
                    alg.IV = _iv
                    alg.Mode = _mode
                    alg.Padding = PaddingMode.Zeros
                    Dim plain As Byte() = _encoding.GetBytes(If(text, ""))
                    Using enc As ICryptoTransform = alg.CreateEncryptor()
                        Return Convert.ToBase64String(enc.TransformFinalBlock(plain, 0, plain.Length))
                    End Using
                End Using
            End Function

            Private Shared Function ToLength(ByVal bytes As Byte(), ByVal length As Integer) As Byte()
                Array.Resize(bytes, length)
                Return bytes
            End Function
        End Class

    End Class
End Namespace

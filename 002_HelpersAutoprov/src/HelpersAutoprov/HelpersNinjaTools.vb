' Provides string and byte-buffer encryption and decryption, plus key-buffer generation, through
' one NinjaComTools instance kept in ASP.NET application state. Each public method first gets that
' instance from GetNinjaToolsFromApplication and then hands its arguments to the matching
' NinjaComTools call.
Imports NinjaTools

Namespace HelpersAutoprov
Public Class HelpersNinjaTools
    ''' <summary>
    ''' Reads the cached instance under a fixed application key and stores a new one when none is
    ''' found. Errors on read and write are swallowed, so without an HTTP context a fresh, uncached
    ''' instance is built on every call.
    ''' </summary>
    Private Shared Function GetNinjaToolsFromApplication() As NinjaComTools
        Dim NinjaTools As NinjaComTools = Nothing
        Try
            NinjaTools = System.Web.HttpContext.Current.Application("Application_NinjaToolsHelper")
        Catch ex As Exception
        End Try
        If IsNothing(NinjaTools) Then
            NinjaTools = New NinjaComTools
            Try
                System.Web.HttpContext.Current.Application("Application_NinjaToolsHelper") = NinjaTools
            Catch ex As Exception

            End Try
        End If
        Return NinjaTools
    End Function


    Public Shared Function EncryptString(ByVal PlainStr As String, ByVal SaltKey As String) As String
        Dim NT As NinjaComTools = GetNinjaToolsFromApplication()
        Dim res As String = NT.EncryptString(PlainStr, SaltKey)
        Return res
    End Function
    ''' <summary>
    ''' SaltKey defaults to an empty string, so callers may omit it here, unlike EncryptString.
    ''' </summary>
    Public Shared Function DecryptString(ByVal EncryptedStr As String, Optional ByVal SaltKey As String = "") As String
        Dim NT As NinjaComTools = GetNinjaToolsFromApplication()
        Dim res As String = NT.DecryptString(EncryptedStr, SaltKey)
        Return res
    End Function
    Public Shared Function EncryptBuffer(ByVal inBuff As Byte(), salt As String, cryptType As BufferCryptType) As Byte()
        Dim NT As NinjaComTools = GetNinjaToolsFromApplication()

        ' Makes the output array the same length as the input and passes it to NinjaComTools to
        ' write into. An empty input gives an empty array, and a Nothing input throws on Length.
        Dim outBuff((inBuff.Length - 1)) As Byte
        'We were formerly trying to read it into the variant but that broke things
        'since variant cant be passed 'ByRef'
        NT.EncryptBuffer(inBuff, outBuff, salt, cryptType)

        Return outBuff
    End Function
    Public Shared Function DecryptBuffer(ByVal inBuff As Byte(), salt As String, cryptType As BufferCryptType) As Byte()
        Dim NT As NinjaComTools = GetNinjaToolsFromApplication()

        Dim outBuff((inBuff.Length - 1)) As Byte
        'We were formerly trying to read it into the variant but that broke things
        'since variant cant be passed 'ByRef'
        NT.DecryptBuffer(inBuff, outBuff, salt, cryptType)

        Return outBuff
    End Function
    ''' <summary>
    ''' Any exception, from CreateBufferBase64 or from invalid Base64, lands in err and yields
    ''' Nothing. On success err is left as the caller passed it, and paramsWritten is passed
    ''' straight through.
    ''' </summary>
    Public Shared Function GenerateKeyBuffer(ByRef err As String, ByRef paramsWritten As Integer, ByVal TemplateFileName As String, ByVal AllParams As String, Optional ByVal salt As String = "") As Byte()
        Dim NT As NinjaComTools = GetNinjaToolsFromApplication()
        Dim KeyBuffer As Byte()
        Try
            Dim baseBuff As String = NT.CreateBufferBase64(TemplateFileName, AllParams, paramsWritten, salt)
            KeyBuffer = Convert.FromBase64String(baseBuff)
        Catch ex As Exception
            err = ex.Message
            KeyBuffer = Nothing
        End Try
        Return KeyBuffer
    End Function

End Class
End Namespace

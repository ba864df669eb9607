Imports System.IO

Namespace AutoprovLibs.v2

    ''' <summary>
    ''' Files the program ships in its data folder, under "Resources" (for example the code-signing
    ''' certificate that Setup.SignSoftware falls back to). Inside AutoprovLibs.v2 the name
    ''' Resources binds to this class rather than to System.Resources.
    ''' </summary>
    Public Class Resources

        ''' <summary>
        ''' The folder the resource files are read from.
        ''' </summary>
        Public Const ResourcesFolder As String = AutoprovConsts.autoprovAppDataPath & "Resources/"

        ''' <summary>
        ''' Encrypted resources are encrypted with the NinjaTools buffer cipher and the built-in key
        ''' (salt ""), as the licence file is.
        ''' </summary>
        Private Const ResourceSalt As String = ""

        ''' <summary>
        ''' The bytes of the resource file, decrypted with the buffer cipher cryptType when decrypt
        ''' is True. A missing or unreadable file gives an empty array. Only a plain file name is
        ''' accepted; a name with a folder part gives an empty array too.
        ''' </summary>
        Public Shared Function GetFile(ByVal fileName As String, ByVal decrypt As Boolean, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
            If String.IsNullOrEmpty(fileName) OrElse fileName <> Path.GetFileName(fileName) OrElse fileName.Contains("\") Then Return New Byte() {}
            Dim filePath As String = Path.Combine(ResourcesFolder, fileName)
            If Not File.Exists(filePath) Then Return New Byte() {}

            Dim bytes As Byte()
            Try
                bytes = File.ReadAllBytes(filePath)
            Catch ex As Exception
                HelpersAutoprov.Log.WriteLog("Resources.GetFile", ex.Message)
                Return New Byte() {}
            End Try

            If decrypt Then bytes = HelpersAutoprov.HelpersNinjaTools.DecryptBuffer(bytes, ResourceSalt, cryptType)
            Return bytes
        End Function

    End Class

End Namespace

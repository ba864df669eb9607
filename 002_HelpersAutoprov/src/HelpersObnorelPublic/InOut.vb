Imports System.IO
Imports System.Text

Namespace HelpersObnorelPublic
    ''' <summary>
    ''' File and stream helpers. Functions with an error argument never throw: they report the
    ''' failure there (an Exception, or its message for String arguments) and return Nothing/False.
    ''' </summary>
    Public Class InOut

        ''' <summary>Reads a text file (encoding detected, UTF-8 default). err gets the message on failure.</summary>
        Public Shared Function FileToString(ByRef err As String, ByVal path As String) As String
            Try
                err = ""
                Return File.ReadAllText(path)
            Catch ex As Exception
                err = ex.Message
                Return ""
            End Try
        End Function

        Public Shared Function FileToByteArray(ByRef err As String, ByVal path As String) As Byte()
            Dim ex As Exception = Nothing
            Dim res As Byte() = FileToByteArray(ex, path)
            err = If(ex Is Nothing, "", ex.Message)
            Return res
        End Function

        Public Shared Function FileToByteArray(ByRef ex As Exception, ByVal path As String) As Byte()
            Try
                ex = Nothing
                Return File.ReadAllBytes(path)
            Catch e As Exception
                ex = e
                Return Nothing
            End Try
        End Function

        ''' <summary>Reads a text file; Nothing (and ex set) on failure.</summary>
        Public Shared Function ReadTextData(ByVal path As String, ByRef ex As Exception) As String
            Try
                ex = Nothing
                Return File.ReadAllText(path)
            Catch e As Exception
                ex = e
                Return Nothing
            End Try
        End Function

        ''' <summary>Writes (replaces) a UTF-8 text file, creating its folder when missing.</summary>
        Public Shared Function WriteTextData(ByVal path As String, ByVal data As String, Optional ByRef ex As Exception = Nothing) As Boolean
            Try
                ex = Nothing
                CreateFolderOf(path)
                File.WriteAllText(path, If(data, ""), New UTF8Encoding(False))
                Return True
            Catch e As Exception
                ex = e
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads length bytes from the stream (fewer if it ends first); a length of 0 or less reads
        ''' to the end.
        ''' </summary>
        Public Shared Function StreamToByteArray(ByVal stream As Stream, ByVal length As Long) As Byte()
            If stream Is Nothing Then Return New Byte() {}
            If length <= 0 Then
                Using ms As New MemoryStream
                    stream.CopyTo(ms)
                    Return ms.ToArray
                End Using
            End If
            Dim buffer(CInt(length) - 1) As Byte
            Dim total As Integer = 0
            While total < buffer.Length
                Dim n As Integer = stream.Read(buffer, total, buffer.Length - total)
                If n <= 0 Then Exit While
                total += n
            End While
            If total < buffer.Length Then Array.Resize(buffer, total)
            Return buffer
        End Function

        ''' <summary>Reads the whole stream as text (encoding detected from a BOM, UTF-8 default).</summary>
        Public Shared Function StreamToString(ByVal stream As Stream) As String
            If stream Is Nothing Then Return ""
            Using sr As New StreamReader(stream, Encoding.UTF8, True, 4096, True)
                Return sr.ReadToEnd
            End Using
        End Function

        Public Shared Function StringToByteArray(ByVal text As String, ByVal encoding As Encoding) As Byte()
            Return If(encoding, Encoding.UTF8).GetBytes(If(text, ""))
        End Function

        Public Shared Function ByteArrayToString(ByVal bytes As Byte(), ByVal encoding As Encoding) As String
            If bytes Is Nothing Then Return ""
            Return If(encoding, Encoding.UTF8).GetString(bytes)
        End Function

        ''' <summary>Copies a file, replacing the target and creating its folder when missing.</summary>
        Public Shared Function CopyFile(ByRef ex As Exception, ByVal sourcePath As String, ByVal targetPath As String) As Boolean
            Try
                ex = Nothing
                CreateFolderOf(targetPath)
                File.Copy(sourcePath, targetPath, True)
                Return True
            Catch e As Exception
                ex = e
                Return False
            End Try
        End Function

        ''' <summary>Writes (replaces) a binary file, creating its folder when missing.</summary>
        Public Shared Function BytesToFile(ByRef err As String, ByVal bytes As Byte(), ByVal path As String) As Boolean
            Try
                err = ""
                CreateFolderOf(path)
                File.WriteAllBytes(path, If(bytes, New Byte() {}))
                Return True
            Catch e As Exception
                err = e.Message
                Return False
            End Try
        End Function

        ''' <summary>Deletes a folder with its content; a missing folder or a failure is ignored.</summary>
        Public Shared Sub DeleteDirectory(ByVal path As String)
            Try
                If Directory.Exists(path) Then Directory.Delete(path, True)
            Catch
            End Try
        End Sub

        ''' <summary>Deletes a file; a missing file or a failure is ignored.</summary>
        Public Shared Sub DeleteFile(ByVal path As String)
            Try
                If File.Exists(path) Then File.Delete(path)
            Catch
            End Try
        End Sub

        Private Shared Sub CreateFolderOf(ByVal path As String)
            Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
            If folder > "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        End Sub

    End Class
End Namespace

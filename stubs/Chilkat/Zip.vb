' STAND-IN for Chilkat.Zip, the commercial Chilkat zip component that AutoprovLibs/v2/Setup.vb
' uses to write the self-extracting setup archive (BuildSoftwarePackage). The component is not
' available here. This class has only the members Setup.vb uses and is written from those calls.
' WriteExe writes a plain zip archive with System.IO.Compression: no self-extractor stub is
' prepended, so the Exe*, AutoRun*, TempDir and AutoTemp settings are kept on the object but do
' not change the file. UnlockComponent accepts any code (the stand-in has no licence of its own).
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Chilkat

    Public Class Zip
        Implements IDisposable

        ''' <summary>
        ''' One archive entry: either the bytes given (AppendData/AppendString) or a file on disk,
        ''' read when WriteExe runs, as the real component does.
        ''' </summary>
        Private Class Item
            Public PathInZip As String
            Public Data As Byte()
            Public SourceFile As String
        End Class

        Private _items As New List(Of Item)

        Public Property AutoRun As String = ""
        Public Property AutoRunParams As String = ""
        Public Property AutoTemp As Boolean
        Public Property TempDir As String = ""
        Public Property ExeSilentProgress As Boolean
        Public Property ExeNoInterface As Boolean
        Public Property ExeFinishNotifier As Boolean
        Public Property ExeWaitForSetup As Boolean
        Public Property ExeUnzipDir As String = ""
        Public Property ExeIconFile As String = ""
        ''' <summary>
        ''' 65001 writes entry names as UTF-8; other values use the zip default (UTF-8 only for
        ''' names that are not plain ASCII).
        ''' </summary>
        Public Property OemCodePage As Integer = 437

        Public Sub New()

        End Sub

        Public Function UnlockComponent(ByVal unlockCode As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Zip entry names use "/"; a "\" from Windows-style paths is turned into "/". Relative
        ''' parts such as "..\melvarex\setup.ini" are kept, as Setup.vb lays the archive out
        ''' relative to the unzip folder.
        ''' </summary>
        Private Shared Function EntryName(ByVal pathInZip As String) As String
            Return If(pathInZip, "").Replace("\", "/")
        End Function

        ''' <summary>
        ''' A later entry with the same name replaces the earlier one.
        ''' </summary>
        Private Sub AddItem(ByVal item As Item)
            item.PathInZip = EntryName(item.PathInZip)
            _items.RemoveAll(Function(x) String.Equals(x.PathInZip, item.PathInZip, StringComparison.OrdinalIgnoreCase))
            _items.Add(item)
        End Sub

        ''' <summary>
        ''' Adds a file, or a folder with all its files. With saveExtraPath False a file is stored
        ''' under its name alone and a folder under its own name; with True the full path (without
        ''' the drive or root) is kept. Returns False when the path does not exist.
        ''' </summary>
        Public Function AppendOneFileOrDir(ByVal fileOrDirPath As String, ByVal saveExtraPath As Boolean) As Boolean
            If File.Exists(fileOrDirPath) Then
                Dim name As String = If(saveExtraPath, StripRoot(fileOrDirPath), Path.GetFileName(fileOrDirPath))
                AddItem(New Item With {.PathInZip = name, .SourceFile = fileOrDirPath})
                Return True
            End If
            If Directory.Exists(fileOrDirPath) Then
                Dim dirFull As String = Path.GetFullPath(fileOrDirPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                Dim baseName As String = If(saveExtraPath, StripRoot(dirFull), Path.GetFileName(dirFull))
                For Each f As String In Directory.GetFiles(dirFull, "*", SearchOption.AllDirectories)
                    Dim rel As String = f.Substring(dirFull.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                    AddItem(New Item With {.PathInZip = baseName & "/" & rel, .SourceFile = f})
                Next
                Return True
            End If
            Return False
        End Function

        Private Shared Function StripRoot(ByVal p As String) As String
            Dim full As String = Path.GetFullPath(p)
            Dim root As String = Path.GetPathRoot(full)
            Return full.Substring(root.Length)
        End Function

        Public Function AppendData(ByVal pathInZip As String, ByVal data As Byte()) As Boolean
            AddItem(New Item With {.PathInZip = pathInZip, .Data = If(data, New Byte() {})})
            Return True
        End Function

        ''' <summary>
        ''' The text is stored as UTF-8 without a byte order mark.
        ''' </summary>
        Public Function AppendString(ByVal pathInZip As String, ByVal content As String) As Boolean
            AddItem(New Item With {.PathInZip = pathInZip, .Data = New UTF8Encoding(False).GetBytes(If(content, ""))})
            Return True
        End Function

        ''' <summary>
        ''' Writes all entries as a zip archive to exePath, replacing an existing file and creating
        ''' its folder. Files added by path are read now. I/O errors are thrown, so the callers'
        ''' Try blocks see them.
        ''' </summary>
        Public Function WriteExe(ByVal exePath As String) As Boolean
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(exePath))
            If Not String.IsNullOrEmpty(folder) AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)

            Dim nameEncoding As Encoding = Nothing
            If OemCodePage = 65001 Then nameEncoding = New UTF8Encoding(False)

            Using fs As New FileStream(exePath, FileMode.Create, FileAccess.Write)
                Using archive As New ZipArchive(fs, ZipArchiveMode.Create, False, nameEncoding)
                    For Each it As Item In _items
                        Dim entry As ZipArchiveEntry = archive.CreateEntry(it.PathInZip, CompressionLevel.Optimal)
                        Using es As Stream = entry.Open()
                            If it.SourceFile IsNot Nothing Then
                                Using src As New FileStream(it.SourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                                    src.CopyTo(es)
                                End Using
                            Else
                                es.Write(it.Data, 0, it.Data.Length)
                            End If
                        End Using
                    Next
                End Using
            End Using
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _items.Clear()
        End Sub

    End Class

End Namespace

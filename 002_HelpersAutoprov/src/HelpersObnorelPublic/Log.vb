Imports System.IO
Imports System.Text

Namespace HelpersObnorelPublic
    Public Class Log

        Private Shared ReadOnly WriteLock As New Object

        ''' <summary>
        ''' Appends one entry to the log file (created with its folder when missing, UTF-8): a line
        ''' with the time and the title, the message, then a line "###" that separates the entries
        ''' (the log viewer splits files at NewLine &amp; "###" &amp; NewLine). Failures are ignored.
        ''' </summary>
        Public Shared Sub WriteLine(ByVal logPath As String, ByVal title As String, ByVal message As String)
            Try
                Dim sb As New StringBuilder
                sb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss} {1}", Now, title).Append(Environment.NewLine)
                sb.Append(message).Append(Environment.NewLine)
                sb.Append("###").Append(Environment.NewLine)
                SyncLock WriteLock
                    Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(logPath))
                    If folder > "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
                    File.AppendAllText(logPath, sb.ToString, New UTF8Encoding(False))
                End SyncLock
            Catch
            End Try
        End Sub

    End Class
End Namespace

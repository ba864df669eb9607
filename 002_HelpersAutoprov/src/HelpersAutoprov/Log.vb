' Writes diagnostic text to log files under C:/NinjaAutoprovAppData, mostly through
' HelpersObnorelPublic.Log.WriteLine; only Yoda and WriteRequestUrl append with their own
' StreamWriter. The editor and poll logs each stay a single file, which DeleteFileIfTooBig sets
' aside once it passes 2 MiB. The other files carry the date, or the date and hour, in their
' names, so a new file begins each day or hour. Every public method catches all exceptions, so
' logging never stops the caller and a failed write goes unreported. Methods that read
' Current.Request need a live HTTP request, and without one the write is skipped.
Imports System.IO
Imports System.Text
Imports System.Web.HttpContext
Namespace HelpersAutoprov
Public Class Log

    ''' <summary>
    ''' Makes the folder part of filePath, the text before its last backslash, when it does not
    ''' exist yet; DirectoryInfo.Create also makes missing parent folders.
    ''' </summary>
    Private Shared Sub CreateParentDirectory(ByVal filePath As String)
        Dim di As New DirectoryInfo(filePath.Substring(0, filePath.LastIndexOf("\")))
        If Not di.Exists Then di.Create()
    End Sub

#Region "Autoprov Editor Net Only"

    Public Shared Sub WriteRequestLog(ByVal functionName As String, ByVal respBytes As Byte())
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)
            ' Rotation runs before the write, so once the file passes 2,097,152 bytes (2 MiB) it
            ' is set aside and this entry starts a fresh file.
            DeleteFileIfTooBig(LogPath, 2097152)
            Dim length As Integer = 0
            ' A missing response is logged as length 0 rather than failing.
            If (respBytes IsNot Nothing) Then length = respBytes.Length
            HelpersObnorelPublic.Log.WriteLine(LogPath, String.Format("{0}()", functionName), String.Format("Response length: {0} bytes", length))
        Catch
        End Try
    End Sub

    Public Shared Sub WritePollLog(ByVal pollError As String, ByVal URI As String, ByVal respPoll As String)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/NinjaAutoprovPolls.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(LogPath, 2097152)
            ' The body is the URI, a line break, the poll response with each Environment.NewLine
            ' removed, and a closing line break; e.g. a response with the two lines ok and 1 is
            ' logged as ok1.
            Dim logMsg As String = String.Format("{1}{0}{2}{0}", System.Environment.NewLine, URI, Replace(respPoll, System.Environment.NewLine, ""))
            HelpersObnorelPublic.Log.WriteLine(LogPath, pollError, logMsg)
        Catch
        End Try
    End Sub
#End Region

#Region "Autoprov Editor Net Viewmodel Only"
    Public Shared Sub [Global](ByVal ex As Exception, ByVal functionPointer As String)
        Try
            ' The date in the name gives one global error file per day.
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Global/global_{0:yyyy-MM-dd}.log", Today)
            Dim message As String = Current.Request.Path
            ' The request path comes first, then each exception message on its own line from
            ' outermost to innermost; e.g. an exception with one inner exception yields three
            ' lines.
            While (ex IsNot Nothing)
                message += System.Environment.NewLine
                message += ex.Message
                ex = ex.InnerException
            End While
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Error in: " + functionPointer, message)
        Catch
        End Try
    End Sub

    Public Shared Sub SoftwareSign(ByVal message As String)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/SoftwareSign/sw_sign_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(LogPath)
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Software sign", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub SoftwarePatchVersion(ByVal message As String)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/SoftwarePatchVersion/sw_path_ver_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(LogPath)
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Software patch version", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Licensing(ByVal message As String, Optional ByVal sessionID As String = "")
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/licensing_{0:yyyy-MM-dd}.log", Today)
            ' A non-empty sessionID moves the entry to a per-session daily file,
            ' licensing_<date>_<sessionID>.log; without one, all sessions share
            ' licensing_<date>.log.
            If sessionID > "" Then
                LogPath = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/licensing_{0:yyyy-MM-dd}_{1}.log", Today, sessionID)
            End If
            CreateParentDirectory(LogPath)
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Licensing", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LicenseCheck(ByVal message As String)
        Try
            ' Uses the same Licensing heading as Licensing but writes to its own daily
            ' license_check file.
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/license_check_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(LogPath)
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Licensing", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LicenseCheckPoll(ByVal message As String)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/license_check_poll_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(LogPath)
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Poll", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LicenseCheckYoda(ByVal message As String)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/license_check_yoda_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(LogPath)
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Yoda", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LicenseSDK(ByVal message As String)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/license_sdk_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(LogPath)
            HelpersObnorelPublic.Log.WriteLine(LogPath, "SDK", message)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LicenseValidation(ByVal ComputerID As String, ByVal LicenseKey As String, ByVal SchemeGUID As String, ByVal RegUnregReason As Enums.RegUnregReason)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/validation_{0:yyyy-MM-dd}.log", Now)
            CreateParentDirectory(LogPath)
            Dim sb As New StringBuilder()
            sb.AppendFormat("{0}ComputerID: {1}", System.Environment.NewLine, ComputerID)
            sb.AppendFormat("{0}SchemeGUID: {1}", System.Environment.NewLine, SchemeGUID)
            sb.AppendFormat("{0}LicenseKey: {1}", System.Environment.NewLine, LicenseKey)
            ' Enum.GetName writes the member name; a value not defined in RegUnregReason gives
            ' Nothing, which leaves the field empty.
            sb.AppendFormat("{0}UnregReason: {1}", System.Environment.NewLine, System.Enum.GetName(GetType(Enums.RegUnregReason), RegUnregReason))
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Validation", sb.ToString())
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Yoda(ByVal arrLogs As ArrayList)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/logs/Licensing/yoda_{0:yyyy-MM-dd}.log", Now)
            CreateParentDirectory(LogPath)
            Dim sb As New StringBuilder()
            ' Yoda appends directly instead of going through WriteLine, so it writes its own
            ' timestamp line. The entry is that line, then arrLogs as rendered by ArrayToString
            ' with NewLine as the separator argument, then a final line break.
            sb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}", Now)
            sb.Append(System.Environment.NewLine)
            sb.Append(HelpersObnorelPublic.Common.ArrayToString(arrLogs, System.Environment.NewLine))
            sb.Append(System.Environment.NewLine)
            ' Append set to True creates the file when it is missing and otherwise adds to its
            ' end.
            Using w As New StreamWriter(LogPath, True)
                w.Write(sb.ToString())
            End Using
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Neutral"
    Public Shared Sub WriteLog(ByVal ex As Exception)
        Try
            ' Uses the same file and the same 2 MiB rotation as WriteRequestLog and the other
            ' WriteLog overload.
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(LogPath, 2097152)
            Dim message As String = Current.Request.Path
            While (ex IsNot Nothing)
                message += System.Environment.NewLine
                message += ex.Message
                ex = ex.InnerException
            End While
            HelpersObnorelPublic.Log.WriteLine(LogPath, "Error on function", message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs a caller-supplied error text under the function name, e.g. functionName Save gives the
    ''' heading Error in Save().
    ''' </summary>
    Public Shared Sub WriteLog(ByVal functionName As String, ByVal err As String)
        Try
            Dim LogPath As String = String.Format("C:/NinjaAutoprovAppData/NinjaAutoprovEditor.log", Current.Request.PhysicalApplicationPath)
            DeleteFileIfTooBig(LogPath, 2097152)
            HelpersObnorelPublic.Log.WriteLine(LogPath, String.Format("Error in {0}()", functionName), err)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on files strictly larger than maxLength; a missing file or one of exactly
    ''' maxLength is left alone. A bigger file is set aside in its own folder as
    ''' yyyyMMdd_HHmmss_&lt;name&gt;, so that the log starts anew.
    ''' </summary>
    Private Shared Sub DeleteFileIfTooBig(ByVal logFilePath As String, ByVal maxLength As Long)
        Try
            Dim fi As New FileInfo(logFilePath)
            If fi.Exists AndAlso fi.Length > maxLength Then
                ' E.g. NinjaAutoprovEditor.log becomes yyyyMMdd_HHmmss_NinjaAutoprovEditor.log
                ' beside it. If a file of that name already exists, as after two rotations in the
                ' same second, MoveTo throws and the Catch leaves the log in place.
                fi.MoveTo(Path.Combine(fi.DirectoryName, String.Format("{0}_{1}", Format(Now, "yyyyMMdd_HHmmss"), fi.Name)))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub WriteRequestUrl(ByVal url As String)
        Try
            ' The literal 00 after the hour gives one file per hour, e.g. a request at 14:37 goes
            ' to the file ending -1400.log.
            Dim logPath As String = String.Format("C:/NinjaAutoprovAppData/logs/RequestURLs/request_urls_{0:yyyy-MM-dd-HH00}.log", Now)
            Dim dirPath As String = logPath.Substring(0, logPath.LastIndexOf("\"))
            Dim di As New DirectoryInfo(dirPath)
            If Not di.Exists Then di.Create()

            Using sw As New StreamWriter(logPath, True)
                ' Each entry starts with a line break, then a timestamp with a literal T and a
                ' trailing space, then the URL. The file therefore begins with an empty line, and
                ' the last entry has no line break after it.
                sw.Write(System.Environment.NewLine)
                sw.Write(Format(Now, "yyyy-MM-ddTHH:mm:ss "))
                sw.Write(url)
            End Using
        Catch
        End Try
    End Sub
#End Region

End Class
End Namespace

' Writes a licensing trace only for callers named in the configuration's Logging list. The trace
' holds the request URL, the key, the optional phone ID and comment, and the call stack, and goes
' to Log.Licensing's daily file. A missing key, configuration or Logging list ends the call early,
' and any exception is swallowed.
Imports System.Web.HttpContext
Namespace HelpersAutoprov
Public Class TraceLog

    Public Shared Sub TraceLogCaller_LicenseKey(ByVal licenseKey As String, ByVal phoneId As String, ByVal comment As String)

        If String.IsNullOrEmpty(licenseKey) Then Return

        Try
            Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
            If config Is Nothing Then Return
            If config.Logging Is Nothing Then Return
            ' Dashes are stripped only from the configured key, so a configured AB-CD matches
            ' licenseKey ABCD. A phone entry matches when phoneId is empty, equals PhoneID, or has
            ' PhoneID as its hex MD5 hash.
            If config.Logging.Find(Function(x As AutoprovLibs.v2.Structures.Config.Log) (Replace(x.LicenseKey, "-", "") = licenseKey) And (String.IsNullOrEmpty(phoneId) Or x.PhoneID = phoneId Or x.PhoneID = HelpersObnorelPublic.Crypt.MD5.MD5Hash(phoneId, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex))) Is Nothing Then Return

            Dim sbData As New Text.StringBuilder()
            sbData.AppendLine(Current.Request.Url.ToString())
            sbData.AppendLine("License key:" & vbTab & licenseKey)
            If Not String.IsNullOrEmpty(phoneId) Then sbData.AppendLine("Phone id:" & vbTab & phoneId)
            If Not String.IsNullOrEmpty(comment) Then sbData.AppendLine("Comment:" & vbTab & comment)

            ' Frames run from this method outward, each one tab deeper, with the method name and
            ' then the type name. The loop stops after the first OnInit whose reflected type is
            ' named Page, and that frame is included.
            Dim stackTrace As New System.Diagnostics.StackTrace
            Dim i = 0
            For Each frame As System.Diagnostics.StackFrame In stackTrace.GetFrames()
                Dim prefix = String.Join("", System.Linq.Enumerable.Repeat("" & vbTab, i))
                sbData.AppendLine()
                sbData.Append(prefix + frame.GetMethod().Name)
                sbData.AppendLine()
                sbData.Append(prefix + frame.GetMethod().ReflectedType.Name)
                sbData.AppendLine()
                i += 1
                If frame.GetMethod().Name = "OnInit" And frame.GetMethod().ReflectedType.Name = "Page" Then
                    Exit For
                End If
            Next

            HelpersAutoprov.Log.Licensing(sbData.ToString())

        Catch ex As Exception
        End Try

    End Sub

End Class
End Namespace

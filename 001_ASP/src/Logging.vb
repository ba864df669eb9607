Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports HelpersObnorelPublic
Imports System.IO
Imports HelpersObnorelPublic.HTML
Imports HelpersObnorelPublic.EMail
Imports Microsoft.VisualBasic
Imports services

#Region "Webserver log file viewer"

''' <summary>
''' Serves one log file to the log mailbox instead of the browser: the entries of the chosen day and
''' log type are rendered as HTML and sent by mail.
''' </summary>
Friend Class Logging
    ''' <summary>
    ''' Reads log_type and log_date from the query string and finds the log files for that pair. It
    ''' turns the first match into a table of entries, newest first, and mails the rendered HTML
    ''' through EMail.SendMail.
    ''' </summary>
    Friend Shared Sub GetLog()
        Dim request As System.Web.HttpRequest = System.Web.HttpContext.Current.Request

        ' When log_type is missing or can't be parsed, TryParse leaves logType at the enum's zero
        ' value, and only values above NotSet go on. A numeric string such as "3" parses even if
        ' no member has that value.
        Dim logType As LogFileType = LogFileType.NotSet : [Enum].TryParse(request.QueryString("log_type"), logType)
        If logType > LogFileType.NotSet Then
            ' Date.TryParse sets logDate to Date.MinValue when it fails, so the fallback to Today
            ' has to be assigned again.
            Dim logDate As Date = Today : If Not Date.TryParse(request.QueryString("log_date"), logDate) Then logDate = Today
            Dim diLogDir As New DirectoryInfo(Path.Combine("C:/NinjaAutoprovAppData/", "logs"))

            Dim str As String, strhtml As String
            Dim ctrlFile As HtmlGenericControl
            ' The pattern is the date as yyyyMMdd, an underscore, then the numeric log type. Type
            ' 3 gives "<yyyyMMdd>_3*.log", which also matches types 30 to 39. Subfolders are
            ' searched too.
            For Each fiLogfile As FileInfo In diLogDir.GetFiles(String.Format("{0:yyyyMMdd}_{1}*.log", logDate, CInt(logType)), SearchOption.AllDirectories)
                Using srLogFile As New StreamReader(fiLogfile.FullName)
                    str = srLogFile.ReadToEnd
                End Using

                '[1] - reverse logdata
                Dim logdata() As String = Split(str, Environment.NewLine & "###" & Environment.NewLine)
                ' Entries are separated by a line holding only "###". Reversing the pieces puts
                ' the entry at the end of the file first.
                Array.Reverse(logdata)

                ' The outer div is laid out as a CSS table, with one row per entry.
                ctrlFile = New HtmlGenericControl("div")
                ctrlFile.Style.Add("display", "table")
                ctrlFile.Style.Add("border-spacing", "10px")

                Dim ctrlFileContent As HtmlGenericControl
                For Each s As String In logdata
                    ' Skips the empty pieces that a separator at the start or end of the file
                    ' leaves behind.
                    If s > "" Then
                        ctrlFileContent = New HtmlGenericControl("div")
                        ctrlFile.Controls.Add(ctrlFileContent)
                        ctrlFileContent.Style.Add("display", "table-row")

                        ' A pre block keeps the entry's own line breaks and spacing.
                        Dim ctrlTextBlock As New HtmlGenericControl("pre")
                        ctrlFileContent.Controls.Add(ctrlTextBlock)
                        With ctrlTextBlock
                            .InnerHtml = s
                            .Style.Add("background", "gainsboro")
                            .Style.Add("margin", "10px 0 0 10px")
                            .Style.Add("padding", "5px")
                            .Style.Add("border", "solid 1px gray")
                            .Style.Add("border-radius", "5px")
                            .Style.Add("font-size", "10px")
                            .Style.Add("display", "table-cell")
                        End With
                    End If
                Next
                ' CInt throws if SMTP_PORT is missing or not numeric, and that exception leaves
                ' GetLog.
                Dim smtpSettings As New Structures.SMTP(System.Web.Configuration.WebConfigurationManager.AppSettings("SMTP_HOST"), CInt(System.Web.Configuration.WebConfigurationManager.AppSettings("SMTP_PORT")), False, "system@mailhost.example", "SMTP_PASSWORD_PLACEHOLDER", "system@mailhost.example", "provisioning.example")

                Dim mailReceivers As New List(Of EmailReceiver)
                mailReceivers.Add(New EmailReceiver(EmailReceiverType.Normal, "logs@mailhost.example"))

                ' The subject shows both the number and the name of the log type, e.g. "log_type 3
                ' (Name)".
                Dim mailSubject As String = String.Format("provisioning.example logging, log_type {0} ({1})", CInt(logType), logType.ToString)
                strhtml = HTML.RenderControl(ctrlFile)

                Dim sendMailError As String = ""
                EMail.SendMail(smtpSettings, mailReceivers, mailSubject, strhtml, Nothing, sendMailError)
                ' SendMail reports failures through the by-reference string, so a non-empty value
                ' is raised as an exception for the caller.
                If sendMailError > "" Then Throw New System.Exception(sendMailError)

                ' Only the first file returned by GetFiles is mailed; any other matches are
                ' ignored.
                Exit For
            Next
        End If
    End Sub

End Class

#End Region

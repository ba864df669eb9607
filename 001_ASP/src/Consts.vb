''' <summary>
''' The page settings (appSettings of web.config): "1" switches a log on.
''' </summary>
Public Class Consts
    Public Shared g_WC_LOG_REQUESTS As String = System.Web.Configuration.WebConfigurationManager.AppSettings("LOG_REQUESTS")
    Public Shared g_WC_ACS_REQUESTS_LOG_EXTERNAL As String = System.Web.Configuration.WebConfigurationManager.AppSettings("ACS_REQUESTS_LOG_EXTERNAL")
    Public Shared g_WC_ACS_REQUESTS_LOG_FOLDER As String = System.Web.Configuration.WebConfigurationManager.AppSettings("ACS_REQUESTS_LOG_FOLDER")
End Class

Imports System.Web
Imports HelpersObnorelPublic
Imports HelpersAutoprov

''' <summary>
''' Runs first-commit code in this process inside an ASP.NET request context of the test's own:
''' a request from 127.0.0.1 whose application state holds the test's database connections (SQL2)
''' and a licence whose fields the test sets. Behind the server's licence check lie jobs that the
''' unlicensed started site does not reach over HTTP.
''' </summary>
Public Module SiteRequest

    ''' <summary>The site's working folder: Site.DataFolder() is its C:/NinjaAutoprovAppData.</summary>
    Public ReadOnly RunFolder As String = IO.Path.GetFullPath(IO.Path.Combine(Site.DataFolder(), "..", ".."))

    ''' <summary>A request for the page of the application in appPath; with a body it is a POST. The answer goes to Output.</summary>
    Private Class Worker
        Inherits Hosting.SimpleWorkerRequest
        Private ReadOnly body As Byte()
        Public ReadOnly Output As New IO.MemoryStream
        Public Sub New(appPath As String, page As String, query As String, body As Byte())
            MyBase.New("/", appPath, page, query, IO.TextWriter.Null)
            Me.body = body
        End Sub
        Public Overrides Function GetRemoteAddress() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetHttpVerbName() As String
            Return If(body Is Nothing, MyBase.GetHttpVerbName(), "POST")
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return body IsNot Nothing
        End Function
        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            Return If(index = HeaderContentLength AndAlso body IsNot Nothing, body.Length.ToString, MyBase.GetKnownRequestHeader(index))
        End Function
        Public Overrides Function MapPath(virtualPath As String) As String
            Return IO.Path.Combine(GetAppPathTranslated(), virtualPath.TrimStart("/"c))
        End Function
        Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
            Output.Write(data, 0, length)
        End Sub
    End Class

    ''' <summary>
    ''' Runs the action in a request for page?query (a POST of body when one is given) of the
    ''' application in appPath (default the test's folder), with folder (default the site's
    ''' RunFolder) as working folder, whose C:/NinjaAutoprovAppData holds the data files. The
    ''' application state holds SQL2.FallbackConnections, a licence with the fields that setLicence
    ''' sets (siteLicence: the licence as the site reads it from its data folder, it has none; else
    ''' the in-memory defaults) and, with profiles, the profiles of the database. Returns the answer.
    ''' </summary>
    Public Function Run(setLicence As Action(Of XLicense.Lic), action As Action(Of HttpContext, XLicense.Lic), Optional page As String = "services.aspx", Optional query As String = "",
                        Optional body As Byte() = Nothing, Optional appPath As String = Nothing, Optional folder As String = Nothing, Optional siteLicence As Boolean = False, Optional profiles As Boolean = False) As Byte()
        appPath = If(appPath, AppDomain.CurrentDomain.BaseDirectory)
        ' Outside a hosted application System.Web takes the application's paths from these (the
        ' XML serializer reads its settings through the web configuration, which maps paths under
        ' them); the site's web.config settings are not read.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", appPath)
        Dim w As New Worker(appPath, page, query, body)
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = If(folder, RunFolder)
        HttpContext.Current = New HttpContext(w)
        Dim app As HttpApplicationState = HttpContext.Current.Application
        Dim before As String() = app.AllKeys
        Try
            app("AppDbConnections") = SQL2.FallbackConnections
            Dim lic As XLicense.Lic = If(siteLicence, New XLicense.Lic(False, True, ""), New XLicense.Lic)
            setLicence(lic)
            app("AppVarName_License") = lic
            If profiles Then app("AppVarName_Profiles") = Queries.GlobalQueries.GetAllProfiles()
            action(HttpContext.Current, lic)
            HttpContext.Current.Response.Flush()
            Return w.Output.ToArray()
        Finally
            ' Application state outlives the request: what this one put there (connections, licence,
            ' profiles, configuration, helpers the code loaded) would meet the later tests.
            For Each name As String In app.AllKeys.Except(before).ToArray()
                app.Remove(name)
            Next
            HttpContext.Current = Nothing
            Environment.CurrentDirectory = cwd
        End Try
    End Function

End Module

Imports System.Net

''' <summary>
''' The site that scripts/test.sh starts (scripts/start.sh): its address (SITE_PORT, default
''' 8090), its database (SITE_DB, default autoprov_site) and its data folder.
''' </summary>
Public Module Site

    Public ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SITE_PORT"), "8090")
    Public ReadOnly DbName As String = If(Environment.GetEnvironmentVariable("SITE_DB"), "autoprov_site")

    Public Function Url(pathAndQuery As String) As String
        Return String.Format("http://127.0.0.1:{0}/{1}", Port, pathAndQuery)
    End Function

    ''' <summary>The folder that the site's code names C:/NinjaAutoprovAppData (SITE_DATA may name it).</summary>
    Public Function DataFolder() As String
        If Environment.GetEnvironmentVariable("SITE_DATA") > "" Then Return Environment.GetEnvironmentVariable("SITE_DATA")
        Dim root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Return IO.Path.Combine(root, "run", Port, "C:", "NinjaAutoprovAppData")
    End Function

    Public Function GetString(pathAndQuery As String) As String
        Using wc As New WebClient
            Return wc.DownloadString(Url(pathAndQuery))
        End Using
    End Function

    Public Function GetBytes(pathAndQuery As String) As Byte()
        Using wc As New WebClient
            Return wc.DownloadData(Url(pathAndQuery))
        End Using
    End Function

    Public Function Post(pathAndQuery As String, body As Byte()) As Byte()
        Using wc As New WebClient
            Return wc.UploadData(Url(pathAndQuery), "POST", body)
        End Using
    End Function

    ''' <summary>Runs SQL on the site's database.</summary>
    Public Function Query(sql As String) As DataTable
        Return TestDb.Query(DbName, sql)
    End Function

End Module

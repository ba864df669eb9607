Imports HelpersAutoprov

''' <summary>
''' The application class of the site (Global.asax): at start it keeps the database connections,
''' checks the schema and loads the values that the pages read from application state.
''' </summary>
Public Class GlobalApplication
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        HelpersAutoprov.Application.SetDbConnectionsII(True)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", True)
        Dim lic As XLicense.Lic = Application("AppVarName_License")
        Queries.CheckDB.CheckDbTables(lic.serverType, lic.Licensing.Enabled, lic.Licensing.UseInternRequest)
        For Each varName As String In {"AppVarName_Profiles", "AppVarName_BrandParamSalts"}
            HelpersAutoprov.Application.SetApplicationGlobalVariable(varName, True)
        Next
    End Sub

End Class

Imports HelpersObnorelPublic

''' <summary>
''' Licence listings of services.aspx: ?ReadCustomerLicenseKeys and ?DevTemp.
''' </summary>
Public Class Global_services_licensing

    Public Class Response

        ''' <summary>The licence keys of the customer named by the query value customerguid, as XML.</summary>
        Public Shared Sub ResponseCustomerLicenseKeys()
            Dim customerGUID As String = System.Web.HttpContext.Current.Request.QueryString("customerguid")
            Dim table As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(table, customerGUID, "CustomerGUID", "")
            Dim keys As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes) = Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)(dt)
            XML.XmlBuilder.XmlResponseToPage(Data.GenericToXML(keys, "LicenseKeys"), True)
        End Sub

        Public Class DevTemp
            ''' <summary>Every licence requested through the shop, as XML.</summary>
            Public Shared Sub ResponseAllShopLicenses()
                Dim table As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license)
                Dim ds As New DataSet("ShopLicenses")
                ds.Tables.Add(SQL2.SELECT_FROM_TABLE(table))
                HTTP.ResponseString(ds.GetXml())
            End Sub
        End Class

    End Class

End Class

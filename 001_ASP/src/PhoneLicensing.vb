Imports System.Web
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic
Imports HelpersAutoprov.Enums
Imports Queries2 = HelpersAutoprov.Queries.Queries2
Imports Common = HelpersObnorelPublic.Common
Imports AutoprovLibs
Imports HelpersAutoprov
Imports HelpersObnorelPublic

#Region "License Key Request: Response"

''' <summary>
''' Answers shop license requests that arrive as serialized, session-keyed datasets. Each reply is
''' either an encrypted status string or a binary payload.
''' </summary>
Friend Class PhoneLicensing

#Region "DB access"

    ''' <summary>
    ''' Reads the named field from the first row only, so a table that has the column but no rows
    ''' throws here. A missing column passes Nothing to Common.NotNullValue, which converts
    ''' according to objType.
    ''' </summary>
    Private Shared Function GetDataFieldValue(DT As DataTable, fieldName As String, objType As Type) As Object
        Dim value As Object = Nothing
        If DT.Columns.Contains(fieldName) Then value = DT.Rows(0)(fieldName)
        Return Common.NotNullValue(value, objType)
    End Function

#End Region

    ''' <summary>
    ''' Reads the body, deserializes it into a DataSet using the session id, and reads every known
    ''' field from the "Data" table up front. It then branches on RequestType. The license-code and
    ''' phone-key cases write binary replies through HTTP.ResponseBYTE; every path ends by
    ''' encrypting strResponse with the session id.
    ''' </summary>
    Friend Shared Sub ResponseRequestLicense(useInternRequest As Boolean, licensingTrialDays As Integer)
        'create automatic license based on web cart info and key generation method:
        'regarding web cart license, fix customer fields

        'request type options: NEW = 1, UPDATE = 2, DELETE = 3, CUSTOMERLICENSES = 4

        'RESPONSE ERROR CODES:
        '1000 > Exception
        '1010 > Exception
        '1011 > Exception
        '1012 > Exception
        '1013 > Invalid data, missing values
        '1014 > Dublicate license key
        '1015 > unknown license data
        '1021 > Unknown "request_shop_customer_license_codes" error

        Dim request As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
        ' Stays empty when a case gives no result, e.g. an update that returns False, an unmatched
        ' request type or a missing "Data" table. The empty string is still encrypted and sent.
        Dim strResponse As String = ""

        Dim strSessionID As String = request.QueryString("sessionid")
        ' Reads exactly ContentLength bytes from the request body.
        Dim requestBytes() As Byte = InOut.StreamToByteArray(request.InputStream, request.ContentLength)
        If requestBytes IsNot Nothing AndAlso requestBytes.Length > 0 Then
            ' The sessionid query value goes to deserialization here and again to every
            ' serialization and encryption of the reply. Errors thrown by this call are outside
            ' the Try below and are not turned into an error code.
            Dim ds As DataSet = Data.DeserializeDataset(requestBytes, True, strSessionID)
            ' Without a "Data" table, nothing is processed and the final response is the encrypted
            ' empty string.
            If ds.Tables.Contains("Data") Then
                Dim dataTable As DataTable = ds.Tables("Data")
                Try
                    ' The integer is converted to ServiceRequestType by implicit conversion.
                    Dim requestType As ServiceRequestType = GetDataFieldValue(dataTable, "RequestType", GetType(Integer))   '[1]
                    Dim strLicenseKey, strCustomerGUID, strSchemeGUID As String
                    Dim licenseKeyBrandID As Integer
                    Dim strInvoiceNumber, strCustomerNumber As String
                    Dim intDecreaseQuantity As Integer
                    Dim licenseKeyQuantity As Integer
                    Dim licenseKeyIsTrialKey As Integer
                    Dim licensekeyIsTest As Integer

                    '[1] - new and requested option for automatic objects:
                    strLicenseKey = GetDataFieldValue(dataTable, "LicenseKey", GetType(String))
                    strCustomerGUID = GetDataFieldValue(dataTable, "CustomerGUID", GetType(String)) '[1]
                    strSchemeGUID = GetDataFieldValue(dataTable, "SchemeGUID", GetType(String)) '[1]
                    licenseKeyBrandID = GetDataFieldValue(dataTable, "BrandID", GetType(Integer))   '[1]
                    strInvoiceNumber = GetDataFieldValue(dataTable, "InvoiceNumber", GetType(String)) '[1]
                    strCustomerNumber = GetDataFieldValue(dataTable, "CustomerNumber", GetType(String)) '[1]
                    licenseKeyQuantity = GetDataFieldValue(dataTable, "Quantity", GetType(Integer)) '[1]

                    ' Boolean fields are stored in Integer variables, where True becomes -1 and
                    ' False 0. That is why later tests use "<> 0" instead of "= 1".
                    licenseKeyIsTrialKey = GetDataFieldValue(dataTable, "IsTrialKey", GetType(Boolean))  '[1]
                    licensekeyIsTest = GetDataFieldValue(dataTable, "IsTest", GetType(Boolean))

                    Dim strShopCustomerGUID As String = GetDataFieldValue(dataTable, "ShopCustomerGUID", GetType(String))
                    Dim strShopInvoiceGUID As String = GetDataFieldValue(dataTable, "ShopInvoiceGUID", GetType(String))
                    Dim strShopArticleGUID As String = GetDataFieldValue(dataTable, "ShopArticleGUID", GetType(String))

                    Dim strShopFirstname As String = GetDataFieldValue(dataTable, "ShopFirstname", GetType(String))
                    Dim strShopLastname As String = GetDataFieldValue(dataTable, "ShopLastname", GetType(String))
                    Dim strShopCompany As String = GetDataFieldValue(dataTable, "ShopCompany", GetType(String))
                    Dim strShopCustomerNumber2 As String = GetDataFieldValue(dataTable, "ShopCustomerNumber2", GetType(String))

                    ' Both dates are used only by the phone license key case.
                    Dim datetimeLicenseDate As DateTime = GetDataFieldValue(dataTable, "LicenseDate", GetType(DateTime))
                    Dim datetimeValidUntil As DateTime = GetDataFieldValue(dataTable, "ValidUntil", GetType(DateTime))

                    intDecreaseQuantity = GetDataFieldValue(dataTable, "DecreaseQuantity", GetType(Integer))

                    ' There is no Case Else, so an unknown request type leaves strResponse empty.
                    Select Case requestType
                        Case ServiceRequestType.REQUEST_NEW
                            ' The string returned by RequestLicense is sent back as is, encrypted
                            ' like every other string reply.
                            strResponse = Queries2.ShopLicenses.RequestLicense(useInternRequest, strCustomerGUID, strSchemeGUID, strSessionID, licenseKeyBrandID, strInvoiceNumber, strCustomerNumber, licenseKeyQuantity, LicenseTypes.Licensing, strShopFirstname, strShopLastname, strShopCompany, False, False, licensekeyIsTest <> 0)

                        Case ServiceRequestType.REQUEST_UPDATE
                            'automatic change of key data as in web cart
                            If Queries2.ShopLicenses.UpdateLicense(useInternRequest, strCustomerGUID, strSchemeGUID, strCustomerNumber, strInvoiceNumber, strLicenseKey, licenseKeyQuantity) Then
                                strResponse = "1"
                            End If

                        Case ServiceRequestType.REQUEST_DELETE
                            'automatic deletion of a key
                            If Queries2.ShopLicenses.RemoveLicense(useInternRequest, strCustomerGUID, strSchemeGUID, strCustomerNumber, strInvoiceNumber, strLicenseKey) Then
                                strResponse = "1"
                            End If

                        Case ServiceRequestType.REQUEST_SHOP_CUSTOMER_LICENSE_CODES
                            Dim licenseCodesDT As DataTable = Queries2.ShopLicenses.GetShopCustomerLicenseCodes(strCustomerGUID, strShopCustomerGUID, strShopInvoiceGUID)
                            Dim retStr As String = ""
                            ' SerializeObject reports failure through retStr. When retStr is empty
                            ' the bytes go out raw, and Exit Sub skips the encrypted string reply.
                            Dim retByte() As Byte = Data.SerializeObject(retStr, licenseCodesDT, strSessionID)
                            If retStr = "" Then
                                HTTP.ResponseBYTE(retByte, "data.bin", HTTP.ResponseType.Binary, Nothing, False)
                                Exit Sub
                            Else
                                ' Error replies follow the pattern "ERROR;<code>;<context>,
                                ' exception: <message>".
                                strResponse = "ERROR;1021;ResponseRequestLicense(request_shop_customer_license_codes), exception: " & retStr
                            End If

                        Case ServiceRequestType.REQUEST_PHONE_LICENSE_KEY
                            Dim phoneIDLicenseKey() As Byte
                            ' The table names are resolved from constants and handed to the
                            ' key-license handler, which works on those tables.
                            Dim phoneIDTB As String = DB.GetTableName(AutoprovConsts.dbTables.tb_phone_licenses)
                            Dim shopLicensesLogTB As String = DB.GetTableName(AutoprovConsts.dbTables.tb_shop_licenses_log)
                            Dim clickToLoadConfigurationTB As String = DB.GetTableName(AutoprovConsts.dbTables.tb_click_to_load_configuration)
                            Dim autoprovisioningHandler As New AutoprovLibs.v1.KeysLicense.Autoprovisioning()
                            Dim phoneIDLicensesHandler As New AutoprovLibs.v1.KeysLicense(licensingTrialDays, "0000000000000000", phoneIDTB, shopLicensesLogTB, clickToLoadConfigurationTB)
                            ' Looks for a key already issued for this customer, shop invoice, shop
                            ' article and numbers. A repeated request gets the same key back, and
                            ' keySaved is True when one is found.
                            Dim existingKey As String = autoprovisioningHandler.GetExistingLicenseKey(strCustomerGUID, strShopCustomerGUID, strShopInvoiceGUID, strShopArticleGUID, strCustomerNumber, strInvoiceNumber)
                            Dim keySaved As Boolean = (existingKey > "")
                            If existingKey = "" Then
                                ' A brand id of 100 or above is passed as the first flag, together
                                ' with the license date and the trial flag.
                                existingKey = phoneIDLicensesHandler.GenerateLicenseKey(licenseKeyBrandID >= 100, datetimeLicenseDate, licenseKeyIsTrialKey <> 0)
                                ' The quantity factor is derived from the trial flag and the
                                ' quantity, then stored with the key.
                                Dim usedLICQuantityFactor As Double = AutoprovSharedLibs.Helpers.GetFactor(licenseKeyIsTrialKey <> 0, licenseKeyQuantity)
                                Dim bit_updatePhoneIDData As Boolean = True
                                ' keySaved now holds the result of the save. If the save fails,
                                ' the generated key is still passed to BuildResponse, but with
                                ' keySaved False.
                                keySaved = autoprovisioningHandler.SaveKeyJuggler(strCustomerGUID, strShopCustomerGUID, strShopInvoiceGUID, strShopArticleGUID, strCustomerNumber, strInvoiceNumber, strSchemeGUID, licenseKeyBrandID,
                                                                                 existingKey, licenseKeyQuantity, usedLICQuantityFactor, bit_updatePhoneIDData,
                                                                                 datetimeLicenseDate, datetimeValidUntil, licenseKeyIsTrialKey <> 0, strShopFirstname, strShopLastname, strShopCompany, strShopCustomerNumber2)
                            End If

                            ' The binary reply carries the session id, the request type, the save
                            ' result, the key and the test flag.
                            phoneIDLicenseKey = AutoprovLibs.v1.KeyRequester.BuildResponse(strSessionID, ServiceRequestType.REQUEST_PHONE_LICENSE_KEY, keySaved, existingKey, licensekeyIsTest <> 0)
                            HTTP.ResponseBYTE(phoneIDLicenseKey, "data.bin", HTTP.ResponseType.Binary, Nothing, False)

                        Case ServiceRequestType.REQUEST_DECREASE
                            'decrease quantity of license code
                            If Queries2.ShopLicenses.DecreaseLicenseCounter(strCustomerGUID, strShopCustomerGUID, strShopInvoiceGUID, strShopArticleGUID, intDecreaseQuantity) Then
                                strResponse = "1"
                            End If

                    End Select
                Catch ex As Exception
                    ' Covers any exception from the field reads or the queries, including the
                    ' empty-table case in GetDataFieldValue, and returns it as error 1011.
                    strResponse = "ERROR;1011;ResponseRequestLicense(), exception: " & ex.Message
                End Try
            End If
        Else
            '-- IO error
            strResponse = "ERROR;1013;ResponseRequestLicense(), empty incoming request"
        End If

        '-- Module: reponses, last reponse or request/request codes, ...
        HTTP.ResponseString(HelpersAutoprov.HelpersNinjaTools.EncryptString(strResponse, strSessionID))
    End Sub

End Class

#End Region
#Region "Ninja Key Activation Phone Code Checks: Response"

''' <summary>
''' Checks a client's copy of a license code against the server's copy and tells the client whether
''' to keep it.
''' </summary>
Friend Class PhoneLicensingX
    ''' <summary>
    ''' Only COMPARE requests are handled; any other request type gets no response body. The
    ''' client's code and each of its phone id entries are compared with the server's by
    ''' RoboTimeStamp. The reply holds the server copy with OK or DELETE_YOURSELF.
    ''' </summary>
    Friend Shared Sub ResponseActivationKey(useInternRequest As Boolean)
        Dim request As System.Web.HttpRequest = System.Web.HttpContext.Current.Request

        Dim strSessionID As String = request.QueryString("sessionid")
        Dim byteself() As Byte = InOut.StreamToByteArray(request.InputStream, request.ContentLength)
        Dim codeRequest As AutoprovSharedLibs.Structures.Request.LicenseCodeSet = Data.DeserializeObject(Of AutoprovSharedLibs.Structures.Request.LicenseCodeSet)(byteself, True, strSessionID)
        Select Case codeRequest.RequestType
            Case AutoprovSharedLibs.Structures.Request.RequestType.COMPARE
                ' Loads the server's license code row by the GUID the client sent.
                Dim licenscodeDataRow As DataRow = SQL2.SELECT_ROW_FROM_TABLE("ninja_keys_license_codes", codeRequest.LicenseCode.GUID, "GUID", "")
                Dim serverCode As AutoprovSharedLibs.Structures.LicenseCode = Data.DataRowToGeneric(Of AutoprovSharedLibs.Structures.LicenseCode)(licenscodeDataRow)
                ' Single quotes are doubled so the key can sit inside the condition string, and a
                ' null key becomes "". Phone id rows are selected by license key, not by code
                ' GUID.
                Dim serverCodeCondition As String = String.Format("LicenseKey='{0}'", If(codeRequest.LicenseCode.LicenseKey, "").Replace("'", "''"))
                Dim serverPhoneIDCodeData As DataTable = SQL2.SELECT_FROM_TABLE("ninja_keys_license_codes_phoneids", serverCodeCondition, "")
                serverCode.LicenseCodesPhoneIDs = Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(serverPhoneIDCodeData)
                Dim result As Boolean = True

                ' A mismatch in the code's own timestamp fails the check without comparing any
                ' phone id entries.
                If codeRequest.LicenseCode.RoboTimeStamp <> serverCode.RoboTimeStamp Then
                    result = False
                Else
                    ' Every client entry must exist on the server, matched by GUID, with an equal
                    ' RoboTimeStamp.
                    For Each phoneIDClientSet As AutoprovSharedLibs.Structures.LicenseCodesPhoneID In codeRequest.LicenseCode.LicenseCodesPhoneIDs
                        Dim phoneIDServerSet As AutoprovSharedLibs.Structures.LicenseCodesPhoneID = serverCode.LicenseCodesPhoneIDs.Find(Function(x As AutoprovSharedLibs.Structures.LicenseCodesPhoneID) x.GUID = phoneIDClientSet.GUID)
                        If phoneIDServerSet Is Nothing Then
                            result = False
                        Else
                            If phoneIDClientSet.RoboTimeStamp <> phoneIDServerSet.RoboTimeStamp Then
                                result = False
                            End If
                        End If
                    Next
                    ' Every server entry must also exist on the client, so the two sets have to
                    ' match exactly. E.g. with A and B on the server and only A on the client,
                    ' this loop sets result to False.
                    For Each phoneIDServerSet As AutoprovSharedLibs.Structures.LicenseCodesPhoneID In serverCode.LicenseCodesPhoneIDs
                        Dim phoneIDClientSet As AutoprovSharedLibs.Structures.LicenseCodesPhoneID = codeRequest.LicenseCode.LicenseCodesPhoneIDs.Find(Function(x As AutoprovSharedLibs.Structures.LicenseCodesPhoneID) x.GUID = phoneIDServerSet.GUID)
                        If phoneIDClientSet Is Nothing Then
                            result = False
                        Else
                            If phoneIDClientSet.RoboTimeStamp <> phoneIDServerSet.RoboTimeStamp Then
                                result = False
                            End If
                        End If
                    Next

                End If

                If Not result Then
                    If codeRequest.LicenseCode.RoboTimeStamp > serverCode.RoboTimeStamp Then
                    End If

                    For Each phoneIDClientSet As AutoprovSharedLibs.Structures.LicenseCodesPhoneID In codeRequest.LicenseCode.LicenseCodesPhoneIDs
                        Dim phoneIDServerSet As AutoprovSharedLibs.Structures.LicenseCodesPhoneID = serverCode.LicenseCodesPhoneIDs.Find(Function(x As AutoprovSharedLibs.Structures.LicenseCodesPhoneID) x.GUID = phoneIDClientSet.GUID)
                        If phoneIDServerSet Is Nothing Then
                        Else
                            If phoneIDClientSet.RoboTimeStamp > phoneIDServerSet.RoboTimeStamp Then
                            End If
                        End If
                    Next
                End If

                ' The server copy is returned whatever the outcome, so the client gets the current
                ' state either way.
                Dim returnObj As New AutoprovSharedLibs.Structures.Response.LicenseCodeSet
                returnObj.LicenseCode = serverCode
                returnObj.TimeStamp = Now
                ' Status is OK only when every timestamp and GUID matched; otherwise it is
                ' DELETE_YOURSELF.
                returnObj.Status = IIf(result, AutoprovSharedLibs.Structures.Response.ResponseStatus.OK, AutoprovSharedLibs.Structures.Response.ResponseStatus.DELETE_YOURSELF)  '1

                ' Serialized with the same session id that was used to read the request.
                Dim returnData() As Byte = Data.SerializeObject(Of AutoprovSharedLibs.Structures.Response.LicenseCodeSet)(returnObj, True, strSessionID)
                HTTP.ResponseBYTE(returnData, "data.bin", HTTP.ResponseType.Binary, Nothing)
        End Select
    End Sub

End Class

#End Region

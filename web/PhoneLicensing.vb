''' <summary>
''' The licence server side of requestLicense.aspx (services.aspx?phone_licensing): another server
''' posts the request that its RequestKeyFromServer builds, a DataSet "Licensing" with one row of
''' table "Data", serialized and encrypted with its salt key, which the query names as sessionid.
''' The answer is encrypted with the same salt: the key, or "error;code;text".
''' </summary>
Public Class PhoneLicensing

    ''' <summary>
    ''' A request makes a key with Queries2.ShopLicenses, as requestLicense.aspx does for an intern
    ''' request; update and remove change that request and answer the key. The caller keeps the key
    ''' in its own store. trialDays is not read: each key carries its own ValidUntil.
    ''' </summary>
    Public Shared Sub ResponseRequestLicense(ByVal useInternRequest As Boolean, ByVal trialDays As Integer)
        Dim saltKey As String = HttpContext.Current.Request.QueryString("sessionid")
        Dim responseString As String
        Try
            Dim dr As DataRow = ReadRequest(saltKey)
            Select Case CType(dr("RequestType"), HelpersAutoprov.Enums.ServiceRequestType)
                Case HelpersAutoprov.Enums.ServiceRequestType.request_license
                    responseString = HelpersAutoprov.Queries2.ShopLicenses.RequestLicense(useInternRequest, dr("CustomerGUID"), dr("SchemeGUID"), saltKey, dr("BrandID"),
                                                                          dr("InvoiceNumber"), dr("CustomerNumber"), dr("Quantity"), 1, "", "", "", False, False, dr("IsTest") = 1)
                Case HelpersAutoprov.Enums.ServiceRequestType.update_license
                    HelpersAutoprov.Queries2.ShopLicenses.UpdateLicense(useInternRequest, dr("CustomerGUID"), dr("SchemeGUID"), dr("CustomerNumber"), dr("InvoiceNumber"), dr("LicenseKey"), dr("Quantity"))
                    responseString = dr("LicenseKey")
                Case HelpersAutoprov.Enums.ServiceRequestType.remove_license
                    HelpersAutoprov.Queries2.ShopLicenses.RemoveLicense(useInternRequest, dr("CustomerGUID"), dr("SchemeGUID"), dr("CustomerNumber"), dr("InvoiceNumber"), dr("LicenseKey"))
                    responseString = dr("LicenseKey")
                Case Else
                    responseString = ErrorString(HelpersAutoprov.Enums.ResponseStatus.Not_allowed_to_use_this_service)
            End Select
        Catch ex As Exception
            responseString = ErrorString(HelpersAutoprov.Enums.ResponseStatus.TryCatch)
        End Try
        HelpersObnorelPublic.HTTP.ResponseString(HelpersAutoprov.HelpersNinjaTools.EncryptString(responseString, saltKey))
    End Sub

    ''' <summary>
    ''' The row of the posted request, decrypted with the salt key.
    ''' </summary>
    Friend Shared Function ReadRequest(ByVal saltKey As String) As DataRow
        With HttpContext.Current.Request
            Dim buffer As Byte() = HelpersObnorelPublic.InOut.StreamToByteArray(.InputStream, .ContentLength)
            Return HelpersObnorelPublic.Data.DeserializeDataset(buffer, True, saltKey).Tables("Data").Rows(0)
        End With
    End Function

    ''' <summary>
    ''' "error;code;text" as requestLicense.aspx reads it: the text is the status name.
    ''' </summary>
    Friend Shared Function ErrorString(ByVal status As HelpersAutoprov.Enums.ResponseStatus) As String
        Return String.Format("error;{0};{1}", CInt(status), [Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), status))
    End Function

End Class

''' <summary>
''' The shop customer licence key service (services.aspx?phone_licensing_x). The request is posted
''' as for phone_licensing, with RequestType 4-6; the answer is encrypted with the salt key.
''' </summary>
Public Class PhoneLicensingX

    ''' <summary>
    ''' request_shop_customer_license_codes: the keys of the customer number in the scheme, joined
    ''' by ";". create_shop_customer_license_code: a new key made and saved for the customer (a test
    ''' request saves nothing), answered. decrease_shop_customer_license_counter: the key's counter
    ''' lowered by Quantity, the new counter answered.
    ''' </summary>
    Public Shared Sub ResponseCustomerLicenseKeys()
        Dim saltKey As String = HttpContext.Current.Request.QueryString("sessionid")
        Dim lic As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("Application_License")
        Dim responseString As String
        Try
            Dim dr As DataRow = PhoneLicensing.ReadRequest(saltKey)
            Select Case CType(dr("RequestType"), HelpersAutoprov.Enums.ServiceRequestType)
                Case HelpersAutoprov.Enums.ServiceRequestType.request_shop_customer_license_codes
                    Dim sql As String = String.Format("SELECT LicenseKey FROM {0} WHERE CustomerNumber=@customerNumber AND SchemeGUID=@schemeGUID ORDER BY LicenseDate", HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes))
                    Dim params As New Dictionary(Of String, Object) From {{"@customerNumber", dr("CustomerNumber")}, {"@schemeGUID", dr("SchemeGUID")}}
                    Dim keys As New List(Of String)
                    For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(sql, params).Rows
                        keys.Add(row("LicenseKey"))
                    Next
                    responseString = String.Join(";", keys)

                Case HelpersAutoprov.Enums.ServiceRequestType.create_shop_customer_license_code
                    responseString = HelpersAutoprov.Queries2.ShopLicenses.RequestLicense(lic.Licensing.UseInternRequest, dr("CustomerGUID"), dr("SchemeGUID"), saltKey, dr("BrandID"),
                                                                          dr("InvoiceNumber"), dr("CustomerNumber"), dr("Quantity"), 1, "", "", "", False, False, dr("IsTest") = 1)
                    If Not responseString.StartsWith("error") AndAlso dr("IsTest") <> 1 Then
                        If Not HelpersAutoprov.Queries2.NinjaLicensing.SaveLicense(lic.Licensing.UseInternRequest, dr("CustomerGUID"), "", "", "", dr("CustomerNumber"), dr("InvoiceNumber"), dr("SchemeGUID"), dr("BrandID"),
                                                                   Now, responseString, dr("Quantity"), 1, False, Now, New Date(1899, 12, 31), "", "", "") Then
                            responseString = PhoneLicensing.ErrorString(HelpersAutoprov.Enums.ResponseStatus.Could_not_save_license_into_db)
                        End If
                    End If

                Case HelpersAutoprov.Enums.ServiceRequestType.decrease_shop_customer_license_counter
                    Dim key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = New AutoprovLibs.v1.KeysLicense.Autoprovisioning().GetJugglerKey(dr("LicenseKey"))
                    If key.LicenseKey = "" Then
                        responseString = PhoneLicensing.ErrorString(HelpersAutoprov.Enums.ResponseStatus.No_corresponding_license_found_into_db)
                    Else
                        Dim counter As Integer = key.LicenseCounterOrig - CInt(dr("Quantity"))
                        HelpersAutoprov.Queries2.NinjaLicensing.UpdateLicense(key.LicenseKey, counter)
                        responseString = CStr(counter)
                    End If

                Case Else
                    responseString = PhoneLicensing.ErrorString(HelpersAutoprov.Enums.ResponseStatus.Not_allowed_to_use_this_service)
            End Select
        Catch ex As Exception
            responseString = PhoneLicensing.ErrorString(HelpersAutoprov.Enums.ResponseStatus.TryCatch)
        End Try
        HelpersObnorelPublic.HTTP.ResponseString(HelpersAutoprov.HelpersNinjaTools.EncryptString(responseString, saltKey))
    End Sub

End Class

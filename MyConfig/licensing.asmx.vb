Imports System.Web

''' <summary>
''' Container for the licensing service's request handlers. Each handler reads the raw HTTP request
''' through HttpContext.Current and writes a binary reply itself, so no caller passes data in.
''' </summary>
Public Class Global_services_licensing
    Public Class Response
        ''' <summary>
        ''' Chains error messages by making the caller's exception the inner exception of a new one.
        ''' The newest message is outermost and the first message has no inner exception. ByRef is
        ''' needed so the caller's field, such as result.Exception, is replaced.
        ''' </summary>
        Private Shared Sub AddException(ByRef rootException As Exception, newExceptionMessage As String)
            rootException = New Exception(newExceptionMessage, rootException)
        End Sub

        ''' <summary>
        ''' Reads the request body and deserializes it as a Licensing.Request using aesKey. It then
        ''' dispatches on RequestType to a Queries2.ShopLicenses call and writes any reply bytes as
        ''' a binary download. An empty body, a failed deserialization or a blank ShopCustomerGUID
        ''' ends the method without writing anything.
        ''' </summary>
        Public Shared Sub ResponseCustomerLicenseKeys()
            Dim request = HttpContext.Current.Request
            Dim aesKey As String = "AES_KEY_PLACEHOLDER"
            ' Reads exactly ContentLength bytes from the request stream.
            Dim bytes As Byte() = HelpersObnorelPublic.InOut.StreamToByteArray(request.InputStream, request.ContentLength)

            If bytes IsNot Nothing AndAlso bytes.Length > 0 Then

                ' The same True flag and aesKey are passed to every reply serialization below, so
                ' the client decodes replies the same way it encoded the request.
                Dim requestObj = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.Licensing.Request)(bytes, True, aesKey)

                If requestObj IsNot Nothing Then
                    Dim shopCustomerGuid As String = requestObj.ShopCustomerGUID

                    ' With VB string comparison, Nothing compares equal to "", so both a missing
                    ' and an empty GUID fail this test.
                    If shopCustomerGuid > "" Then
                        ' Stays Nothing for action-only request types (clear, update, unregister)
                        ' and for unmatched types, in which case no body is written.
                        Dim responseBytes As Byte() = Nothing


                        Select Case requestObj.RequestType
                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.Get_All_CustomerLicenseKeys
                                ' This request type only clears codes for the customer and returns
                                ' no data.
                                Queries2.ShopLicenses.ClearRedondantLicenseCodes(shopCustomerGuid)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseCodes_All
                                Dim codes As List(Of AutoprovSharedLibs.Structures.LicenseCode) = Queries2.ShopLicenses.GetCustomerLicenseKeys_All(shopCustomerGuid)
                                responseBytes = HelpersObnorelPublic.Data.SerializeList(codes, True, aesKey)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseCodes
                                Dim codes As List(Of AutoprovSharedLibs.Structures.LicenseCode) = Queries2.ShopLicenses.GetCustomerLicenseKeys(shopCustomerGuid)
                                responseBytes = HelpersObnorelPublic.Data.SerializeList(codes, True, aesKey)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKeys_withPhoneIDs
                                ' Narrows the lookup with the request's LicenseKey as well as the
                                ' customer GUID.
                                Dim codes As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID) = Queries2.ShopLicenses.GetCustomerLicenseKeysPhoneIDs(shopCustomerGuid, requestObj.LicenseKey)
                                responseBytes = HelpersObnorelPublic.Data.SerializeList(codes, True, aesKey)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetLicenseCode
                                ' Returns a single code, serialized with SerializeObject rather
                                ' than SerializeList.
                                Dim code As AutoprovSharedLibs.Structures.LicenseCode = Queries2.ShopLicenses.GetCustomerLicenseKey(shopCustomerGuid, requestObj.ShopInvoiceGUID, requestObj.ArticleGUID, requestObj.LicenseDate, requestObj.invoiceGUIDs)
                                responseBytes = HelpersObnorelPublic.Data.SerializeObject(code, True, aesKey)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetLicenseCode2
                                Dim code As AutoprovSharedLibs.Structures.LicenseCode = Queries2.ShopLicenses.GetCustomerLicenseKey_v2(shopCustomerGuid, requestObj.invoiceGUIDs, requestObj.articleGUIDs, requestObj.LicenseDate, requestObj.ValidUntil, requestObj.CustomerNumber, requestObj.InvoiceNumber, requestObj.BrandIndex, requestObj.SchemeGUID, requestObj.Quantity, requestObj.Firstname, requestObj.Lastname, requestObj.Company)
                                responseBytes = HelpersObnorelPublic.Data.SerializeObject(code, True, aesKey)


                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetAllShopLicenses
                                ' Looks up by InternCustomerGUID, not shopCustomerGuid, although a
                                ' non-empty shopCustomerGuid is still required to reach this case.
                                Dim codes As List(Of AutoprovSharedLibs.Structures.LicenseCode) = Queries2.ShopLicenses.GetAllShopLicenseCodes(requestObj.InternCustomerGUID)
                                responseBytes = HelpersObnorelPublic.Data.SerializeObject(codes, True, aesKey)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.CreateCustomerLicenseKey
                                ' Passes the request's invoice, article, customer, brand, scheme,
                                ' date, quantity and name fields, and replies with the returned
                                ' code.
                                Dim licenseCode As AutoprovSharedLibs.Structures.LicenseCode = Queries2.ShopLicenses.CreateCustomerLicenseKey(shopCustomerGuid, requestObj.ShopInvoiceGUID, requestObj.ArticleGUID, requestObj.CustomerNumber, requestObj.InvoiceNumber, requestObj.isActive, requestObj.BrandIndex, requestObj.SchemeGUID, requestObj.LicenseDate, requestObj.ValidUntil, requestObj.Quantity, requestObj.Firstname, requestObj.Lastname, requestObj.Company)
                                responseBytes = HelpersObnorelPublic.Data.SerializeObject(licenseCode, True, aesKey)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.UpdateCustomerLicenseCode
                                ' Writes no reply; the caller gets an empty response whether or
                                ' not the update changed anything.
                                Queries2.ShopLicenses.UpdateCustomerLicenseCode(shopCustomerGuid, requestObj.ShopInvoiceGUID, requestObj.ArticleGUID, requestObj.LicenseDate, requestObj.ValidUntil, requestObj.Quantity)

                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.UnregisterPhone
                                Queries2.ShopLicenses.UnregisterPhone(requestObj.PhoneIdGUID)

                                ' 2018
                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_UpdateLicense
                                ' Each v2018 case passes only v2018data and sends the returned
                                ' bytes as they are, without serializing them with aesKey here.
                                responseBytes = Queries2.ShopLicenses.v2018_UpdateLicense(requestObj.v2018data)
                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_ModifyQuantity
                                responseBytes = Queries2.ShopLicenses.v2018_ModifyQuantity(requestObj.v2018data)
                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_ModifyLicenseDate
                                responseBytes = Queries2.ShopLicenses.v2018_ModifyLicenseDate(requestObj.v2018data)
                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_MergeLicenses
                                responseBytes = Queries2.ShopLicenses.v2018_MergeLicenses(requestObj.v2018data)
                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_SetLicenseActivation
                                responseBytes = Queries2.ShopLicenses.v2018_SetLicenseActivation(requestObj.v2018data)
                            Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_RemoveLicense
                                responseBytes = Queries2.ShopLicenses.v2018_RemoveLicense(requestObj.v2018data)

                        End Select


                        ' A null or zero-length result is not written, so the empty-reply cases
                        ' above all look the same to the client.
                        If responseBytes IsNot Nothing AndAlso responseBytes.Length > 0 Then
                            HelpersObnorelPublic.HTTP.ResponseBYTE(responseBytes, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Binary, Nothing, False)
                        End If

                    End If
                End If

            End If
        End Sub

        Public Class DevTemp
            ''' <summary>
            ''' Validates a session-keyed request and replies with license codes and their phone
            ''' IDs. Validation failures are collected into result.Exception instead of being
            ''' thrown. Because the result is always serialized at the end, the client receives
            ''' either data or the chained error messages.
            ''' </summary>
            Public Shared Sub ResponseAllShopLicenses()
                Dim result As New AutoprovSharedLibs.Structures.Response.AllShopLicenses

                Dim sessionid = HttpContext.Current.Request.QueryString("sessionid")
                ' An empty session ID is recorded, but processing continues, and a key is still
                ' derived from the empty value.
                If sessionid = "" Then
                    AddException(result.Exception, "Empty Session ID")
                End If

                ' This per-session key decrypts the request, must equal the request's
                ' SaltKeyMatch, and encrypts the reply.
                Dim saltKey = AutoprovSharedLibs.Helpers.GenerateEncryptionKey(sessionid)

                Dim inputStream = HttpContext.Current.Request.InputStream
                ' If the stream is Nothing, the Length read at 113 throws, and the outer Catch
                ' records that failure too.
                If inputStream Is Nothing OrElse inputStream.Length = 0 Then
                    AddException(result.Exception, "Empty request data http input stream")
                End If

                ' These defaults are kept when the request cannot be read, but in that case
                ' result.Exception is set, so no query uses them.
                Dim limit As Integer = 0
                Dim importAll As Boolean = False

                Dim requestData As Byte() = Nothing
                Try
                    requestData = HelpersObnorelPublic.InOut.StreamToByteArray(inputStream, inputStream.Length)
                    If requestData Is Nothing OrElse requestData.Length = 0 Then
                        AddException(result.Exception, "Empty request data bytes")
                    Else
                        Dim request As AutoprovSharedLibs.Structures.Request.AllShopLicenses
                        Try
                            request = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.Request.AllShopLicenses)(requestData, True, saltKey)
                            ' The client must echo the key derived from the same session ID, so a
                            ' request built for another session is flagged.
                            If request.SaltKeyMatch <> saltKey Then
                                AddException(result.Exception, "Salt key does not match")
                            End If

                            If request.RequestType <> AutoprovSharedLibs.Structures.Request.AllShopLicenses.enumRequestType.AllShopLicenses Then
                                AddException(result.Exception, "Wrong request type")
                            End If

                            limit = request.Limit
                            importAll = request.ImportAll

                        Catch ex As Exception
                            ' Any exception thrown while deserializing or reading the request's
                            ' fields is recorded here under one message.
                            AddException(result.Exception, "Could not deserialize request data")
                        End Try

                    End If

                Catch ex As Exception
                    AddException(result.Exception, "Empty request data (Unable to convert input stream to bytes)")
                End Try


                ' The query runs only when every check passed. For example, an empty session ID
                ' followed by a salt mismatch yields an outer "Salt key does not match" with inner
                ' "Empty Session ID", and no data.
                If result.Exception Is Nothing Then
                    Dim tableName = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
                    Dim where = "LENGTH(ShopInvoiceGUID)>0"
                    ' Without importAll, results are limited to the fixed set of customer numbers
                    ' listed.
                    If Not importAll Then
                        where &= " AND LENGTH(ShopInvoiceGUID)>0 AND CustomerNumber IN (4060000, 4330871, 4163872, 4162784, 4339609, 4162217)"
                    End If
                    ' Returns rows newest first by LicenseDate, with request.Limit passed as the
                    ' row limit.
                    Dim dtLicenseCodes As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tableName, "*", "LicenseDate", HelpersObnorelPublic.SQL2.OrderBY.DESC, where, limit)
                    Dim licenseCodes As List(Of AutoprovSharedLibs.Structures.LicenseCode) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCode)(dtLicenseCodes)

                    ' Collects the keys of the selected codes so their phone IDs can be fetched in
                    ' one query.
                    Dim licenseKeys As New ArrayList(licenseCodes.Select(Function(x As AutoprovSharedLibs.Structures.LicenseCode) x.LicenseKey).ToArray)

                    ' Builds an IN list from the keys, passing "," as the separator and "'" as the
                    ' text placed before and after each key.
                    Dim whereField = String.Format("LicenseKey IN ({0})", HelpersObnorelPublic.Common.ArrayToString(licenseKeys, ",", "'", "'"))
                    Dim dtLicenseCodesPhoneIDs As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids), whereField, "")
                    Dim licenseCodesPhoneIDs As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(dtLicenseCodesPhoneIDs)

                    ' Attaches to each code the phone-ID rows with the same LicenseKey. FindAll
                    ' returns an empty list when a code has none, so the property is never Nothing
                    ' after this loop.
                    For Each lc In licenseCodes
                        lc.LicenseCodesPhoneIDs = licenseCodesPhoneIDs.FindAll(Function(x As AutoprovSharedLibs.Structures.LicenseCodesPhoneID) x.LicenseKey = lc.LicenseKey)
                    Next


                    result.LicenseCodes = licenseCodes
                End If

                ' Serialized even when errors were recorded, so every path through the method
                ' sends a reply encrypted with the session key.
                Dim response_bytes = HelpersObnorelPublic.Data.SerializeObject(result, True, saltKey)
                HelpersObnorelPublic.HTTP.ResponseBYTE(response_bytes, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Binary, Nothing)

            End Sub

        End Class

    End Class
End Class

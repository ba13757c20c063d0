Imports System.Collections.Generic
Imports System.Web.HttpContext
Imports System.Data
Imports AutoprovLibs
Imports AutoprovLibs.v2.Structures.API_Licensing
Imports AutoprovLibs.v2.Structures.Licensing
Imports AutoprovConsts
Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports AutoprovSharedLibs
Imports AutoprovDB = HelpersAutoprov.DB
Imports System.Text

Partial Public Class Queries2
    Partial Public Class ShopLicenses

        ''' <summary>
        ''' Error codes for RequestLicense, which returns one of them in place of a license key.
        ''' ErrorString renders, for example, Quantity as "ERROR;1022;Quantity".
        ''' </summary>
        Private Enum [error]
            NotSet = 0
            BrandID = 1021
            Quantity = 1022
            Customer_not_found = 1031
            LicenseKey_empty = 1041
            LicenseKey_not_found = 1042
        End Enum
        Private Shared Function ErrorString(err As ShopLicenses.[error]) As String
            Return String.Format("ERROR;{0};{1}", CInt(err), System.Enum.GetName(GetType(ShopLicenses.[error]), err))
        End Function

        ''' <summary>
        ''' Shop license tables: the license codes, the phone IDs registered against a LicenseKey,
        ''' and the logs keyed by LicenseKey. ClearRedondantLicenseCodes and v2018_RemoveLicense
        ''' delete from all three together.
        ''' </summary>
        Private Shared db_LicenseCodes As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes)
        Private Shared db_LicenseCodesPhoneIds As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_phoneids)
        Private Shared db_LicenseCodesLogs As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_logs)

        ''' <summary>
        ''' License request tables: request customers (checked by IsEnabledCustomer), requested
        ''' license keys, and the request history written by SetRequestLicenseHistory.
        ''' </summary>
        Private Shared db_licenseRequCustomers As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_request_customers)
        Private Shared db_licenseRequLic As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_request_license)
        Private Shared db_licenseRequLicHistory As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_request_license_h)

        ''' <summary>
        ''' A customer counts as enabled only if a row with that GUID exists and has IsActive=1; a
        ''' missing customer and an inactive one give the same False.
        ''' </summary>
        Private Shared Function IsEnabledCustomer(customerGUID As String) As Boolean
            Dim condition As String = String.Format("GUID='{0}' AND IsActive=1", customerGUID)
            Return SQL2.SELECT_COUNT_FROM_TABLE(db_licenseRequCustomers, condition) > 0
        End Function

        ''' <summary>
        ''' Returns either an error string from ErrorString or a license key. Test requests get a
        ''' fixed key and write nothing. Other requests get a newly generated key that is not yet in
        ''' the request table. That key is recorded in the request table, and a NEW_LICENSE history
        ''' row is added when that save succeeds.
        ''' </summary>
        Public Shared Function RequestLicense(useInternRequest As Boolean, customerGUID As String, schemeGUID As String, salt As String, brandID As Integer, invoiceNumber As String, customerNumber As String, quantity As Integer, factor As Integer, _
                              firstname As String, lastname As String, company As String, trialDays As Boolean, isTrialKey As Boolean, _
                              isTestRequest As Boolean) As String
            Dim result As String
            Dim isBelvivexBrand As Boolean

            ' Checks run in this order and the first failure wins: brandID 0 with quantity 0
            ' reports BrandID, not Quantity.
            If brandID < 1 Then
                result = ErrorString(ShopLicenses.[error].BrandID)
            ElseIf quantity < 1 Then
                result = ErrorString(ShopLicenses.[error].Quantity)
            ElseIf Not useInternRequest AndAlso Not IsEnabledCustomer(customerGUID) Then
                result = ErrorString(ShopLicenses.[error].Customer_not_found)
            Else
                Dim newLicenseCode As String = ""

                If isTestRequest Then
                    newLicenseCode = "TEST0123456789ABCDEF"
                Else
                    ' Brand IDs from 100 upward are passed as True to GenerateLicenseKey; for
                    ' example, 99 gives False and 100 gives True.
                    isBelvivexBrand = brandID >= 100

                    Dim sqlTableLicCodes As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes)
                    Dim sqlTableLicCodesPhoneIds As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_phoneids)
                    ' This third table is the phone-id logs table, which is not the table held in
                    ' db_LicenseCodesLogs.
                    Dim sqlTableLicCodesLogs As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_phoneids_logs)

                    ' CInt(True) is -1 in VB, so trialDays reaches KeysLicense as -1 or 0.
                    Dim LicenseTools As New AutoprovLibs.v1.KeysLicense(CInt(trialDays), "LICENSE_SEED_PLACEHOLDER", sqlTableLicCodes, sqlTableLicCodesPhoneIds, sqlTableLicCodesLogs)

                    ' A key is regenerated until it is non-empty and absent from the request
                    ' table. Uniqueness is checked only there, not against db_LicenseCodes.
                    While newLicenseCode = "" OrElse SQL2.SELECT_COUNT_FROM_TABLE(db_licenseRequLic, String.Format("LicenseKey='{0}'", newLicenseCode)) > 0
                        newLicenseCode = LicenseTools.GenerateLicenseKey(isBelvivexBrand, Today(), isTrialKey)
                    End While

                    ' Internal requests also store the license through NinjaLicensing.SaveLicense.
                    ' Trial keys expire seven days from now. Other keys get 1899-12-31, the value
                    ' SaveLicenseCode also uses when no end date is given.
                    If useInternRequest Then
                        Queries2.NinjaLicensing.SaveLicense( _
                                        True, customerGUID, "", "", "", _
                                        invoiceNumber, customerNumber, schemeGUID, brandID, _
                                        Now(), newLicenseCode, quantity, factor, isTrialKey, _
                                        Now(), IIf(isTrialKey, Now().AddDays(7), New DateTime(1899, 12, 31)), firstname, lastname, company)
                    End If

                    ' The request row stores only these fields; factor, names and the trial flags
                    ' are not kept here.
                    Dim paramValues As New List(Of SQL2.FieldValue)
                    Dim GUID As String = HelpersObnorelPublic.Common.NewGUID(32)
                    paramValues.Add(New SQL2.FieldValue("GUID", GUID))
                    paramValues.Add(New SQL2.FieldValue("CustomerGUID", customerGUID))
                    paramValues.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
                    paramValues.Add(New SQL2.FieldValue("Salt", salt))
                    paramValues.Add(New SQL2.FieldValue("BrandID", brandID))
                    paramValues.Add(New SQL2.FieldValue("InvoiceNumber", invoiceNumber))
                    paramValues.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
                    paramValues.Add(New SQL2.FieldValue("Quantity", quantity))
                    paramValues.Add(New SQL2.FieldValue("LicenseKey", newLicenseCode))

                    ' The history row depends on this save succeeding, but the key is returned
                    ' either way.
                    If SQL2.SaveRow(db_licenseRequLic, paramValues, "GUID", GUID, True) Then
                        SetRequestLicenseHistory(customerGUID, schemeGUID, HelpersAutoprov.Enums.ServiceRequestType.NEW_LICENSE, customerNumber, invoiceNumber, quantity, newLicenseCode)
                    End If
                End If

                result = newLicenseCode
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns False on invalid quantity, empty key or disabled external customer. Otherwise it
        ''' sets the new Quantity on the request rows with that key and returns whether the
        ''' EDIT_QUANTITY history row was saved.
        ''' </summary>
        Public Shared Function UpdateLicense(useInternRequest As Boolean, customerGUID As String, schemeGUID As String, customerNumber As String, invoiceNumber As String, licenseKey As String, quantity As Integer) As Boolean
            Dim result As Boolean = False

            If quantity < 1 Then
                Return False
            ElseIf licenseKey = "" Then
                Return False
            ElseIf Not useInternRequest AndAlso Not IsEnabledCustomer(customerGUID) Then
                Return False
            End If

            ' The update matches on LicenseKey alone, so every request row with this key changes,
            ' whatever its customer. The command's own result is not used.
            Dim sql As String = String.Format("UPDATE {0} SET Quantity={1} WHERE LicenseKey='{2}'", db_licenseRequLic, quantity, licenseKey)
            SQL2.ExecuteCommand(sql)

            result = SetRequestLicenseHistory(customerGUID, schemeGUID, HelpersAutoprov.Enums.ServiceRequestType.EDIT_QUANTITY, customerNumber, invoiceNumber, quantity, licenseKey)

            Return result
        End Function

        ''' <summary>
        ''' Nothing is deleted here; removal is only recorded as a REMOVE_LICENSE history row with
        ''' quantity 0, and the result is whether that row was saved.
        ''' </summary>
        Public Shared Function RemoveLicense(useInternRequest As Boolean, customerGUID As String, schemeGUID As String, customerNumber As String, invoiceNumber As String, licenseKey As String) As Boolean
            Dim result As Boolean = False

            If licenseKey = "" Then
                Return False
            ElseIf Not useInternRequest AndAlso Not IsEnabledCustomer(customerGUID) Then
                Return False
            End If

            result = SetRequestLicenseHistory(customerGUID, schemeGUID, HelpersAutoprov.Enums.ServiceRequestType.REMOVE_LICENSE, customerNumber, invoiceNumber, 0, licenseKey)

            Return result
        End Function

        ''' <summary>
        ''' Customer and shop customer always filter the codes; the invoice filter is added only
        ''' when ShopInvoiceGUID is non-empty, so an empty one returns codes across all invoices.
        ''' </summary>
        Public Shared Function GetShopCustomerLicenseCodes(customerGUID As String, ShopCustomerGUID As String, ShopInvoiceGUID As String) As DataTable
            Dim Q As New Text.StringBuilder()
            Q.AppendFormat("CustomerGUID='{0}'", customerGUID)
            Q.AppendFormat(" AND ShopCustomerGUID='{0}'", ShopCustomerGUID)
            If ShopInvoiceGUID > "" Then
                Q.AppendFormat(" AND ShopInvoiceGUID='{0}'", ShopInvoiceGUID)
            End If
            Return SQL2.SELECT_FROM_TABLE(db_LicenseCodes, Q.ToString(), "")
        End Function

        ''' <summary>
        ''' Subtracts from the counter of the code row matching the shop customer, invoice and
        ''' article, never going below zero. The factor is recomputed from IsTestKey and the new
        ''' counter. For example, counter 3 with decreaseQuantity 5 gives -2, which is stored as 0.
        ''' Returns False when no row matches.
        ''' </summary>
        Public Shared Function DecreaseLicenseCounter(customerGUID As String, _
                                                      shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, _
                                                      decreaseQuantity As Integer) As Boolean
            Dim result As Boolean = False

            Dim condition As String = String.Format("ShopCustomerGUID='{0}' AND ShopInvoiceGUID='{1}' AND ShopArticleGUID='{2}'", shopCustomerGUID, shopInvoiceGUID, shopArticleGUID)
            Dim DR_LicCodeList As DataRow = SQL2.SELECT_ROW_FROM_TABLE(db_LicenseCodes, condition, True)
            If DR_LicCodeList IsNot Nothing Then
                Dim newLicenseCounter As Integer = DR_LicCodeList("LicenseCounter")
                newLicenseCounter = newLicenseCounter - decreaseQuantity
                newLicenseCounter = Math.Max(newLicenseCounter, 0)
                Dim newFactor As Integer = CInt(AutoprovSharedLibs.Helpers.GetFactor(DR_LicCodeList("IsTestKey"), newLicenseCounter))

                Dim paramValues As New List(Of SQL2.FieldValue)
                paramValues.Add(New SQL2.FieldValue("LicenseCounter", newLicenseCounter))
                paramValues.Add(New SQL2.FieldValue("Factor", newFactor))

                result = SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", DR_LicCodeList("GUID"), True)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Each call creates a new GUID, so every call adds a separate history row rather than
        ''' updating an earlier one.
        ''' </summary>
        Public Shared Function SetRequestLicenseHistory(customerGUID As String, schemeGUID As String, requestType As HelpersAutoprov.Enums.ServiceRequestType, customerNumber As String, invoiceNumber As String, quantity As Integer, licenseKey As String) As Boolean
            Dim paramValues As New List(Of SQL2.FieldValue)

            Dim GUID As String = HelpersObnorelPublic.Common.NewGUID(32)
            paramValues.Add(New SQL2.FieldValue("GUID", GUID))
            paramValues.Add(New SQL2.FieldValue("CustomerGUID", customerGUID))
            paramValues.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            paramValues.Add(New SQL2.FieldValue("RequestType", CInt(requestType)))
            paramValues.Add(New SQL2.FieldValue("InvoiceNumber", invoiceNumber))
            paramValues.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
            paramValues.Add(New SQL2.FieldValue("Quantity", quantity))
            paramValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))

            Return SQL2.SaveRow(db_licenseRequLicHistory, paramValues, "GUID", GUID, True)
        End Function

        ''' <summary>
        ''' Deletes, for one shop customer, every license code that has an older twin with the same
        ''' invoice and article. Only the earliest-created code of each pair survives.
        ''' </summary>
        Public Shared Sub ClearRedondantLicenseCodes(shopCustomerGUID As String)
            Dim sql As New StringBuilder()

            ' The self-join pairs each row k1 with every k2 of the same invoice and article
            ' created earlier. With codes created at t1<t2<t3, the keys of t2 and t3 are selected
            ' (t3 twice, which IN tolerates). Rows with equal CreatedDate never select each other.
            sql.AppendFormat("SELECT k1.LicenseKey FROM {0} As k1, {0} As k2", db_LicenseCodes)
            sql.Append(" WHERE k1.ShopInvoiceGUID = k2.ShopInvoiceGUID")
            sql.Append(" AND k1.ShopArticleGUID=k2.ShopArticleGUID")
            sql.Append(" AND k1.CreatedDate > k2.CreatedDate")
            sql.AppendFormat(" And k1.ShopCustomerGUID ='{0}'", shopCustomerGUID)

            Dim collKeysToRemove As ArrayList = SQL2.GetArrayList(sql)
            If collKeysToRemove.Count > 0 Then
                ' Keys are joined as a comma-separated list, each wrapped in single quotes, for
                ' the IN clauses below.
                Dim keysToRemove As String = HelpersObnorelPublic.Common.ArrayToString(collKeysToRemove, ",", "'", "'")

                ' The three deletes go out as one command, so the code, its phone IDs and its logs
                ' are removed together.
                sql = New StringBuilder()
                sql.AppendFormat("DELETE FROM {0} WHERE LicenseKey IN ({1});", db_LicenseCodes, keysToRemove)
                sql.AppendLine()
                sql.AppendFormat("DELETE FROM {0} WHERE LicenseKey IN ({1});", db_LicenseCodesPhoneIds, keysToRemove)
                sql.AppendLine()
                sql.AppendFormat("DELETE FROM {0} WHERE LicenseKey IN ({1});", db_LicenseCodesLogs, keysToRemove)

                SQL2.ExecuteCommand(sql)
            End If
        End Sub

        ''' <summary>
        ''' Loads all of a shop customer's codes, then fetches the phone IDs of all their keys in
        ''' one query. Each phone ID is attached to the code whose LicenseKey it shares.
        ''' </summary>
        Public Shared Function GetCustomerLicenseKeys_All(shopCustomerGUID As String) As List(Of AutoprovSharedLibs.Structures.LicenseCode)
            Dim DT_licCodes As DataTable = SQL2.SELECT_FROM_TABLE(db_LicenseCodes, String.Format("ShopCustomerGUID='{0}'", shopCustomerGUID), "")
            Dim RES_licCodes As List(Of AutoprovSharedLibs.Structures.LicenseCode) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCode)(DT_licCodes)

            Dim licenseKeys As New ArrayList()
            For Each lic As AutoprovSharedLibs.Structures.LicenseCode In RES_licCodes
                licenseKeys.Add(lic.LicenseKey)
            Next

            Dim DT_licCodesPhoneIDs As DataTable = SQL2.SELECT_FROM_TABLE(db_LicenseCodesPhoneIds, String.Format("LicenseKey IN ({0})", HelpersObnorelPublic.Common.ArrayToString(licenseKeys, ",", "'", "'")), "")
            Dim RES_licCodesPhoneIDs As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(DT_licCodesPhoneIDs)

            ' FindAll gives each code its own list, which is empty when no phone ID carries its
            ' key.
            For Each lic As AutoprovSharedLibs.Structures.LicenseCode In RES_licCodes
                lic.LicenseCodesPhoneIDs = RES_licCodesPhoneIDs.FindAll( _
                    Function(x) x.LicenseKey = lic.LicenseKey)
            Next

            Return RES_licCodes
        End Function

        ''' <summary>
        ''' Same codes as GetCustomerLicenseKeys_All, but without the phone IDs attached.
        ''' </summary>
        Public Shared Function GetCustomerLicenseKeys(shopCustomerGUID As String) As List(Of AutoprovSharedLibs.Structures.LicenseCode)
            Dim DT_licCodes As DataTable = SQL2.SELECT_FROM_TABLE(db_LicenseCodes, String.Format("ShopCustomerGUID='{0}'", shopCustomerGUID), "")
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCode)(DT_licCodes)
        End Function

        ''' <summary>
        ''' Walks invoiceGUIDs and articleGUIDs in step by index, so articleGUIDs needs at least as
        ''' many entries. It stops querying once a code with a non-empty GUID is found. A later
        ''' licenseDate moves that code's date forward, never back. If nothing is found, a new
        ''' active code is created from the first invoice/article pair, which needs invoiceGUIDs to
        ''' be non-empty.
        ''' </summary>
        Public Shared Function GetCustomerLicenseKey_v2(shopCustomerGUID As String, invoiceGUIDs As ArrayList, articleGUIDs As ArrayList, _
                                                        licenseDate As DateTime, validUntil As DateTime, customerNumber As String, invoiceNumber As String, brandIndex As Integer, schemeGUID As String, quantity As Integer, _
                                                        firstname As String, lastname As String, company As String) As AutoprovSharedLibs.Structures.LicenseCode
            Dim result As AutoprovSharedLibs.Structures.LicenseCode = Nothing

            For idx As Integer = 0 To invoiceGUIDs.Count - 1
                ' After a match, the remaining iterations do nothing, so the earliest matching
                ' pair in the list wins.
                If result Is Nothing OrElse result.GUID = "" Then

                    Dim condition As String = String.Format("ShopCustomerGUID='{0}' AND ShopInvoiceGUID='{1}' AND ShopArticleGUID='{2}'", _
                                                            shopCustomerGUID, invoiceGUIDs(idx), articleGUIDs(idx))
                    Dim DR As DataRow = SQL2.SELECT_ROW_FROM_TABLE(db_LicenseCodes, condition, True)
                    result = HelpersObnorelPublic.Data.DataRowToGeneric(Of AutoprovSharedLibs.Structures.LicenseCode)(DR)

                    If result.LicenseKey > "" Then
                        If licenseDate > result.LicenseDate Then
                            Dim paramValues As New List(Of SQL2.FieldValue)
                            paramValues.Add(New SQL2.FieldValue("LicenseDate", licenseDate))

                            ' The returned object takes the new date only if the save succeeded,
                            ' keeping it in line with the stored row.
                            If SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", result.GUID, False) Then
                                result.LicenseDate = licenseDate
                            End If
                        End If
                    End If

                End If
            Next

            If result Is Nothing OrElse result.GUID = "" Then
                result = CreateCustomerLicenseKey(shopCustomerGUID, invoiceGUIDs(0), articleGUIDs(0), _
                                                  customerNumber, invoiceNumber, True, brandIndex, schemeGUID, _
                                                  licenseDate, validUntil, quantity, firstname, lastname, company)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns every shop code of the given internal customer, oldest CreatedDate first.
        ''' </summary>
        Public Shared Function GetAllShopLicenseCodes(internCustomerGUID As String) As List(Of AutoprovSharedLibs.Structures.LicenseCode)
            Dim condition As String = String.Format("CustomerGUID='{0}'", internCustomerGUID)
            Dim DT As DataTable = SQL2.SELECT_FROM_TABLE(db_LicenseCodes, "*", "CreatedDate", SQL2.OrderBY.ASC, condition, 0)
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCode)(DT)
        End Function

        ''' <summary>
        ''' Has two lookup modes. With invoiceUpdateGUIDs, it searches all those invoices for the
        ''' article and ignores shopInvoiceGUID. It takes the code with the latest LicenseDate and
        ''' advances that date to invoiceDate when invoiceDate is later. Without them, it returns
        ''' the earliest-created code for the exact customer, invoice and article, with no date
        ''' change.
        ''' </summary>
        Public Shared Function GetCustomerLicenseKey(shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, invoiceDate As DateTime, invoiceUpdateGUIDs As ArrayList) As AutoprovSharedLibs.Structures.LicenseCode
            Dim result As AutoprovSharedLibs.Structures.LicenseCode = Nothing

            If Not invoiceUpdateGUIDs Is Nothing AndAlso invoiceUpdateGUIDs.Count > 0 Then
                Dim condition As String = String.Format("ShopCustomerGUID='{0}' AND ShopArticleGUID='{1}' AND ShopInvoiceGUID IN ({2})", _
                                                        shopCustomerGUID, shopArticleGUID, HelpersObnorelPublic.Common.ArrayToString(invoiceUpdateGUIDs, ",", "'", "'"))
                ' Sorting by LicenseDate descending makes the first entry the most recently dated
                ' code among the listed invoices.
                Dim DT As DataTable = SQL2.SELECT_FROM_TABLE(db_LicenseCodes, "*", "LicenseDate", SQL2.OrderBY.DESC, condition, 0)
                Dim list_licenseCodes As List(Of AutoprovSharedLibs.Structures.LicenseCode) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCode)(DT)

                If list_licenseCodes.Count > 0 Then
                    result = list_licenseCodes(0)

                    ' For example, a code dated 1 March and an invoiceDate of 5 March store 5
                    ' March; an invoiceDate of 1 February leaves the code unchanged.
                    If invoiceDate > list_licenseCodes(0).LicenseDate Then
                        Dim paramValues As New List(Of SQL2.FieldValue)
                        paramValues.Add(New SQL2.FieldValue("LicenseDate", invoiceDate))

                        If SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", list_licenseCodes(0).GUID, False) Then
                            result.LicenseDate = invoiceDate
                        End If
                    End If
                End If
            Else
                Dim sql As New StringBuilder()

                sql.AppendFormat("SELECT * FROM {0}", db_LicenseCodes)
                sql.AppendFormat(" WHERE ShopCustomerGUID='{0}'", shopCustomerGUID)
                sql.AppendFormat(" AND ShopInvoiceGUID='{0}'", shopInvoiceGUID)
                sql.AppendFormat(" AND ShopArticleGUID='{0}'", shopArticleGUID)
                ' The oldest code is chosen, matching the row ClearRedondantLicenseCodes keeps.
                sql.Append(" ORDER BY CreatedDate ASC")
                sql.Append(" LIMIT 1")

                Dim DR_license As DataRow = SQL2.GetDataRow(sql.ToString())
                result = HelpersObnorelPublic.Data.DataRowToGeneric(Of AutoprovSharedLibs.Structures.LicenseCode)(DR_license)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the existing earliest-created code for the customer, invoice and article if it
        ''' already has a key. Otherwise it generates a key not yet in db_LicenseCodes and saves a
        ''' new non-trial code under a fixed CustomerGUID string. It then returns an object built
        ''' from the inputs, not one re-read from the table.
        ''' </summary>
        Public Shared Function CreateCustomerLicenseKey(shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, customerNumber As String, invoiceNumber As String, isActive As Boolean, _
                                                        brandIndex As Integer, schemeGUID As String, licenseDate As DateTime, validUntil As DateTime, quantity As Integer, _
                                                        firstname As String, lastname As String, company As String) As AutoprovSharedLibs.Structures.LicenseCode
            Dim licenseObj As New AutoprovLibs.v1.KeysLicense(0, "LICENSE_SEED_PLACEHOLDER", "", "", "")

            ' The factor is derived from the quantity with the test-key flag False, the same rule
            ' DecreaseLicenseCounter applies when it recomputes.
            Dim factor As Double = AutoprovSharedLibs.Helpers.GetFactor(False, quantity)

            Dim sql As New StringBuilder()

            sql.AppendFormat("SELECT * FROM {0}", db_LicenseCodes)
            sql.AppendFormat(" WHERE ShopCustomerGUID='{0}'", shopCustomerGUID)
            sql.AppendFormat(" AND ShopInvoiceGUID='{0}'", shopInvoiceGUID)
            sql.AppendFormat(" AND ShopArticleGUID='{0}'", shopArticleGUID)
            sql.Append(" ORDER BY CreatedDate ASC")
            sql.Append(" LIMIT 1")

            Dim DR_licenseData As DataRow = SQL2.GetDataRow(sql.ToString())
            Dim result As AutoprovSharedLibs.Structures.LicenseCode = HelpersObnorelPublic.Data.DataRowToGeneric(Of AutoprovSharedLibs.Structures.LicenseCode)(DR_licenseData)
            ' An existing row with an empty key is treated like no row, so a new code is created.
            If result Is Nothing OrElse result.LicenseKey = "" Then
                Dim newLicenseCode As String = ""

                ' Uniqueness is checked against the license codes table here, unlike
                ' RequestLicense, which checks the request table.
                While newLicenseCode = "" OrElse LicenseKeyExists(newLicenseCode)
                    newLicenseCode = licenseObj.GenerateLicenseKey(False, licenseDate, False)
                End While

                Dim licenseGUID As String = HelpersObnorelPublic.Common.NewGUID(32)
                ' The save result is not checked, so the returned object is built even if the row
                ' was not written.
                SaveLicenseCode(licenseGUID, "obnorel_client_shop", shopCustomerGUID, shopInvoiceGUID, shopArticleGUID, customerNumber, invoiceNumber, schemeGUID, brandIndex, newLicenseCode, quantity, factor, isActive, licenseDate, validUntil, False, _
                                firstname, lastname, company, "")
                ' RequestedOn is set to licenseDate in this object, while SaveLicenseCode stores
                ' the current time in the row.
                result = New AutoprovSharedLibs.Structures.LicenseCode() With {
                    .GUID = licenseGUID,
                    .SchemeGUID = schemeGUID,
                    .ShopCustomerGUID = shopCustomerGUID,
                    .ShopInvoiceGUID = shopInvoiceGUID,
                    .ShopArticleGUID = shopArticleGUID,
                    .RequestedOn = licenseDate,
                    .LicenseKey = newLicenseCode,
                    .LicenseCounter = quantity,
                    .LicenseDate = licenseDate,
                    .BrandID = brandIndex,
                    .Factor = factor,
                    .IsActive = isActive,
                    .IsTestKey = False,
                    .ValidUntil = validUntil
                }
            End If

            Return result
        End Function

        ''' <summary>
        ''' True when any license code row already uses this key.
        ''' </summary>
        Private Shared Function LicenseKeyExists(licenseKey As String) As Boolean
            Return SQL2.SELECT_COUNT_FROM_TABLE(db_LicenseCodes, String.Format("LicenseKey='{0}'", licenseKey)) > 0
        End Function

        ''' <summary>
        ''' Always sets LicenseCounter on every code matching the customer, invoice and article.
        ''' LicenseDate is written only for years after 1899, but ValidUntil for years after 1890.
        ''' So a ValidUntil of 1899-12-31 is written, resetting the end date, while a LicenseDate in
        ''' 1899 is skipped.
        ''' </summary>
        Public Shared Function UpdateCustomerLicenseCode(shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, newLicenseDate As Date, newValidUntil As Date, newQuantity As Integer) As Boolean
            Dim Q As New StringBuilder()

            Q.AppendFormat("UPDATE {0} SET", db_LicenseCodes)
            Q.AppendFormat(" LicenseCounter={0}", newQuantity)
            ' Nothing for a Date is 0001-01-01, so an unset date fails both checks and is left
            ' out.
            If newLicenseDate <> Nothing AndAlso newLicenseDate.Year > 1899 Then
                Q.AppendFormat(", LicenseDate='{0}'", HelpersObnorelPublic.Common.MySqlDate(newLicenseDate, True))
            End If
            If newValidUntil <> Nothing AndAlso newValidUntil.Year > 1890 Then
                Q.AppendFormat(", ValidUntil='{0}'", HelpersObnorelPublic.Common.MySqlDate(newValidUntil, True))
            End If
            Q.AppendFormat(" WHERE ShopCustomerGUID='{0}'", shopCustomerGUID)
            Q.AppendFormat(" AND ShopInvoiceGUID='{0}'", shopInvoiceGUID)
            Q.AppendFormat(" AND ShopArticleGUID='{0}'", shopArticleGUID)

            Return SQL2.ExecuteCommand(Q)
        End Function

        ''' <summary>
        ''' The join limits the result to phone IDs of a key that belongs to the given shop
        ''' customer; a key owned by another customer yields an empty list.
        ''' </summary>
        Public Shared Function GetCustomerLicenseKeysPhoneIDs(shopCustomerGUID As String, licenseKey As String) As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)
            Dim Q As New StringBuilder()

            Q.AppendFormat("SELECT PID.* FROM {0} AS PID, {1} AS LIC", db_LicenseCodesPhoneIds, db_LicenseCodes)
            Q.Append("      WHERE PID.LicenseKey=LIC.LicenseKey")
            Q.AppendFormat(" AND LIC.ShopCustomerGUID='{0}'", shopCustomerGUID)
            Q.AppendFormat(" AND LIC.LicenseKey='{0}'", licenseKey)

            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(SQL2.GetDataTable(Q))
        End Function

        ''' <summary>
        ''' Sets the phone ID row's status to Unregistered rather than deleting it; an empty GUID
        ''' returns False without running any command.
        ''' </summary>
        Public Shared Function UnregisterPhone(phoneIdGUID As String) As Boolean
            If phoneIdGUID = "" Then
                Return False
            End If

            Dim phoneStatusTo As Integer = HelpersAutoprov.Enums.PhoneStatus.Unregistered
            Dim sql As String = String.Format("UPDATE {0} SET PhoneStatus={1} WHERE GUID='{2}'", db_LicenseCodesPhoneIds, phoneStatusTo, phoneIdGUID)
            Return SQL2.ExecuteCommand(sql)
        End Function

        ''' <summary>
        ''' Writes a full license code row under theGUID. A missing validUntil becomes 1899-12-31,
        ''' RequestedOn is always the current time, and both flags are stored as 1 or 0.
        ''' </summary>
        Private Shared Function SaveLicenseCode(theGUID As String, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, _
                                                customerNumber As String, invoiceNumber As String, schemeGUID As String, brandID As Integer, licenseKey As String, licenseCounter As Integer, factor As Double, _
                                                isActive As Boolean, licenseDate As Date, validUntil As Date, isTrialKey As Boolean, _
                                                shopFirstname As String, shopLastname As String, shopCompany As String, shopCustomerNumber2 As String) As Boolean
            Dim paramValues As New List(Of SQL2.FieldValue)

            If validUntil = Nothing Then
                validUntil = New Date(1899, 12, 31)
            End If
            paramValues.Add(New SQL2.FieldValue("CustomerGUID", customerGUID))
            paramValues.Add(New SQL2.FieldValue("ShopCustomerGUID", shopCustomerGUID))
            paramValues.Add(New SQL2.FieldValue("ShopInvoiceGUID", shopInvoiceGUID))
            paramValues.Add(New SQL2.FieldValue("ShopArticleGUID", shopArticleGUID))
            paramValues.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
            paramValues.Add(New SQL2.FieldValue("InvoiceNumber", invoiceNumber))
            paramValues.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            paramValues.Add(New SQL2.FieldValue("BrandID", brandID))
            paramValues.Add(New SQL2.FieldValue("RequestedOn", Now()))
            paramValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            paramValues.Add(New SQL2.FieldValue("LicenseCounter", licenseCounter))
            paramValues.Add(New SQL2.FieldValue("Factor", factor))
            paramValues.Add(New SQL2.FieldValue("IsActive", IIf(isActive, 1, 0)))
            paramValues.Add(New SQL2.FieldValue("IsTestKey", IIf(isTrialKey, 1, 0)))
            paramValues.Add(New SQL2.FieldValue("LicenseDate", licenseDate))
            paramValues.Add(New SQL2.FieldValue("ValidUntil", validUntil))
            paramValues.Add(New SQL2.FieldValue("Firstname", shopFirstname))
            paramValues.Add(New SQL2.FieldValue("Lastname", shopLastname))
            paramValues.Add(New SQL2.FieldValue("Company", shopCompany))
            paramValues.Add(New SQL2.FieldValue("CustomerNumber2", shopCustomerNumber2))

            Return SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", theGUID, False)
        End Function


        ''' <summary>
        ''' Overwrites the shop references, numbers, counter, factor, activation, dates and names of
        ''' the code with LicenseGUID. SchemeGUID, BrandID and LicenseKey are not touched. The
        ''' response carrying the save result is serialized with the request's EncryptionKey.
        ''' </summary>
        Public Shared Function v2018_UpdateLicense(v2018data As AutoprovSharedLibs.Structures.Licensing.Request.v2018) As Byte()
            Dim paramValues As New List(Of SQL2.FieldValue)
            With paramValues
                .Add(New SQL2.FieldValue("ShopCustomerGUID", v2018data.ShopCustomerGUID))
                .Add(New SQL2.FieldValue("ShopInvoiceGUID", v2018data.ShopInvoiceGUID))
                .Add(New SQL2.FieldValue("ShopArticleGUID", v2018data.ShopArticleGUID))
                .Add(New SQL2.FieldValue("CustomerNumber", v2018data.CustomerNumber))
                .Add(New SQL2.FieldValue("InvoiceNumber", v2018data.InvoiceNumber))
                .Add(New SQL2.FieldValue("LicenseCounter", v2018data.LicenseCounter))
                .Add(New SQL2.FieldValue("Factor", v2018data.Factor))
                .Add(New SQL2.FieldValue("IsActive", IIf(v2018data.IsActive, 1, 0)))
                .Add(New SQL2.FieldValue("LicenseDate", v2018data.LicenseDate))
                .Add(New SQL2.FieldValue("ValidUntil", v2018data.ValidUntil))
                .Add(New SQL2.FieldValue("Firstname", v2018data.Firstname))
                .Add(New SQL2.FieldValue("Lastname", v2018data.Lastname))
                .Add(New SQL2.FieldValue("Company", v2018data.Company))
            End With
            Dim result As Boolean = SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", v2018data.LicenseGUID, False)

            Dim response As New AutoprovSharedLibs.Structures.Licensing.Response.v2018
            With response
                .ActionSuccessfull = result
            End With

            Return HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(response, True, v2018data.EncryptionKey)
        End Function

        ''' <summary>
        ''' Stores the counter and factor exactly as sent; the factor is not recomputed.
        ''' MergedQuantity echoes the request value, not a re-read row.
        ''' </summary>
        Public Shared Function v2018_ModifyQuantity(v2018data As AutoprovSharedLibs.Structures.Licensing.Request.v2018) As Byte()
            Dim paramValues As New List(Of SQL2.FieldValue)
            With paramValues
                .Add(New SQL2.FieldValue("LicenseCounter", v2018data.LicenseCounter))
                .Add(New SQL2.FieldValue("Factor", v2018data.Factor))
            End With
            Dim result As Boolean = SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", v2018data.LicenseGUID, False)

            Dim response As New AutoprovSharedLibs.Structures.Licensing.Response.v2018
            With response
                .ActionSuccessfull = result
                .MergedQuantity = v2018data.LicenseCounter
            End With

            Return HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(response, True, v2018data.EncryptionKey)
        End Function

        ''' <summary>
        ''' Sets both dates from the request; ModifiedDate echoes the requested LicenseDate whether
        ''' or not the save succeeded.
        ''' </summary>
        Public Shared Function v2018_ModifyLicenseDate(v2018data As AutoprovSharedLibs.Structures.Licensing.Request.v2018) As Byte()
            Dim paramValues As New List(Of SQL2.FieldValue)
            With paramValues
                .Add(New SQL2.FieldValue("LicenseDate", v2018data.LicenseDate))
                .Add(New SQL2.FieldValue("ValidUntil", v2018data.ValidUntil))
            End With
            Dim result As Boolean = SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", v2018data.LicenseGUID, False)

            Dim response As New AutoprovSharedLibs.Structures.Licensing.Response.v2018
            With response
                .ActionSuccessfull = result
                .ModifiedDate = v2018data.LicenseDate
            End With

            Return HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(response, True, v2018data.EncryptionKey)
        End Function

        ''' <summary>
        ''' Disables the other license first, setting it inactive with counter and factor 0. The
        ''' target is written only if that succeeded. The target then takes the counter, factor and
        ''' date sent in the request, so the merged total comes from the caller and is not summed
        ''' here.
        ''' </summary>
        Public Shared Function v2018_MergeLicenses(v2018data As AutoprovSharedLibs.Structures.Licensing.Request.v2018) As Byte()
            Dim Q As String = String.Format("UPDATE {0} SET IsActive=0, LicenseCounter=0, Factor=0 WHERE GUID='{1}'", db_LicenseCodes, v2018data.OtherLicenseGUID)
            Dim result As Boolean = SQL2.ExecuteCommand(Q)
            If result Then
                Dim paramValues As New List(Of SQL2.FieldValue)
                With paramValues
                    .Add(New SQL2.FieldValue("LicenseCounter", v2018data.LicenseCounter))
                    .Add(New SQL2.FieldValue("Factor", v2018data.Factor))
                    .Add(New SQL2.FieldValue("LicenseDate", v2018data.LicenseDate))
                End With
                result = SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", v2018data.LicenseGUID, False)
            End If

            Dim response As New AutoprovSharedLibs.Structures.Licensing.Response.v2018
            With response
                .ActionSuccessfull = result
                .MergedQuantity = v2018data.LicenseCounter
                .ModifiedDate = v2018data.LicenseDate
            End With

            Return HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(response, True, v2018data.EncryptionKey)
        End Function

        ''' <summary>
        ''' Changes only IsActive; ActivationSet echoes the requested value even when the save
        ''' fails.
        ''' </summary>
        Public Shared Function v2018_SetLicenseActivation(v2018data As AutoprovSharedLibs.Structures.Licensing.Request.v2018) As Byte()
            Dim paramValues As New List(Of SQL2.FieldValue)
            With paramValues
                .Add(New SQL2.FieldValue("IsActive", IIf(v2018data.IsActive, 1, 0)))
            End With
            Dim result As Boolean = SQL2.SaveRow(db_LicenseCodes, paramValues, "GUID", v2018data.LicenseGUID, False)

            Dim response As New AutoprovSharedLibs.Structures.Licensing.Response.v2018
            With response
                .ActionSuccessfull = result
                .ActivationSet = v2018data.IsActive
            End With

            Return HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(response, True, v2018data.EncryptionKey)
        End Function

        ''' <summary>
        ''' Phone IDs and logs are deleted before the code row because their subqueries look up the
        ''' LicenseKey from that row. Deleting the code first would leave them matching nothing.
        ''' </summary>
        Public Shared Function v2018_RemoveLicense(v2018data As AutoprovSharedLibs.Structures.Licensing.Request.v2018) As Byte()
            Dim sql As New Text.StringBuilder()

            sql.AppendFormat("DELETE FROM {0} WHERE LicenseKey = (SELECT LicenseKey FROM {1} WHERE GUID='{2}');", db_LicenseCodesPhoneIds, db_LicenseCodes, v2018data.LicenseGUID)
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM {0} WHERE LicenseKey = (SELECT LicenseKey FROM {1} WHERE GUID='{2}');", db_LicenseCodesLogs, db_LicenseCodes, v2018data.LicenseGUID)
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM {0} WHERE GUID='{1}'", db_LicenseCodes, v2018data.LicenseGUID)

            Dim result As Boolean = SQL2.ExecuteCommand(sql)

            Dim response As New AutoprovSharedLibs.Structures.Licensing.Response.v2018
            With response
                .ActionSuccessfull = result
            End With

            Return HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(response, True, v2018data.EncryptionKey)
        End Function

    End Class
End Class

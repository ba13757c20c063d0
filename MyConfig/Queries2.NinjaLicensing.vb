Imports System.Text
Imports HelpersAutoprov
Imports AutoprovConsts
Imports AutoprovDB = HelpersAutoprov.DB
Imports HelpersObnorelPublic

Partial Public Class Queries2
    Partial Public Class NinjaLicensing

        ''' <summary>
        ''' The table names are resolved once, on first use of the class, and shared by every method
        ''' below. The codes table holds the license rows, and the phone, log and error-log tables
        ''' point back to them through the LicenseKey column.
        ''' </summary>
        Private Shared dbTableCodes As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes)
        Private Shared dbTablePhoneIds As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_phoneids)
        Private Shared dbTableLogs As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_logs)
        Private Shared dbTableErrorLogs As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_errorlogs)

        ''' <summary>
        ''' Inserts one license row under a fresh GUID from NewGUID(32) and returns what SaveRow
        ''' reports. New rows always start with IsActive=1, and IsTestKey is stored as 1 or 0 rather
        ''' than as a Boolean. No duplicate check is made here; FoundLicenseKey and
        ''' HasAlreadyRequested are the lookups in this class for that.
        ''' </summary>
        Public Shared Function SaveLicense(useInternRequest As Boolean, customerGUID As String, shopCustomerGUID As String, _
                                           shopInvoiceGUID As String, shopArticleGUID As String, _
                                           invoiceNumber As String, customerNumber As String, schemeGUID As String, brandID As Integer, requestedOn As DateTime, _
                                           licenseKey As String, licenseCounter As Integer, factor As Integer, isTestKey As Boolean, _
                                           licenseDate As DateTime, validUntil As DateTime, _
                                           firstname As String, lastname As String, company As String) As Boolean
            Dim paramValues As New ArrayList()

            ' The four shop and customer GUID columns are written only for internal requests;
            ' otherwise they are left out of the insert entirely.
            If useInternRequest Then
                paramValues.Add(New SQL2.FieldValue("CustomerGUID", customerGUID))
                paramValues.Add(New SQL2.FieldValue("ShopCustomerGUID", shopCustomerGUID))
                paramValues.Add(New SQL2.FieldValue("ShopInvoiceGUID", shopInvoiceGUID))
                paramValues.Add(New SQL2.FieldValue("ShopArticleGUID", shopArticleGUID))
            End If
            paramValues.Add(New SQL2.FieldValue("CustomerNumber", customerNumber))
            paramValues.Add(New SQL2.FieldValue("InvoiceNumber", invoiceNumber))
            paramValues.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            paramValues.Add(New SQL2.FieldValue("BrandID", brandID))
            paramValues.Add(New SQL2.FieldValue("RequestedOn", requestedOn))
            paramValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            paramValues.Add(New SQL2.FieldValue("LicenseCounter", licenseCounter))
            paramValues.Add(New SQL2.FieldValue("Factor", factor))
            paramValues.Add(New SQL2.FieldValue("IsActive", 1))
            paramValues.Add(New SQL2.FieldValue("IsTestKey", IIf(isTestKey, 1, 0)))
            paramValues.Add(New SQL2.FieldValue("LicenseDate", licenseDate))
            paramValues.Add(New SQL2.FieldValue("ValidUntil", validUntil))
            paramValues.Add(New SQL2.FieldValue("Firstname", firstname))
            paramValues.Add(New SQL2.FieldValue("Lastname", lastname))
            paramValues.Add(New SQL2.FieldValue("Company", company))

            Return SQL2.SaveRow(dbTableCodes, paramValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), False)
        End Function

        ''' <summary>
        ''' Simple holder pairing one phone id with its status, with both values set together in the
        ''' constructor.
        ''' </summary>
        Public Class LicensePhone
            Public PhoneID As String
            Public PhoneStatus As HelpersAutoprov.Enums.PhoneStatus

            Public Sub New(_phoneId As String, _phoneStatus As HelpersAutoprov.Enums.PhoneStatus)
                PhoneID = _phoneId
                PhoneStatus = _phoneStatus
            End Sub
        End Class
        ''' <summary>
        ''' Inserts one phone-to-license link row under a fresh GUID. The status is taken as a plain
        ''' Integer, so the caller must pass the same numeric codes that the status checks in this
        ''' class compare against.
        ''' </summary>
        Public Shared Function SaveLicensePhoneId___(licenseKey As String, phoneId As String, phoneStatus As Integer, createdDate As DateTime) As Boolean
            Dim paramValues As New ArrayList()

            paramValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            paramValues.Add(New SQL2.FieldValue("PhoneId", phoneId))
            paramValues.Add(New SQL2.FieldValue("PhoneStatus", phoneStatus))
            paramValues.Add(New SQL2.FieldValue("CreatedDate", createdDate))

            Return SQL2.SaveRow(dbTablePhoneIds, paramValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), False)
        End Function

        ''' <summary>
        ''' Overwrites the allowed phone count for every row carrying this key and stamps
        ''' ChangedDate with the current local time formatted by MySqlDate. Existing phone rows are
        ''' not touched.
        ''' </summary>
        Public Shared Function UpdateLicense(licenseKey As String, licenseCounter As Integer) As Boolean
            Dim sql As New StringBuilder()
            sql.AppendFormat("UPDATE {0} SET", dbTableCodes)
            sql.AppendFormat(" LicenseCounter={0},", licenseCounter)
            sql.AppendFormat(" ChangedDate='{0}'", HelpersObnorelPublic.Common.MySqlDate(Now(), True))
            sql.AppendFormat(" WHERE LicenseKey='{0}'", licenseKey)
            Return SQL2.ExecuteCommand(sql)
        End Function

        ''' <summary>
        ''' The phone and log rows are deleted only after the delete on the license table reports
        ''' success. Their own results are ignored, so the return value reflects the main delete
        ''' alone. Error-log rows for the key are left in place.
        ''' </summary>
        Public Shared Function RemoveLicense(licenseKey As String) As Boolean
            Dim result As Boolean = False

            result = SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE LicenseKey='{1}'", dbTableCodes, licenseKey))
            If result Then
                SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE LicenseKey='{1}'", dbTablePhoneIds, licenseKey))
                SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE LicenseKey='{1}'", dbTableLogs, licenseKey))
            End If

            Return result
        End Function

        ''' <summary>
        ''' True when at least one license row has exactly this key.
        ''' </summary>
        Public Shared Function FoundLicenseKey(licenseKey As String) As Boolean
            Dim condition As String = String.Format("LicenseKey='{0}'", licenseKey)
            Return SQL2.SELECT_COUNT_FROM_TABLE(dbTableCodes, condition) > 0
        End Function

        ''' <summary>
        ''' A request counts as a repeat only when invoice number, customer number and scheme all
        ''' match on the same row; a match on any one of them alone is not enough.
        ''' </summary>
        Public Shared Function HasAlreadyRequested(invoiceNumber As String, customerNumber As String, schemeGUID As String) As Boolean
            Dim condition As String = String.Format("InvoiceNumber='{0}' AND CustomerNumber='{1}' AND SchemeGUID='{2}'", invoiceNumber, customerNumber, schemeGUID)
            Return SQL2.SELECT_COUNT_FROM_TABLE(dbTableCodes, condition) > 0
        End Function

        ''' <summary>
        ''' Decides whether the phone identified by licid may use the license and, where a seat is
        ''' free, registers it through RegPhone. The checks run in order: the key must exist, then
        ''' it must be active, then the phone's existing entry, if any, decides the outcome. The
        ''' response always carries the chosen LicenseStatus plus the key's data and the number of
        ''' status-0 phones.
        ''' </summary>
        Public Shared Function ActivatePreparingLicense(licenseKey As String, licid As String, previousLicid As String) As AutoprovLibs.v2.Structures.API_Licensing.ResponseObjects.ActivatePreparingLicense
            Dim result As New AutoprovLibs.v2.Structures.API_Licensing.ResponseObjects.ActivatePreparingLicense()

            Try
                Dim licenseObjHelper As New AutoprovLibs.v1.KeysLicense.Autoprovisioning()
                ' GetJugglerKey loads the key together with its phone list. A key that comes back
                ' empty, or different from the one requested, is treated as not found.
                Dim lic As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = licenseObjHelper.GetJugglerKey(licenseKey, licid, "", previousLicid)
                ' The -1 survives only when no branch below assigns a status, for example when an
                ' existing phone entry has a status other than 0, 1 or 2.
                Dim licenseStatus As AutoprovLibs.v2.Enums.LicenseStatus = -1

                If lic.LicenseKey = "" Or Not lic.LicenseKey = licenseKey Then
                    licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Not_found_in_database
                Else
                    If Not lic.IsActive Then
                        licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Licence_deactivated
                    Else
                        ' Looks for an existing entry for this licid. Status 0 is reported as
                        ' registered without further work, status 1 may register again if a seat
                        ' is free, and status 2 is reported as disassociated with no change.
                        Dim DBphoneStatus As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = lic.PhoneIDs.Find( _
                                    Function(x) x.PhoneId = licid)
                        If DBphoneStatus Is Nothing Then
                            ' Only status-0 phones occupy seats. With LicenseCounter 3 and two
                            ' status-0 phones, 2 < 3, so the phone is registered; with three
                            ' status-0 phones the result is Licence_counter_exaust.
                            If lic.PhoneIDs.FindAll( _
                                    Function(x) x.PhoneStatus = 0).Count < lic.LicenseCounter Then
                                If licenseObjHelper.RegPhone(lic, licid) Then
                                    ' The entry is appended to the in-memory list so that
                                    ' RegisteredItems, computed below, already counts the phone
                                    ' just registered.
                                    lic.PhoneIDs.Add(New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID() With {
                                                              .LicenseKey = licenseKey,
                                                              .PhoneId = licid,
                                                              .PhoneStatus = 0
                                                              })

                                    licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Phone_registered
                                Else
                                    licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Registration_failed
                                End If
                            Else
                                licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Licence_counter_exaust
                            End If
                        Else
                            If DBphoneStatus.PhoneStatus = 0 Then
                                licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Phone_registered
                            ElseIf DBphoneStatus.PhoneStatus = 1 Then
                                ' This is the same seat check as for an unknown phone, so a phone
                                ' whose entry has status 1 has to find a free seat again.
                                If lic.PhoneIDs.FindAll( _
                                        Function(x) x.PhoneStatus = 0).Count < lic.LicenseCounter Then
                                    If licenseObjHelper.RegPhone(lic, licid) Then
                                        ' After this the list holds both the old status-1 entry
                                        ' and a new status-0 entry for the same licid. Only the
                                        ' status-0 one is counted in RegisteredItems.
                                        lic.PhoneIDs.Add(New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID() With {
                                                              .LicenseKey = licenseKey,
                                                              .PhoneId = licid,
                                                              .PhoneStatus = 0
                                                              })

                                        licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Phone_registered
                                    Else
                                        licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Registration_failed
                                    End If
                                Else
                                    licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Licence_counter_exaust
                                End If
                            ElseIf DBphoneStatus.PhoneStatus = 2 Then
                                licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Phone_disassociated
                            End If
                        End If
                    End If
                End If

                ' These fields are filled from the loaded key even when the status is not found or
                ' deactivated. Registered is true only for Phone_registered, which also covers a
                ' phone that was already registered.
                With result
                    .LicenseKey = licenseKey
                    .LicenseDate = lic.LicenseDate
                    .CustomerNumber = lic.CustomerNumber
                    .SchemeGUID = lic.SchemeGUID
                    .LICID = licid
                    .LicenseStatus = licenseStatus
                    .LicenseCount = lic.LicenseCounter
                    .Registered = (licenseStatus = AutoprovLibs.v2.Enums.LicenseStatus.Phone_registered)
                    .RegisteredItems = lic.PhoneIDs.FindAll( _
                                        Function(x) x.PhoneStatus = 0).Count
                End With
            Catch ex As Exception
                ' On any exception, the messages of the whole InnerException chain are logged,
                ' each on its own line. The result is then returned as it stood, which means
                ' default fields if the failure happened before the With block.
                Dim msg As New Text.StringBuilder()

                While Not ex Is Nothing
                    msg.AppendLine()
                    msg.Append(ex.Message)

                    ex = ex.InnerException
                End While

                HelpersAutoprov.Log.Licensing(msg.ToString(), "")
            End Try

            Return result
        End Function


        ''' <summary>
        ''' This works as a pair with DeactivateLicense. Only the IsActive flag of every row with
        ''' this key changes, and the phone rows are left as they are.
        ''' </summary>
        Public Shared Function ActivateLicense(licenseKey As String) As Boolean
            Dim sql As String = String.Format("UPDATE {0} SET IsActive=1 WHERE LicenseKey='{1}'", dbTableCodes, licenseKey)
            Return SQL2.ExecuteCommand(sql)
        End Function

        Public Shared Function DeactivateLicense(licenseKey As String) As Boolean
            Dim sql As String = String.Format("UPDATE {0} SET IsActive=0 WHERE LicenseKey='{1}'", dbTableCodes, licenseKey)
            Return SQL2.ExecuteCommand(sql)
        End Function

        ''' <summary>
        ''' Moves only this key's phones that are in the Active status to Unregistered; rows in any
        ''' other status stay untouched. The method returns whatever ExecuteCommand reports, not a
        ''' count of rows changed.
        ''' </summary>
        Public Shared Function UnregisterPhones(licenseKey As String) As Boolean
            Dim phoneStatusFrom As Integer = HelpersAutoprov.Enums.PhoneStatus.Active
            Dim phoneStatusTo As Integer = HelpersAutoprov.Enums.PhoneStatus.Unregistered
            Dim sql As String
            Dim result As Boolean

            sql = String.Format("UPDATE {0} SET PhoneStatus={1} WHERE LicenseKey='{2}' AND PhoneStatus={3}", dbTablePhoneIds, phoneStatusTo, licenseKey, phoneStatusFrom)
            result = SQL2.ExecuteCommand(sql)

            Return result
        End Function

        ''' <summary>
        ''' Works in two steps for one phone. First the phone row's GUID is looked up and passed,
        ''' together with licid_left and licid, to Queries.Licensing.UpdatePhoneID. Then rows
        ''' matching the original licenseKey and licid condition are set to Unregistered. Only the
        ''' second step's result is returned.
        ''' </summary>
        Public Shared Function UnregisterPhone(licenseKey As String, licid As String, licid_left As String) As Boolean
            Dim condition As String = String.Format("LicenseKey='{0}' AND PhoneId='{1}'", licenseKey, licid)
            Dim GUID As String = SQL2.SELECT_SCALAR_FROM_TABLE(dbTablePhoneIds, "GUID", condition, GetType(String))
            HelpersAutoprov.Queries.Licensing.UpdatePhoneID(GUID, licenseKey, licid_left, licid)

            Dim phoneStatusTo As Integer = HelpersAutoprov.Enums.PhoneStatus.Unregistered
            Dim sql As String = String.Format("UPDATE {0} SET PhoneStatus={1} WHERE {2}", dbTablePhoneIds, phoneStatusTo, condition)
            Return SQL2.ExecuteCommand(sql)
        End Function

        ''' <summary>
        ''' Replaces oldPhoneId with newPhoneId in every phone row that carries it, whatever its
        ''' license key. The phone status is not changed.
        ''' </summary>
        Public Shared Function UnregisterOldPhone(schemeGUID As String, oldPhoneId As String, newPhoneId As String) As Boolean
            Dim sql As New Text.StringBuilder()
            Dim result As Boolean

            sql.AppendFormat("UPDATE {0}", dbTablePhoneIds)
            sql.AppendFormat(" SET PhoneId='{0}'", newPhoneId)
            sql.AppendFormat(" WHERE PhoneId='{0}'", oldPhoneId)

            result = SQL2.ExecuteCommand(sql.ToString())

            Return result
        End Function

        ''' <summary>
        ''' Each call appends one history row under a fresh GUID. The reason is stored twice: as its
        ''' number in Reason, and in ReasonString as the enum value itself, handed to SaveRow
        ''' unconverted.
        ''' </summary>
        Public Shared Function AddLicenseLog(licenseKey As String, phoneId As String, softwareVersion As String, phoneStatus As HelpersAutoprov.Enums.PhoneStatus, reason As HelpersAutoprov.Enums.RegUnregReason) As Boolean
            Dim paramValues As New ArrayList()

            paramValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            paramValues.Add(New SQL2.FieldValue("PhoneId", phoneId))
            paramValues.Add(New SQL2.FieldValue("SoftwareVersion", softwareVersion))
            paramValues.Add(New SQL2.FieldValue("PhoneStatus", CInt(phoneStatus)))
            'phoneStatus = 0: UnregisterPhone, oldLicid > "" And newLicid > "": UnregReason.ChangedLicid
            '3: RegisterPhone, oldLicid > "" And newLicid > "": RegReason.ReplaceOldLicid
            paramValues.Add(New SQL2.FieldValue("Reason", CInt(reason)))
            '4:  UnregisterPhone, oldLicid > "" And newLicid = "": UnregReason.UnpairedLicid->true
            '12: RegisterPhone, oldLicid = "" And newLicid > "": RegReason.NewLicid
            paramValues.Add(New SQL2.FieldValue("ReasonString", reason))

            Return SQL2.SaveRow(dbTableLogs, paramValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), False)
        End Function

        ''' <summary>
        ''' Appends one audit row per validation check. Boolean members are stored as 1 or 0, and
        ''' status members are passed through as they are. If SaveRow throws, the exception is
        ''' swallowed and True is returned; a False returned by SaveRow without throwing is passed
        ''' back to the caller.
        ''' </summary>
        Public Shared Function SetCheckYoda(licenseCheckYoda As AutoprovLibs.v2017.Structures.LicenseCheckYoda) As Boolean
            Dim paramValues As New ArrayList()

            paramValues.Add(New SQL2.FieldValue("SchemeGUID", licenseCheckYoda.SchemeGUID))
            paramValues.Add(New SQL2.FieldValue("LicenseKey", licenseCheckYoda.LicenseKey))
            paramValues.Add(New SQL2.FieldValue("LICID", licenseCheckYoda.LICID))
            paramValues.Add(New SQL2.FieldValue("PreviousLICID", licenseCheckYoda.PreviousLICID))
            ' il valore verrà impostato a true quando sarà stato creato e verificato un device autorizzato
            paramValues.Add(New SQL2.FieldValue("ValidationDone", IIf(licenseCheckYoda.ValidationDone, 1, 0)))
            paramValues.Add(New SQL2.FieldValue("PhoneStatus", licenseCheckYoda.PhoneStatus))
            ' valori di tipo LicenseStatus
            paramValues.Add(New SQL2.FieldValue("ValidateStatus", licenseCheckYoda.ValidateStatus))
            paramValues.Add(New SQL2.FieldValue("UnregReason", licenseCheckYoda.UnregReason))
            paramValues.Add(New SQL2.FieldValue("StrDecrypted", IIf(licenseCheckYoda.StrDecrypted, 1, 0)))
            paramValues.Add(New SQL2.FieldValue("VersionID", licenseCheckYoda.VersionID))
            paramValues.Add(New SQL2.FieldValue("LocalIP", licenseCheckYoda.LocalIP))
            paramValues.Add(New SQL2.FieldValue("WinUser", licenseCheckYoda.WinUser))
            paramValues.Add(New SQL2.FieldValue("User", licenseCheckYoda.User))

            Try
                ' The table name is resolved here, inside the Try, rather than as a shared field,
                ' so a failure while resolving it is caught as well.
                Dim dbTable As String = AutoprovDB.GetTableName(dbTables.ninja_keys_license_codes_yodalogs)
                Return SQL2.SaveRow(dbTable, paramValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), False)
            Catch ex As Exception
                ' errore di salvataggio
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Stores the version, LocalIP and WinUser values last reported for one phone of a license,
        ''' together with a timestamp from MySqlNow. Only the row matching both the key and the
        ''' phone id is updated.
        ''' </summary>
        Public Shared Function UpdateSoftwareVersion(licenseKey As String, phoneId As String, softwareVersion As String, localIP As String, winUser As String) As Boolean
            Dim sql As New Text.StringBuilder()
            sql.AppendFormat("UPDATE {0}", dbTablePhoneIds)
            sql.AppendFormat(" SET SoftwareVersion='{0}'", softwareVersion)
            sql.AppendFormat(", LocalIP='{0}'", localIP)
            sql.AppendFormat(", WinUser='{0}'", winUser)
            sql.AppendFormat(", LastVersionUpdate='{0}'", HelpersObnorelPublic.Common.MySqlNow())
            sql.AppendFormat(" WHERE LicenseKey='{0}'", licenseKey)
            sql.AppendFormat(" AND PhoneId='{0}'", phoneId)
            Return SQL2.ExecuteCommand(sql)
        End Function

        ''' <summary>
        ''' Writes one error-log row per call. The phone id is stored both as given and as its MD5
        ''' hash from the helper. The error is stored as its number and as its enum name with
        ''' underscores turned into spaces, so a member named A_B is saved as "A B".
        ''' </summary>
        Public Shared Function AddLicenseErrorLog(errorType As HelpersAutoprov.Enums.ResponseStatus, schemeGUID As String, _
                                                  CustomerNumber As String, licenseKey As String, phoneId As String, brandId As Integer) As Boolean
            Dim paramValues As New ArrayList()

            paramValues.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            paramValues.Add(New SQL2.FieldValue("CustomerNumber", CustomerNumber))
            paramValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            paramValues.Add(New SQL2.FieldValue("PhoneId", phoneId))
            paramValues.Add(New SQL2.FieldValue("MD5", HelpersObnorelPublic.Crypt.MD5.MD5Hash(phoneId)))
            paramValues.Add(New SQL2.FieldValue("BrandID", brandId))
            paramValues.Add(New SQL2.FieldValue("ErrorType", CInt(errorType)))
            paramValues.Add(New SQL2.FieldValue("ErrorString", Replace(System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), errorType), "_", " ")))

            Return SQL2.SaveRow(dbTableErrorLogs, paramValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), False)
        End Function

    End Class

    Partial Public Class NinjaLicensing_20150408

    End Class
End Class

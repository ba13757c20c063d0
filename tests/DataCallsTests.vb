''' <summary>
''' Integration tests that drive the data layer against a live database. Each test seeds rows with
''' Exec and fresh ids from NewId, calls one MyConfig.Queries2 routine, then reads the tables back
''' with Rows to check what was written. The tests cover export and re-import of a scheme through a
''' key-protected serialized dataset, shop licence requests and counter decrements, phone activation
''' statuses, and account import with PC info and credentials. Each test uses its own GUIDs, so
''' tests share tables but touch only their own rows.
''' </summary>
Public Class DataCallsTests
    ''' <summary>
    ''' Key given to SerializeDataset when the tests build the payloads that ImportData reads.
    ''' </summary>
    Private Const DatasetKey As String = "DATASET_KEY_PLACEHOLDER"

    <Fact>
    Public Sub ExportedSchemeIsReadBackByImportData()
        ' The apostrophes in the phone id, and later in the file name, check that values survive
        ' quoting along the whole export and import path.
        Dim sch = NewScheme("\A\B=1"), grp = NewId(), acc = NewId(), phoneId = "Anna's phone " & sch
        Exec("UPDATE ninja_schemes SET phoneId=? WHERE GUID=?", phoneId, sch)
        Exec("INSERT INTO ninja_groups (GUID, SchemeGUID) VALUES (?, ?)", grp, sch)
        Exec("INSERT INTO ninja_accounts (GUID, SchemeGUID, GroupGUID, IntUsername) VALUES (?, ?, ?, 'iu')", acc, sch, grp)
        Exec("INSERT INTO ninja_accountcredentials (AccountGUID, Username) VALUES (?, 'u1')", acc)
        Exec("INSERT INTO ninja_files (GUID, SchemeGUID, FileName, FileBytes) VALUES (?, ?, 'Anna''s.bin', ?)", NewId(), sch, New Byte() {1, 2, 255})
        Dim DS As DataSet = Nothing
        MyConfig.Queries2.ImportExport.ExportSchemes(DS, sch)
        Dim data = HelpersObnorelPublic.Data.SerializeDataset(DS, True, DatasetKey)
        ' Deleting the scheme's rows from every table before the import means the later reads can
        ' only succeed if the rows came back from the payload.
        For Each target In {"ninja_schemes WHERE GUID=?", "ninja_params WHERE SchemeGUID=?", "ninja_files WHERE SchemeGUID=?", "ninja_groups WHERE SchemeGUID=?", "ninja_accounts WHERE SchemeGUID=?"}
            Exec("DELETE FROM " & target, sch)
        Next
        Exec("DELETE FROM ninja_accountcredentials WHERE AccountGUID=?", acc)

        Dim tables, rowCount, errors As Integer
        Assert.True(MyConfig.Queries2.ImportExport.ImportData(data, False, tables, rowCount, errors))
        ' Six tables with six rows: one each for the scheme, its params, file, group, account and
        ' account credential.
        Assert.Equal({6, 6}, {tables, rowCount})
        Assert.Equal(phoneId, Rows("SELECT phoneId FROM ninja_schemes WHERE GUID=?", sch).Rows(0)(0))
        ' The file is read back through the phoneId join in Queries2.TEMP.GetFile as well as
        ' directly below.
        Assert.Equal(New Byte() {1, 2, 255}, MyConfig.Queries2.TEMP.GetFile(phoneId, "Anna's.bin"))
        Assert.Equal("\A\B=1", Rows("SELECT params FROM ninja_params WHERE SchemeGUID=?", sch).Rows(0)(0))
        Assert.Equal(New Byte() {1, 2, 255}, Rows("SELECT FileBytes FROM ninja_files WHERE SchemeGUID=?", sch).Rows(0)(0))
        Assert.Equal("iu", Rows("SELECT IntUsername FROM ninja_accounts WHERE GUID=? AND GroupGUID=?", acc, grp).Rows(0)(0))
        Assert.Equal("u1", Rows("SELECT Username FROM ninja_accountcredentials WHERE AccountGUID=?", acc).Rows(0)(0))

        ' A table the database lacks: its single row cannot be saved, so the import reports no
        ' tables, no rows and one error.
        Dim unsaved As New DataSet()
        unsaved.Tables.Add("no_such_table").Columns.Add("GUID")
        unsaved.Tables(0).Rows.Add(NewId())
        MyConfig.Queries2.ImportExport.ImportData(HelpersObnorelPublic.Data.SerializeDataset(unsaved, True, DatasetKey), False, tables, rowCount, errors)
        Assert.Equal({0, 0, 1}, {tables, rowCount, errors})
    End Sub

    <Fact>
    Public Sub RequestLicenseRefusesBadBrandQuantityAndCustomer_ElseGivesAKey()
        Dim cust = NewId(), sch = NewId()
        Exec("INSERT INTO ninja_keys_license_request_customers (GUID, IsActive) VALUES (?, 1)", cust)
        ' Each failed check returns its own code. Brand 0 gives 1021 and quantity 0 gives 1022,
        ' both with a known active customer; an unknown customer gives 1031.
        Assert.Equal("ERROR;1021;BrandID", RequestLicense(cust, sch, 0, 1))
        Assert.Equal("ERROR;1022;Quantity", RequestLicense(cust, sch, 1, 0))
        Assert.Equal("ERROR;1031;Customer_not_found", RequestLicense(NewId(), sch, 1, 1))
        ' A granted request returns a 20-character key, stored with the requested quantity 4 and
        ' logged in the history table with RequestType 1.
        Dim key = RequestLicense(cust, sch, 1, 4)
        Assert.Equal(20, key.Length)
        Assert.Equal(4, Rows("SELECT Quantity FROM ninja_keys_license_request_license WHERE CustomerGUID=? AND LicenseKey=?", cust, key).Rows(0)(0))
        Assert.Equal(1, Rows("SELECT RequestType FROM ninja_keys_license_request_license_h WHERE CustomerGUID=? AND LicenseKey=?", cust, key).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DecreaseLicenseCounterStopsAtZero()
        Dim shop = NewId(), key = NewId()
        Exec("INSERT INTO ninja_keys_license_codes (GUID, ShopCustomerGUID, ShopInvoiceGUID, ShopArticleGUID, LicenseKey, LicenseCounter, Factor) VALUES (?, ?, 'i', 'a', ?, 3, 3)", NewId(), shop, key)
        ' Taking 5 from a counter of 3 still reports success, but the counter and factor stop at 0
        ' and do not go negative.
        Assert.True(MyConfig.Queries2.ShopLicenses.DecreaseLicenseCounter("", shop, "i", "a", 5))
        Assert.Equal({0, 0.0}, Rows("SELECT LicenseCounter, Factor FROM ninja_keys_license_codes WHERE LicenseKey=?", key).Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ActivatePreparingLicenseStatuses()
        Dim key = NewId()
        ' A counter of 1 leaves room for one phone; the phone "gone" is seeded with PhoneStatus 2.
        Exec("INSERT INTO ninja_keys_license_codes (GUID, LicenseKey, LicenseCounter, IsActive) VALUES (?, ?, 1, 1)", NewId(), key)
        Exec("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId, PhoneStatus) VALUES (?, ?, 'gone', 2)", NewId(), key)
        ' The first new phone registers with PhoneStatus 0. A second new phone finds the counter
        ' used up, and the phone with status 2 is reported as disassociated. After
        ' DeactivateLicense, even the registered phone gets the deactivated status.
        Assert.Equal(AutoprovLibs.v2.Enums.LicenseStatus.Phone_registered, MyConfig.Queries2.NinjaLicensing.ActivatePreparingLicense(key, "p1", "").LicenseStatus)
        Assert.Equal(0, Rows("SELECT PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE LicenseKey=? AND PhoneId='p1'", key).Rows(0)(0))
        Assert.Equal(AutoprovLibs.v2.Enums.LicenseStatus.Licence_counter_exaust, MyConfig.Queries2.NinjaLicensing.ActivatePreparingLicense(key, "p2", "").LicenseStatus)
        Assert.Equal(AutoprovLibs.v2.Enums.LicenseStatus.Phone_disassociated, MyConfig.Queries2.NinjaLicensing.ActivatePreparingLicense(key, "gone", "").LicenseStatus)
        MyConfig.Queries2.NinjaLicensing.DeactivateLicense(key)
        Assert.Equal(AutoprovLibs.v2.Enums.LicenseStatus.Licence_deactivated, MyConfig.Queries2.NinjaLicensing.ActivatePreparingLicense(key, "p1", "").LicenseStatus)
    End Sub

    <Fact>
    Public Sub ImportAccountsWithPcInfoAndCredentials()
        Dim sch = NewId(), grp = NewId()
        Dim DS As New DataSet()
        Dim accounts = DS.Tables.Add("Accounts"), pcInfo = DS.Tables.Add("PcInfo"), credentials = DS.Tables.Add("Credentials")
        For Each c In {"ID", "Active", "Description", "IntUsername", "IntPassword", "CostUnit"} : accounts.Columns.Add(c) : Next
        For Each c In {"ID", "Type", "Value"} : pcInfo.Columns.Add(c) : Next
        For Each c In {"ID", "CredentialsIndex", "DisplayName", "Username", "AuthUsername", "Password"} : credentials.Columns.Add(c) : Next
        ' Accounts are linked to PcInfo and Credentials by the shared ID column through these two
        ' relations.
        DS.Relations.Add("Account_PcInfo", accounts.Columns("ID"), pcInfo.Columns("ID"))
        DS.Relations.Add("Account_Credentials", accounts.Columns("ID"), credentials.Columns("ID"))
        accounts.Rows.Add("1", "1", "first", "iu1", "ip1", "cu1")
        accounts.Rows.Add("2", "0", "second", "iu2", "ip2", "cu2")
        pcInfo.Rows.Add("1", "1", "winuser")
        credentials.Rows.Add("1", "1", "d1", "u1", "a1", "p1")
        ' A CredentialsIndex of "x" is stored as 0, as the second expected row shows.
        credentials.Rows.Add("1", "x", "d2", "u2", "a2", "p2")
        Dim inserts As Integer
        Assert.True(MyConfig.Queries2.ImportAccounts.ImportAccounts(inserts, sch, grp, accounts, pcInfo, credentials))
        ' Two accounts are inserted. The Active text "0" gives active False, and with no child
        ' rows the second account gets an empty PcInfo and nulls from the left join.
        Assert.Equal(2, inserts)
        Dim rowsNow = Rows("SELECT a.Description, a.active, a.PcInfo, c.CredentialsIndex, c.Username FROM ninja_accounts a LEFT JOIN ninja_accountcredentials c ON c.AccountGUID=a.GUID WHERE a.GroupGUID=? AND a.SchemeGUID=? ORDER BY a.Description, c.Username", grp, sch)
        ' PcInfo is stored as Type:Value, here "1:winuser".
        Assert.Equal({"first", True, "1:winuser", 1, "u1"}, rowsNow.Rows(0).ItemArray)
        Assert.Equal({"first", True, "1:winuser", 0, "u2"}, rowsNow.Rows(1).ItemArray)
        Assert.Equal({"second", False, "", DBNull.Value, DBNull.Value}, rowsNow.Rows(2).ItemArray)

        Dim first As String = Rows("SELECT GUID FROM ninja_accounts WHERE GroupGUID=? AND Description='first'", grp).Rows(0)(0)
        ' Removing the group's accounts also removes the credentials of those accounts.
        Assert.True(MyConfig.Queries2.ImportAccounts.RemoveExstingAccounts(grp))
        Assert.Equal(0, Rows("SELECT GUID FROM ninja_accounts WHERE GroupGUID=? UNION SELECT GUID FROM ninja_accountcredentials WHERE AccountGUID=?", grp, first).Rows.Count)
    End Sub

    Private Function RequestLicense(customer As String, scheme As String, brand As Integer, quantity As Integer) As String
        ' Fixed salt, invoice and name values. quantity fills both quantity arguments, and the
        ' three trailing flags are False.
        Return MyConfig.Queries2.ShopLicenses.RequestLicense(False, customer, scheme, "salt", brand, "inv", "cn", quantity, quantity, "f", "l", "c", False, False, False)
    End Function
End Class

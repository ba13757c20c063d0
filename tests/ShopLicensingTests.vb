''' <summary>
''' Checks the shop licensing service at licensing.asmx, which takes one serialized, encrypted
''' request per POST and answers a serialized, encrypted result. Most calls go both ways with
''' AesKey, through PostShop and Dec. The v2018 merge and remove answers are read with the request's
''' own EncryptionKey, and the AllShopLicenses export uses a salt derived from the session id. Rows
''' are seeded with NewCode and checked in ninja_keys_license_codes and its phone-id and log tables.
''' </summary>
Public Class ShopLicensingTests
    ''' <summary>
    ''' The key PostShop encrypts requests with and Dec reads the answers with.
    ''' </summary>
    Private Const AesKey As String = "AES_KEY_PLACEHOLDER"

    <Fact>
    Public Sub CreatedCodeIsReadBackWithItsPhoneIds()
        Dim shop = NewId(), inv = NewId(), art = NewId()
        Dim all As New AutoprovSharedLibs.Structures.Licensing.Request With {.RequestType = AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseCodes_All, .ShopCustomerGUID = shop}
        ' A fresh shop has no codes, so the list decrypts to empty.
        Assert.Empty(Dec(Of List(Of AutoprovSharedLibs.Structures.LicenseCode))(PostShop(all).Bytes, AesKey))
        ' Creating with quantity 3 must write a 20-character key and Factor 3.0 under the given
        ' invoice.
        Dim r = PostShop(New AutoprovSharedLibs.Structures.Licensing.Request With {.RequestType = AutoprovSharedLibs.Structures.Licensing.RequestType.CreateCustomerLicenseKey, .ShopCustomerGUID = shop, .ShopInvoiceGUID = inv,
                     .ArticleGUID = art, .CustomerNumber = "4711", .Quantity = 3, .isActive = True, .BrandIndex = 1, .LicenseDate = Today})
        Dim code = Dec(Of AutoprovSharedLibs.Structures.LicenseCode)(r.Bytes, AesKey)
        Assert.Equal(20, code.LicenseKey.Length)
        Assert.Equal(3.0, Rows("SELECT Factor FROM ninja_keys_license_codes WHERE GUID=? AND LicenseKey=? AND ShopInvoiceGUID=?", code.GUID, code.LicenseKey, inv).Rows(0)(0))
        ' A phone id added directly must come back nested in the code's LicenseCodesPhoneIDs.
        Exec("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId) VALUES (?, ?, 'phone-1')", NewId(), code.LicenseKey)

        Dim codes = Dec(Of List(Of AutoprovSharedLibs.Structures.LicenseCode))(PostShop(all).Bytes, AesKey)
        Assert.Equal(code.LicenseKey, Assert.Single(codes).LicenseKey)
        Assert.Equal("phone-1", Assert.Single(codes(0).LicenseCodesPhoneIDs).PhoneId)
        ' A body that doesn't decrypt answers nothing.
        Assert.Empty(PostBytes("licensing.asmx", {1, 2, 3}).Bytes)
    End Sub

    <Fact>
    Public Sub LicenseCode2FindsTheFirstPairWithACodeElseCreatesOne()
        ' The shop has a code only for the second invoice/article pair.
        Dim shop = NewId(), key = NewCode(shop, "inv2", "art2", 5)
        Dim req As New AutoprovSharedLibs.Structures.Licensing.Request With {.RequestType = AutoprovSharedLibs.Structures.Licensing.RequestType.GetLicenseCode2, .ShopCustomerGUID = shop, .Quantity = 2,
            .invoiceGUIDs = New ArrayList From {"inv1", "inv2"}, .articleGUIDs = New ArrayList From {"art1", "art2"}, .LicenseDate = New Date(2030, 1, 2)}
        ' The existing key is answered, and its LicenseDate is moved to the request's date.
        Assert.Equal(key, Dec(Of AutoprovSharedLibs.Structures.LicenseCode)(PostShop(req).Bytes, AesKey).LicenseKey)
        Assert.Equal(New Date(2030, 1, 2), Rows("SELECT LicenseDate FROM ninja_keys_license_codes WHERE LicenseKey=?", key).Rows(0)(0))

        ' No code matches inv3 and art3, so a new one is created there, with LicenseCounter equal
        ' to the Quantity, 2.
        req.invoiceGUIDs = New ArrayList From {"inv3"}
        req.articleGUIDs = New ArrayList From {"art3"}
        Dim created = Dec(Of AutoprovSharedLibs.Structures.LicenseCode)(PostShop(req).Bytes, AesKey)
        Assert.NotEqual(key, created.LicenseKey)
        Assert.Equal(1, Rows("SELECT * FROM ninja_keys_license_codes WHERE ShopCustomerGUID=? AND ShopInvoiceGUID='inv3' AND LicenseKey=? AND LicenseCounter=2", shop, created.LicenseKey).Rows.Count)
    End Sub

    <Fact>
    Public Sub MergeDeactivatesAndZeroesTheOtherCode_RemoveTakesPhonesAndLogs()
        Dim shop = NewId(), key1 = NewCode(shop, "i", "a1", 2), key2 = NewCode(shop, "i", "a2", 3)
        Dim guid1 As String = Rows("SELECT GUID FROM ninja_keys_license_codes WHERE LicenseKey=?", key1).Rows(0)(0)
        Dim guid2 As String = Rows("SELECT GUID FROM ninja_keys_license_codes WHERE LicenseKey=?", key2).Rows(0)(0)
        ' The merge takes the other code (guid2, 3 seats) into guid1 (2 seats) with the requested
        ' counter, factor and date. Its answer is decrypted with EncryptionKey, not AesKey.
        Dim v As New AutoprovSharedLibs.Structures.Licensing.Request.v2018 With {.EncryptionKey = "k" & shop, .LicenseGUID = guid1, .OtherLicenseGUID = guid2, .LicenseCounter = 5, .Factor = 5, .LicenseDate = New Date(2031, 3, 4)}
        Dim answer = Dec(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(PostShop(New AutoprovSharedLibs.Structures.Licensing.Request With {.RequestType = AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_MergeLicenses, .ShopCustomerGUID = shop, .v2018data = v}).Bytes, v.EncryptionKey)
        Assert.True(answer.ActionSuccessfull)
        Assert.Equal(5, answer.MergedQuantity)
        ' ORDER BY LicenseKey=? DESC puts the key1 row first, because the comparison gives 1 only
        ' for that row.
        Dim rowsNow = Rows("SELECT IsActive, LicenseCounter, Factor, LicenseDate FROM ninja_keys_license_codes WHERE ShopCustomerGUID=? ORDER BY LicenseKey=? DESC", shop, key1)
        Assert.Equal({True, 5, 5.0, New Date(2031, 3, 4)}, rowsNow.Rows(0).ItemArray)
        ' The other code is kept, but inactive and with counter and factor zeroed; its date is not
        ' checked.
        Assert.Equal({False, 0, 0.0}, rowsNow.Rows(1).ItemArray.Take(3))

        ' A phone row and a log row on key1 show that removal clears those tables too.
        Exec("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId) VALUES (?, ?, 'p')", NewId(), key1)
        Exec("INSERT INTO ninja_keys_license_codes_logs (GUID, LicenseKey, PhoneId) VALUES (?, ?, 'p')", NewId(), key1)
        v.LicenseGUID = guid1
        answer = Dec(Of AutoprovSharedLibs.Structures.Licensing.Response.v2018)(PostShop(New AutoprovSharedLibs.Structures.Licensing.Request With {.RequestType = AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_RemoveLicense, .ShopCustomerGUID = shop, .v2018data = v}).Bytes, v.EncryptionKey)
        Assert.True(answer.ActionSuccessfull)
        For Each table In {"ninja_keys_license_codes", "ninja_keys_license_codes_phoneids", "ninja_keys_license_codes_logs"}
            Assert.Equal(0, Rows("SELECT * FROM " & table & " WHERE LicenseKey=?", key1).Rows.Count)
        Next
        ' The code that was merged away survives the removal.
        Assert.Equal(1, Rows("SELECT * FROM ninja_keys_license_codes WHERE LicenseKey=?", key2).Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportListsShopLicencesWithPhoneIds_RefusesAnotherSaltKey()
        Dim session = NewId(), key = NewCode(NewId(), "inv", "art", 1)
        Exec("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId) VALUES (?, ?, 'phone-x')", NewId(), key)
        ' The salt is derived from the session id; it encrypts the request and decrypts the
        ' answer.
        Dim salt = AutoprovSharedLibs.Helpers.GenerateEncryptionKey(session)
        ' SaltKeyMatch must equal the salt. ImportAll lets a code of an unrelated shop appear in
        ' the result.
        Dim req As New AutoprovSharedLibs.Structures.Request.AllShopLicenses With {.RequestType = AutoprovSharedLibs.Structures.Request.AllShopLicenses.enumRequestType.AllShopLicenses, .SaltKeyMatch = salt, .ImportAll = True}
        Dim result = Export(session, req, salt)
        Assert.Null(result.Exception)
        Dim code = result.LicenseCodes.Find(Function(x) x.LicenseKey = key)
        Assert.Equal("phone-x", Assert.Single(code.LicenseCodesPhoneIDs).PhoneId)

        ' Only SaltKeyMatch changes; the body still decrypts, yet the service refuses and returns
        ' no codes.
        req.SaltKeyMatch = "other"
        result = Export(session, req, salt)
        Assert.Equal("Salt key does not match", result.Exception.Message)
        Assert.Null(result.LicenseCodes)
    End Sub

    Private Function PostShop(request As AutoprovSharedLibs.Structures.Licensing.Request) As Reply
        ' Dec reads the answers with the same True flag and the same key.
        Return PostBytes("licensing.asmx", HelpersObnorelPublic.Data.SerializeObject(request, True, AesKey))
    End Function

    Private Function Export(session As String, request As AutoprovSharedLibs.Structures.Request.AllShopLicenses, salt As String) As AutoprovSharedLibs.Structures.Response.AllShopLicenses
        Dim r = PostBytes("licensing.asmx/AllShopLicenses?sessionid=" & session, HelpersObnorelPublic.Data.SerializeObject(request, True, salt))
        Return Dec(Of AutoprovSharedLibs.Structures.Response.AllShopLicenses)(r.Bytes, salt)
    End Function

    Private Function Dec(Of T)(bytes As Byte(), key As String) As T
        Return HelpersObnorelPublic.Data.DeserializeObject(Of T)(bytes, True, key)
    End Function

    ' A shop licence code row; answers its key.
    Private Function NewCode(shop As String, inv As String, art As String, counter As Integer) As String
        Dim key = NewId().Substring(0, 20).ToUpper()
        ' Factor is set equal to the counter, and the code is active and dated 2020-01-01, with no
        ' scheme.
        Exec("INSERT INTO ninja_keys_license_codes (GUID, ShopCustomerGUID, ShopInvoiceGUID, ShopArticleGUID, LicenseKey, LicenseCounter, Factor, IsActive, LicenseDate) VALUES (?, ?, ?, ?, ?, ?, ?, 1, '2020-01-01')",
             NewId(), shop, inv, art, key, counter, counter)
        Return key
    End Function
End Class

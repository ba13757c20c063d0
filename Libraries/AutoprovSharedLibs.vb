Imports System.Security.Cryptography
Imports System.Text

''' <summary>The structures and helpers that the shop and this server share.</summary>
Namespace AutoprovSharedLibs

    Public Class Helpers

        ''' <summary>
        ''' The salt is appended to the session ID before hashing. Both sides must use the same
        ''' text, and changing it changes every derived key.
        ''' </summary>
        Private Const EncryptionKeySalt As String = "ENCRYPTION_KEY_SALT_PLACEHOLDER"

        ''' <summary>The factor of a licence: 0 for a test key, else its number of seats.</summary>
        Public Shared Function GetFactor(isTestKey As Boolean, quantity As Integer) As Double
            ' Negative quantities count as 0. For example, (False, 5) gives 5, (False, -2) gives 0
            ' and (True, 5) gives 0. The Integer is then widened to Double.
            Return If(isTestKey, 0, Math.Max(quantity, 0))
        End Function

        ''' <summary>The key both sides derive from a session ID: SHA-256 of the ID and the shared salt, as hex.</summary>
        Public Shared Function GenerateEncryptionKey(sessionID As String) As String
            Using sha = SHA256.Create()
                ' Nothing counts as an empty ID. The hash comes back as 64 uppercase hex digits
                ' with BitConverter's dashes removed, so one session ID always yields the same
                ' key.
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(If(sessionID, "") & EncryptionKeySalt))).Replace("-", "")
            End Using
        End Function

    End Class

    Namespace Structures

        Public Class LicenseCode
            Public Property GUID As String
            Public Property CustomerGUID As String
            Public Property SchemeGUID As String
            Public Property ShopCustomerGUID As String
            Public Property ShopInvoiceGUID As String
            Public Property ShopArticleGUID As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String
            Public Property BrandID As Integer
            Public Property RequestedOn As DateTime
            Public Property LicenseKey As String
            Public Property LicenseCounter As Integer
            Public Property Factor As Double
            Public Property IsActive As Boolean
            Public Property IsTestKey As Boolean
            Public Property LicenseDate As DateTime
            Public Property ValidUntil As DateTime
            Public Property CreatedDate As DateTime
            Public Property Firstname As String
            Public Property Lastname As String
            Public Property Company As String
            ''' <summary>
            ''' The phone list starts empty, so a code without phones still has a list to add to.
            ''' </summary>
            Public Property LicenseCodesPhoneIDs As New List(Of LicenseCodesPhoneID)
        End Class

        Public Class LicenseCodesPhoneID
            Public Property GUID As String
            Public Property LicenseKey As String
            Public Property PhoneId As String
            ''' <summary>
            ''' This holds the stored integer: RegPhone writes 0 for a registration, and
            ''' UnregisterPhone writes 1.
            ''' </summary>
            Public Property PhoneStatus As Integer
            Public Property CreatedDate As DateTime
            Public Property SoftwareVersion As String
        End Class

        Namespace Licensing

            ''' <summary>
            ''' Members count from 0 in order. Adding a member anywhere but at the end renumbers
            ''' every member after it.
            ''' </summary>
            Public Enum RequestType
                Get_All_CustomerLicenseKeys
                GetCustomerLicenseCodes_All
                GetCustomerLicenseCodes
                GetCustomerLicenseKeys_withPhoneIDs
                GetLicenseCode
                GetLicenseCode2
                GetAllShopLicenses
                CreateCustomerLicenseKey
                UpdateCustomerLicenseCode
                UnregisterPhone
                v2018_UpdateLicense
                v2018_ModifyQuantity
                v2018_ModifyLicenseDate
                v2018_MergeLicenses
                v2018_SetLicenseActivation
                v2018_RemoveLicense
            End Enum

            ''' <summary>What the shop posts to licensing.asmx.</summary>
            Public Class Request
                Public Property RequestType As RequestType
                Public Property ShopCustomerGUID As String
                Public Property InternCustomerGUID As String
                Public Property ShopInvoiceGUID As String
                Public Property ArticleGUID As String
                ''' <summary>
                ''' ArrayList holds untyped items, so nothing here fixes the element type of these
                ''' GUID lists.
                ''' </summary>
                Public Property invoiceGUIDs As ArrayList
                Public Property articleGUIDs As ArrayList
                Public Property LicenseKey As String
                Public Property PhoneIdGUID As String
                Public Property LicenseDate As DateTime
                Public Property ValidUntil As DateTime
                Public Property CustomerNumber As String
                Public Property InvoiceNumber As String
                Public Property BrandIndex As Integer
                Public Property SchemeGUID As String
                Public Property Quantity As Integer
                Public Property isActive As Boolean
                Public Property Firstname As String
                Public Property Lastname As String
                Public Property Company As String
                ''' <summary>
                ''' This stays Nothing unless the sender sets it. It carries the fields for the
                ''' v2018_ request types.
                ''' </summary>
                Public Property v2018data As v2018

                Public Class v2018
                    Public Property EncryptionKey As String
                    Public Property LicenseGUID As String
                    Public Property OtherLicenseGUID As String
                    Public Property ShopCustomerGUID As String
                    Public Property ShopInvoiceGUID As String
                    Public Property ShopArticleGUID As String
                    Public Property CustomerNumber As String
                    Public Property InvoiceNumber As String
                    Public Property LicenseCounter As Integer
                    Public Property Factor As Double
                    Public Property IsActive As Boolean
                    Public Property LicenseDate As DateTime
                    Public Property ValidUntil As DateTime
                    Public Property Firstname As String
                    Public Property Lastname As String
                    Public Property Company As String
                End Class
            End Class

            Public Class Response
                Public Class v2018
                    Public Property ActionSuccessfull As Boolean
                    Public Property MergedQuantity As Integer
                    Public Property ModifiedDate As DateTime
                    Public Property ActivationSet As Boolean
                End Class
            End Class

        End Namespace

        Namespace Request
            Public Class AllShopLicenses
                Public Enum enumRequestType
                    NotSet
                    AllShopLicenses
                End Enum

                ''' <summary>
                ''' NotSet is 0, so a request whose type was never assigned reads as NotSet.
                ''' </summary>
                Public Property RequestType As enumRequestType
                Public Property SaltKeyMatch As String
                Public Property Limit As Integer
                Public Property ImportAll As Boolean
            End Class
        End Namespace

        Namespace Response
            Public Class AllShopLicenses
                ''' <summary>
                ''' Neither property has an initial value, so either one can be Nothing.
                ''' </summary>
                Public Property Exception As Exception
                Public Property LicenseCodes As List(Of LicenseCode)
            End Class
        End Namespace

        Namespace ObnorelAdmin
            Namespace Request
                Public Class RequestEnableP2PEncryption
                    Public Property TimeStamp As DateTime
                    ''' <summary>
                    ''' RequestType is a plain Integer here, not one of the request enums.
                    ''' </summary>
                    Public Property RequestType As Integer
                    Public Property CustomerGUID As String
                    Public Property InvoiceGUID As String
                    Public Property ArticleGUID As String
                End Class
            End Namespace
            Namespace Response
                Public Class ResponseEnableP2PEncryption
                    Public Property EnableP2PEncryption As Boolean
                End Class
            End Namespace
        End Namespace

    End Namespace

End Namespace

Imports System.Security.Cryptography

Namespace AutoprovLibs

    Namespace ServerLicense
        ''' <summary>The server licence as the licence check answers it.</summary>
        Public Class Lic
            ''' <summary>
            ''' Starts empty rather than Nothing, so an answer without a customer never matches
            ''' VendorCustomerGUID in the super-admin checks.
            ''' </summary>
            Public Property customerGUID As String = ""
            ''' <summary>
            ''' Created with the licence so Licensing.Enabled can be read without a null check;
            ''' Enabled stays False until set.
            ''' </summary>
            Public Property Licensing As New LicensingPart
        End Class

        Public Class LicensingPart
            Public Property Enabled As Boolean
        End Class
    End Namespace

    Namespace v2017
        Public Class Cloud
            ''' <summary>The key of the params_enc columns, from the setting of that name.</summary>
            Public Shared ReadOnly Property AES_Encryption_DATABASE_INTERNAL_KEY As String
                Get
                    ' Nothing when the setting is missing; Create then fails, since UTF8.GetBytes
                    ' throws on a null string.
                    Return System.Configuration.ConfigurationManager.AppSettings("AES_Encryption_DATABASE_INTERNAL_KEY")
                End Get
            End Property

            Public Class Enums
                Public Enum LicenseLevelOfProduct
                    Calranex_Webex_Basic
                    Calranex_Webex_Trial
                End Enum
            End Class

            ''' <summary>AES-256-CBC; the key is the SHA-256 of the key text, the IV leads the Base64 text.</summary>
            Public Class AESCrypto
                ''' <summary>
                ''' SHA-256 turns key text of any length into exactly 32 bytes, an AES-256 key;
                ''' Aes.Create defaults to CBC with PKCS7 padding and brings its own random IV, so
                ''' both directions must derive the key this same way.
                ''' </summary>
                Private Shared Function Create(key As String) As Aes
                    Dim aes As Aes = Aes.Create()
                    Using sha As SHA256 = SHA256.Create()
                        aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(key))
                    End Using
                    Return aes
                End Function

                Public Class Encryption
                    Public Shared Function String2String(text As String, key As String) As String
                        Using aes As Aes = Create(key), enc = aes.CreateEncryptor()
                            Dim plain() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
                            ' Output is 16 IV bytes then the ciphertext, padded to whole 16-byte
                            ' blocks: a 5-byte text gives 16 + 16 = 32 bytes, 44 Base64
                            ' characters. A fresh IV on each call makes equal texts encrypt
                            ' differently.
                            Return Convert.ToBase64String(aes.IV.Concat(enc.TransformFinalBlock(plain, 0, plain.Length)).ToArray)
                        End Using
                    End Function
                End Class

                Public Class Decryption
                    Public Shared Function String2String(text As String, key As String) As String
                        Dim data() As Byte = Convert.FromBase64String(text)
                        Using aes As Aes = Create(key)
                            ' The IV must be set before CreateDecryptor, which takes the key and
                            ' IV as they are at that moment.
                            aes.IV = data.Take(16).ToArray
                            Using dec = aes.CreateDecryptor()
                                ' Skips the 16 IV bytes. A wrong key or altered text usually ends
                                ' in a CryptographicException at the padding check; text that
                                ' isn't Base64 fails earlier with a FormatException.
                                Return System.Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 16))
                            End Using
                        End Using
                    End Function
                End Class
            End Class
        End Class
    End Namespace

    Namespace v2.Structures
        ''' <summary>The shape of extern_scheme_definitions.xml.</summary>
        Public Class ExternSchemesDefinition
            ''' <summary>
            ''' Created empty so a file without customers yields an empty list rather than Nothing.
            ''' </summary>
            Public Property Customers As New List(Of ExternCustomer)
        End Class

        Public Class ExternCustomer
            Public Property CustomerGUID As String
            Public Property Description As String
            Public Property ExternSchemes As New List(Of ExternScheme)
        End Class

        Public Class ExternScheme
            Public Property GUID As String
            Public Property SchemeGUID As String
            Public Property Description As String
            Public Property LicenseLevelOfProduct As String = ""
            Public Property IsLite As Boolean
        End Class

        Namespace DB
            ''' <summary>A hard copy as licenseCalcHardCopies lists it.</summary>
            Public Class ninja_keys_request_license_calculation_hardcopy
                ''' <summary>
                ''' DataTableToList fills these by column name, so each property must be named like
                ''' the column the query returns; a missing or NULL column leaves the default.
                ''' </summary>
                Public Property GUID As String
                Public Property Year As Integer
                Public Property Month As Integer
                Public Property DataLength As Integer
            End Class
        End Namespace
    End Namespace

End Namespace

Namespace Consts
    Public Class URLs
        Public Class Images
            Public Class Icons
                Public Class x48
                    Public Const loading As String = "/images/icons/x48/loading.png"
                    Public Const pdf As String = "/images/icons/x48/pdf.png"
                    Public Const pdf_ As String = "/images/icons/x48/pdf_.png"
                    Public Const sync_ As String = "/images/icons/x48/sync_.png"
                End Class
            End Class
        End Class
    End Class
End Namespace

''' <summary>What the site's sign-in keeps in Session("SessionVariables").</summary>
Public Class SessionVars
    Public Property agent As New SessionAgent
End Class

Public Class SessionAgent
    Public Property GUID As String = ""
    ''' <summary>
    ''' Unset, this is User, the member with value 0.
    ''' </summary>
    Public Property AgentType As AgentTypes
    ''' <summary>The names of the rights the agent holds.</summary>
    Public Property Rights As New List(Of String)
End Class

Public Enum AgentTypes
    User
    Admin
    SuperAdmin
End Enum

' Stand-in for the RBLicense licence and activation library (namespace RBLicense), with the
' members DataBaseManager (GetLicense, ActivateComputer, CheckLicense) and
' HelperClasses.PasswordHelper call. AES and XML serialisation do real work with .NET's own
' classes. The licensing part accepts nothing: no licence key is ever read as valid and activation
' always refuses, so the licence check stays in force.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization

Namespace RBLicense

    ''' <summary>
    ''' Identifies this computer. computerGUID is stable per machine: a GUID made from the MD5 hash
    ''' of /etc/machine-id where that file exists, else of the machine name.
    ''' </summary>
    Public Class ComputerInfo
        Public ReadOnly Property computerGUID As String

        Public Sub New()
            Dim machineId As String = Environment.MachineName
            If File.Exists("/etc/machine-id") Then
                Dim id As String = File.ReadAllText("/etc/machine-id").Trim()
                If id <> "" Then machineId = id
            End If
            computerGUID = New Guid(MD5.HashData(Encoding.UTF8.GetBytes(machineId))).ToString()
        End Sub
    End Class

    ''' <summary>
    ''' AES key and IV. Public read/write members so that XmlSerializer can read it back.
    ''' </summary>
    Public Class SymmetricKey
        Public Property Key As Byte()
        Public Property IV As Byte()
    End Class

    Public NotInheritable Class AESEncryption

        Private Shared ReadOnly Salt As Byte() = Encoding.UTF8.GetBytes("RBLicense.AESEncryption")

        ''' <summary>
        ''' Derives a 256-bit key and its IV from the password (PBKDF2, SHA-256), so the same
        ''' password always gives the same key.
        ''' </summary>
        Public Shared Function GenerateKeys(password As String) As SymmetricKey
            Dim bytes As Byte() = Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(password), Salt, 10000, HashAlgorithmName.SHA256, 48)
            Return New SymmetricKey With {.Key = bytes.Take(32).ToArray(), .IV = bytes.Skip(32).ToArray()}
        End Function

        Public Shared Function encryptString(plainText As String, key As SymmetricKey) As Byte()
            Using aesAlg As Aes = Aes.Create()
                aesAlg.Key = key.Key
                Return aesAlg.EncryptCbc(Encoding.UTF8.GetBytes(plainText), key.IV)
            End Using
        End Function

        ''' <summary>
        ''' Gives "" when the data does not decrypt with this key (its callers read "" as a key
        ''' that does not fit).
        ''' </summary>
        Public Shared Function decryptString(cipherText As Byte(), key As SymmetricKey) As String
            Try
                Using aesAlg As Aes = Aes.Create()
                    aesAlg.Key = key.Key
                    Return Encoding.UTF8.GetString(aesAlg.DecryptCbc(cipherText, key.IV))
                End Using
            Catch ex As CryptographicException
                Return ""
            End Try
        End Function
    End Class

    Public NotInheritable Class Serialisation

        Public Shared Function IsBase64String(value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse value.Length Mod 4 <> 0 Then Return False
            Dim buffer(value.Length) As Byte
            Return Convert.TryFromBase64String(value, buffer, 0)
        End Function

        ''' <summary>
        ''' Reads an object of type t from its XML text; Nothing when the text is not such XML.
        ''' </summary>
        Public Shared Function deSerialiseFromXMLString(xml As String, t As Type) As Object
            Try
                Using reader As New StringReader(xml)
                    Return New XmlSerializer(t).Deserialize(reader)
                End Using
            Catch ex As InvalidOperationException
                Return Nothing
            End Try
        End Function
    End Class

    Public Class LicenseModule
        Public Property Description As String
        Public Property LicenseCount As Integer
        Public Property expirationDate As DateTime
    End Class

    Public Class LicenseInfo
        Public Property domainName As String
        Public Property moduleList As New List(Of LicenseModule)

        ''' <summary>
        ''' The stand-in cannot verify a licence key, so it accepts none: every key gives Nothing,
        ''' which GetLicense reports as a licence the activation does not fit.
        ''' </summary>
        Public Shared Function getLicenseObjectFromKey(licenseKey As String, key As SymmetricKey) As LicenseInfo
            Return Nothing
        End Function
    End Class

    Public NotInheritable Class ActivateLicense
        ''' <summary>
        ''' There is no activation service here: activation always refuses.
        ''' </summary>
        Public Shared Function activateComputer(info As ComputerInfo) As String
            Throw New ActivationException("Activation refused: no activation service is available for computer " & info.computerGUID & ".")
        End Function
    End Class

    Public Class ActivationException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' The details written to the log.
        ''' </summary>
        Public ReadOnly Property logError As String
            Get
                Return Message
            End Get
        End Property
    End Class

End Namespace

Imports System.Security.Cryptography.Pkcs

''' <summary>
''' Certificate look-up and the signing routines that work by thumbprint or key container. Every
''' member runs under On Error Resume Next, so failures give Nothing or an empty array.
''' </summary>
Public Module Crypto
    ''' <summary>
    ''' The first certificate in the My store of CurrentUser, then LocalMachine, whose serial or
    ''' thumbprint equals the one given, ignoring case and spaces. Nothing when none does.
    ''' </summary>
    Public Function CertObj(ByVal SerialNumber As String, ByVal FingerPrint As String) As X509Certificate2
        On Error Resume Next
        SerialNumber = LCase(Replace(Trim(SerialNumber), " ", ""))
        FingerPrint = LCase(Replace(Trim(FingerPrint), " ", ""))
        If SerialNumber = "" And FingerPrint = "" Then Return Nothing
        For Each c As X509Certificate2 In MyCertificates()
            If (SerialNumber <> "" And LCase(c.SerialNumber) = SerialNumber) Or (FingerPrint <> "" And LCase(c.Thumbprint) = FingerPrint) Then Return c
        Next
        Err.Clear()
        Return Nothing
    End Function

    ''' <summary>
    ''' The certificates of the My store of CurrentUser, then of LocalMachine, read as they are asked
    ''' for.
    ''' </summary>
    Private Iterator Function MyCertificates() As IEnumerable(Of X509Certificate2)
        For Each SLoc As StoreLocation In {StoreLocation.CurrentUser, StoreLocation.LocalMachine}
            Dim MyStore As New X509Store(StoreName.My, SLoc)
            MyStore.Open(OpenFlags.ReadOnly)
            Try
                For Each c As X509Certificate2 In MyStore.Certificates
                    Yield c
                Next
            Finally
                MyStore.Close()
            End Try
        Next
    End Function

    ''' <summary>
    ''' The DER bytes of the certificate CertObj finds, or an empty array.
    ''' </summary>
    Public Function CertBA(ByVal SerialNumber As String, ByVal FingerPrint As String) As Byte()
        On Error Resume Next
        Dim ret() As Byte = {}
        ret = CertObj(SerialNumber, FingerPrint).Export(X509ContentType.Cert)
        Err.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' The unique key container name of the private key of the certificate with this thumbprint,
    ''' or "" when it has none.
    ''' </summary>
    Public Function GetUniqueContainerName(ByVal FingerPrint As String) As String
        On Error Resume Next
        Dim ret As String = ""
        ret = CType(CertObj("", FingerPrint).PrivateKey, RSACryptoServiceProvider).CspKeyContainerInfo.UniqueKeyContainerName
        Err.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' Signs an already computed hash with the private key of the certificate with this thumbprint,
    ''' opened with the PIN that PermCache holds under the thumbprint. The OID follows the hash's
    ''' length as in SignHashBA.
    ''' </summary>
    Public Function AloahasignHASH_BA(ByVal FingerPrint As String, ByVal Hash() As Byte) As Byte()
        On Error Resume Next
        Dim ret() As Byte = {}
        Dim HashOID As String = ""
        Select Case Hash.Length
            Case 16
                HashOID = CryptoConfig.MapNameToOID("MD5")
            Case 20
                HashOID = CryptoConfig.MapNameToOID("SHA1")
            Case 32
                HashOID = CryptoConfig.MapNameToOID("SHA256")
            Case 48
                HashOID = CryptoConfig.MapNameToOID("SHA384")
            Case 64
                HashOID = CryptoConfig.MapNameToOID("SHA512")
        End Select
        Dim Key As RSACryptoServiceProvider = OpenKey(CertObj("", FingerPrint).PrivateKey, PlainHelper.PermCache(Replace(FingerPrint, " ", "")))
        ret = Key.SignHash(Hash, HashOID)
        Key.Clear()
        Err.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' A CMS signature over Data made with the key in the named container and the certificate of
    ''' the My stores that holds its public key. HashType 1 to 5 picks SHA1, SHA256, SHA384,
    ''' RIPEMD160 or SHA512; Detached leaves the content out. The PIN, when given, opens the key.
    ''' </summary>
    Public Function CMS_SelravioSignature(ByVal Data() As Byte, ByVal ContainerName As String, ByVal HashType As Integer, ByVal Detached As Boolean, Optional ByVal PIN As String = "") As Byte()
        On Error Resume Next
        Dim ret() As Byte = {}
        Dim Oids() As String = {"1.3.14.3.2.26", "1.3.14.3.2.26", "2.16.840.1.101.3.4.2.1", "2.16.840.1.101.3.4.2.2", "1.3.36.3.2.1", "2.16.840.1.101.3.4.2.3"}
        Dim Pars As New CspParameters
        Pars.KeyContainerName = ContainerName
        Pars.Flags = CspProviderFlags.UseExistingKey
        Dim Key As RSACryptoServiceProvider = OpenKey(New RSACryptoServiceProvider(Pars), PIN)
        If Err.Number <> 0 Then Return ret
        Dim Modulus As String = Convert.ToBase64String(Key.ExportParameters(False).Modulus)
        For Each c As X509Certificate2 In MyCertificates()
            If Convert.ToBase64String(CType(c.PublicKey.Key, RSA).ExportParameters(False).Modulus) = Modulus Then
                Dim Signer As New CmsSigner(c.CopyWithPrivateKey(Key))
                If HashType >= 1 And HashType <= 5 Then Signer.DigestAlgorithm = New Oid(Oids(HashType))
                Dim Cms As New SignedCms(New ContentInfo(Data), Detached)
                Cms.ComputeSignature(Signer, True)
                ret = Cms.Encode()
                If ret.Length > 0 Then Exit For
            End If
        Next
        Err.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' The key, opened again on its named container with the PIN as key password when a PIN is
    ''' given. A key without a container name is returned as it is.
    ''' </summary>
    Private Function OpenKey(ByVal Key As RSACryptoServiceProvider, ByVal PIN As String) As RSACryptoServiceProvider
        If PIN = "" Or Key.CspKeyContainerInfo.KeyContainerName = "" Then Return Key
        Dim Pars As New CspParameters(Key.CspKeyContainerInfo.ProviderType, Key.CspKeyContainerInfo.ProviderName, Key.CspKeyContainerInfo.KeyContainerName)
        Pars.KeyNumber = Key.CspKeyContainerInfo.KeyNumber
        If Key.CspKeyContainerInfo.MachineKeyStore Then Pars.Flags = CspProviderFlags.UseMachineKeyStore
        Pars.KeyPassword = New Security.SecureString
        For Each ch As Char In PIN
            Pars.KeyPassword.AppendChar(ch)
        Next
        Pars.Flags = Pars.Flags Or CspProviderFlags.NoPrompt Or CspProviderFlags.UseExistingKey
        Return New RSACryptoServiceProvider(Pars)
    End Function
End Module

Option Explicit On

Imports System
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.IO
Imports System.Security.Cryptography.Pkcs
Imports System.Runtime.InteropServices
Imports System.Text


''' <summary>
''' Klassendeklaration. 
''' </summary>
''' <remarks></remarks>
<ComClass(SelravioCrypto.ClassId, SelravioCrypto.InterfaceId, SelravioCrypto.EventsId), ComVisible(True)> _
Public Class SelravioCrypto
    Implements iSelravioCrytpto

#Region "Konstanten"
    ''' <summary>
    ''' Numeric hash codes shared by Hash and the CMS members. Values 1 to 5 each pick a digest, and
    ''' 99 asks for the registry setting. Hash has no branch for 99, so 99 and any other unlisted
    ''' value fall through to SHA-1 there.
    ''' </summary>
    Enum HashTypes
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        RIPEMD160 = 4
        SHA512 = 5
        Registry = 99
    End Enum
    ''' <summary>
    ''' These three GUIDs are handed to the ComClass attribute as the class, interface and event
    ''' identifiers. COM clients that bind by CLSID or IID depend on them staying the same.
    ''' </summary>
    Public Const ClassId As String = "f5759185-7a19-47b5-b4b7-37443c59baac"
    Public Const InterfaceId As String = "d5a87e3b-40a6-45dc-9640-a6f00afa4a15"
    Public Const EventsId As String = "b82ac673-49d6-45ae-a07c-ae70fc62f522"

    ''' <summary>
    ''' These mirror CAPICOM enumeration values. The store constants are passed to the late-bound
    ''' CAPICOM Store.Open in GetPrivateKey, and the two key-spec values are compared there with the
    ''' KeySpec of a CAPICOM private key.
    ''' </summary>
    Private Const CAPICOM_LOCAL_MACHINE_STORE As Integer = 1
    Private Const CAPICOM_CURRENT_USER_STORE As Integer = 2
    Private Const CAPICOM_STORE_OPEN_READ_ONLY As Integer = 0
    Private Const CAPICOM_STORE_OPEN_READ_WRITE As Integer = 1
    Private Const CAPICOM_KEY_SPEC_KEYEXCHANGE = 1
    Private Const CAPICOM_KEY_SPEC_SIGNATURE = 2
    ''' <summary>
    ''' Passed to the CAPICOM certificate Export in GetPrivateKey, and the text that comes back is
    ''' then decoded with Convert.FromBase64String.
    ''' </summary>
    Private Const CAPICOM_ENCODE_BASE64 As Integer = 0
    Private rsaPubParams As RSAParameters
    Private rsaPrivateParams As RSAParameters
#End Region

#Region "Initialisierung"
    ' These routines perform the additional COM registration needed by VB6 controls
    <ComRegisterFunction()> _
    Private Shared Sub ComRegister(ByVal t As Type)
        ' Resume Next lets registration carry on past any failing registry call. If the CLSID key
        ' can't be opened, regKey stays Nothing and every later call fails silently instead of
        ' aborting registration.
        On Error Resume Next

        ' Get the key for this CLSID
        Dim strKey As String = "CLSID\" _
                               & t.GUID.ToString("B")
        ' The key is opened with write access because the Control, MiscStatus, TypeLib and Version
        ' subkeys are created beneath it.
        Dim regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(strKey, True)

        ' Add the Control key
        regKey.CreateSubKey("Control").Close()

        ' Add the MiscStatus value
        Dim subKey As RegistryKey = regKey.CreateSubKey("MiscStatus")
        subKey.SetValue("", "131201")
        subKey.Close()

        ' Add the TypeLib key
        subKey = regKey.CreateSubKey("TypeLib")
        ' The TypeLib default value is set to the assembly's type library GUID in brace form,
        ' which ties the CLSID entry to the registered type library.
        subKey.SetValue("", Marshal.GetTypeLibGuidForAssembly(t.Assembly).ToString("B"))
        subKey.Close()

        ' Add the Version key
        subKey = regKey.CreateSubKey("Version")
        Dim assemblyVersion As Version = t.Assembly.GetName().Version
        Dim versionString As String = String.Format("{0}.{1}", assemblyVersion.Major, assemblyVersion.Minor)

        ' An assembly without a version yields "0.0". That is replaced by "1.0", so the Version
        ' key never holds 0.0.
        If versionString = "0.0" Then
            versionString = "1.0"
        End If

        subKey.SetValue("", versionString)
        subKey.Close()
        regKey.Close()

        Err.Clear()

    End Sub

    ' Removes all resources set during ComRegister
    <ComUnregisterFunction()> _
    Private Shared Sub ComUnregister(ByVal t As Type)
        ' Unregistration deletes the whole CLSID tree, including the subkeys ComRegister added. A
        ' missing key raises an error that is simply cleared.
        On Error Resume Next

        Dim strKey As String = "CLSID\" & t.GUID.ToString("B")
        Registry.ClassesRoot.DeleteSubKeyTree(strKey)

        Err.Clear()

    End Sub
#End Region
    ''' <summary>
    ''' The log file name is set here so that log calls from any member have a target. CMS_Signature
    ''' switches it to DotNetCrypt.log, which is why many members assign it again before logging.
    ''' </summary>
    Public Sub New()
        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
    End Sub
    ''' <summary>
    ''' Dummyfunktion. 
    ''' </summary>
    ''' <returns>Immer als Bestätigung immer 1</returns>
    ''' <remarks>
    ''' Hauptsächlich nur zum Test. 
    ''' </remarks>
    Function info() As Integer Implements iSelravioCrytpto.info
        On Error Resume Next
        Dim ret As Integer = 1
        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
        Err.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' When True, CMS_Signature, CounterSign_CMSSignature and AuthenticodeTimeStamp leave out the
    ''' signing-time attribute. Only the setter can reset it. VB6Signature sets it to True, so it
    ''' stays True for every later call on this instance.
    ''' </summary>
    Private _DoNotIncludeSignedAttributes As Boolean = False

    Public WriteOnly Property DoNotIncludeSignedAttributes() As Boolean Implements iSelravioCrytpto.DoNotIncludeSignedAttributes
        Set(ByVal value As Boolean)
            On Error Resume Next
            _DoNotIncludeSignedAttributes = value
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' The PIN is held twice, as plain text and as a SecureString. A non-empty _PIN makes
    ''' GetPrivateKey skip the .NET store lookup and open the key container itself, passing _sPIN as
    ''' KeyPassword with NoPrompt.
    ''' </summary>
    Private _PIN As String = ""
    Private _sPIN As New Security.SecureString
    Public WriteOnly Property PIN() As String Implements iSelravioCrytpto.PIN
        Set(ByVal Value As String)
            On Error Resume Next
            ' The old SecureString is disposed and replaced. An error from disposing is cleared
            ' before the new one is built, so it can't affect the checks below.
            _PIN = ""
            _sPIN.Dispose()
            Err.Clear()
            _sPIN = New Security.SecureString
            _PIN = Value
            Dim c As Char()
            ' The SecureString is filled one character at a time. An empty Value leaves both _PIN
            ' and the new SecureString empty.
            c = Value.ToCharArray
            If c.Length > 0 Then
                For i As Byte = 0 To c.Length - 1
                    _sPIN.AppendChar(c(i))
                Next
            End If
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' The first search always looks only at valid certificates that carry the OID passed as
    ''' application policy. The ValidOnly argument only decides whether an empty result may fall
    ''' back to the same search without validity checking. The result is uppercase with spaces
    ''' removed, and empty when nothing matches.
    ''' </summary>
    Public ReadOnly Property SerialNumberFirstTimeStampingCert(Optional ByVal ValidOnly As Boolean = False) As String Implements iSelravioCrytpto.SerialNumberFirstTimeStampingCert
        Get
            On Error Resume Next
            Dim ret As String = ""


            ret = SerialNumberFirstCert(OIDstr:="1.3.6.1.5.5.7.3.8", ValidOnly:=True)
            ' Trimming and removing spaces makes a serial made only of blanks count as "not
            ' found".
            If Replace(Trim(ret), " ", "") = "" And ValidOnly = False Then
                PlainHelper.Logge("No time valid Time Stamping Certificate found. Falling back to invalid one.", False, "")
                ret = SerialNumberFirstCert(OIDstr:="1.3.6.1.5.5.7.3.8", ValidOnly:=False)
                If Replace(Trim(ret), " ", "") <> "" Then
                    PlainHelper.Logge("Found invalid Time Stamping Certificate: " & ret, False, "")
                End If
            Else
                PlainHelper.Logge("Found Time Stamping Certificate: " & ret, False, "")
            End If
            ' The serial is normalised for callers. For example, "01 ab 3f" becomes "01AB3F".
            Dim c As String = UCase(Trim(Replace(ret, " ", "")))
            Err.Clear()
            Return c
        End Get

    End Property
    ''' <summary>
    ''' Returns the serial of the first certificate in the My store that has a private key and
    ''' matches the optional filters. The store location comes from the UseMachineStore registry
    ''' value: "1" selects LocalMachine and anything else selects CurrentUser. When nothing matches,
    ''' the property is never assigned and returns Nothing, which the callers' string comparisons
    ''' treat as empty.
    ''' </summary>
    Public ReadOnly Property SerialNumberFirstCert(Optional ByVal OIDstr As String = "", Optional ByVal IssuerString As String = "", Optional ByVal CertNameString As String = "", Optional ByVal ValidOnly As Boolean = False) As String Implements iSelravioCrytpto.SerialNumberFirstCert
        Get
            On Error Resume Next

            Dim UseMachineStore As String = PlainHelper.RegistryValueHKLM_and_HKCU("Software\Selravio\TSA", "UseMachineStore", False)
            Dim SLoc As StoreLocation
            If UseMachineStore = "1" Then
                SLoc = StoreLocation.LocalMachine
            Else
                SLoc = StoreLocation.CurrentUser
            End If

            Dim MyStore As New X509Store(StoreName.My, SLoc)
            Dim tmpCertificates As X509Certificate2Collection = Nothing
            Dim c As X509Certificate2 = Nothing
            Dim tmpName As String = ""
            Dim tmpIssuer As String = ""
            Dim foundit As Boolean = False
            Dim tmpVal As String = ""
            ' Both fields are cleared before searching, so a failed search never leaves hex from
            ' an earlier certificate behind.
            LastSearchCert = ""
            LastPublicKey = ""

            MyStore.Open(OpenFlags.ReadOnly)

            Dim eku As System.Security.Cryptography.Oid
            If OIDstr <> "" Then
                eku = New System.Security.Cryptography.Oid(OIDstr)
                ' With an OID, certificates are filtered by that application policy, and Find
                ' returns only the ones it considers valid when ValidOnly is True.
                tmpCertificates = MyStore.Certificates.Find(X509FindType.FindByApplicationPolicy, eku.Value, ValidOnly)
            Else
                If ValidOnly Then
                    ' Without an OID, ValidOnly restricts the search to certificates whose
                    ' validity period covers the current time. Otherwise the whole store is
                    ' enumerated.
                    tmpCertificates = MyStore.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, True)
                Else
                    tmpCertificates = MyStore.Certificates
                End If
            End If

            Dim enumerator As X509Certificate2Enumerator = tmpCertificates.GetEnumerator

            Do While (enumerator.MoveNext())
                c = enumerator.Current
                ' Only certificates with a private key are considered, because the serial returned
                ' here is used to sign and decrypt.
                If c.HasPrivateKey Then

                    tmpName = ""
                    tmpIssuer = ""
                    foundit = False

                    tmpIssuer = c.GetNameInfo(X509NameType.SimpleName, True)
                    tmpName = c.GetNameInfo(X509NameType.SimpleName, False)

                    ' With neither filter given, the first certificate that has a private key is
                    ' taken.
                    If Trim(IssuerString) = "" And Trim(CertNameString) = "" Then
                        foundit = True
                    Else
                        ' The issuer and subject filters are ORed: a match on either one sets
                        ' foundit. Both comparisons trim and ignore case, so IssuerString "Test
                        ' CA" matches an issuer simple name of "test ca".
                        If Trim(IssuerString) <> "" And Trim(tmpIssuer) <> "" Then
                            If LCase(Trim(IssuerString)) = LCase(Trim(tmpIssuer)) Then
                                foundit = True
                            End If
                        End If
                        If Trim(tmpName) <> "" And Trim(CertNameString) <> "" Then
                            If LCase(Trim(tmpName)) = LCase(Trim(CertNameString)) Then
                                foundit = True
                            End If
                        End If

                    End If
                    If foundit = True Then

                        ' Certificates with a blank serial are skipped. The first match ends the
                        ' loop, so the store's enumeration order decides which certificate wins
                        ' when several qualify.
                        If Trim(Replace(c.SerialNumber, " ", "")) <> "" Then
                            ' Both hex strings describe the returned certificate and can be read
                            ' afterwards through LastPublicKeyHEX and
                            ' LastSerialNumberSearchCertHEX.
                            LastPublicKey = PlainHelper.Bytes2hex(c.GetPublicKey, False)
                            LastSearchCert = PlainHelper.Bytes2hex(c.Export(X509ContentType.Cert), False)
                            SerialNumberFirstCert = UCase(Trim(Replace(c.SerialNumber, " ", "")))
                            Exit Do
                        End If
                    End If
                End If
            Loop
            ' The store is closed on both the found and the not-found path. Resume Next keeps any
            ' earlier failure from skipping this line.
            MyStore.Close()
            MyStore = Nothing
            tmpCertificates = Nothing
            c = Nothing
            eku = Nothing
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Runs hashing, signing, encryption and decryption with fixed inputs and throws the results
    ''' away. Errors are ignored, so it only shows whether the calls complete.
    ''' </summary>
    Public Sub test() Implements iSelravioCrytpto.test
        On Error Resume Next
        Dim st$ = SerialNumberFirstTimeStampingCert
        Dim fi$ = ""
        Dim ba() As Byte = Hash("Selravio", HashTypes.SHA256)
        st = "0154"
        Dim sig() As Byte = New Byte() {&H1, &H2}
        Dim sigh As String = PlainHelper.Bytes2hex(sig, False)
        Dim b() As Byte = SignHashBA(SerialNumberFirstTimeStampingCert(False), "", ba)
        ReDim ba(100)
        ba(0) = &H2
        Dim en() As Byte = EncryptPublicKeyBA(st, fi, ba)
        Dim de() As Byte = DecryptPrivateKeyBA(st, fi, ba)


    End Sub


    ''' <summary>
    ''' The text is turned into bytes by PlainHelper.TextStringToByteArray and digested with the
    ''' algorithm HashType selects. The output lengths are 20, 32, 48 and 64 bytes, and SignHashBA
    ''' and SignedHashBA_Valid later choose the signature OID by exactly those lengths.
    ''' </summary>
    Public ReadOnly Property Hash(ByVal String2Hash As String, Optional ByVal HashType As Integer = HashTypes.SHA1) As Byte() Implements iSelravioCrytpto.Hash
        Get
            On Error Resume Next
            Dim toHash() As Byte = PlainHelper.TextStringToByteArray(String2Hash)
            Dim Hasher
            Select Case HashType
                Case HashTypes.SHA1
                    Hasher = New Security.Cryptography.SHA1Managed
                Case HashTypes.SHA256
                    Hasher = New Security.Cryptography.SHA256Managed
                Case HashTypes.SHA384
                    Hasher = New Security.Cryptography.SHA384Managed
                Case HashTypes.RIPEMD160
                    Hasher = New Security.Cryptography.RIPEMD160Managed
                Case HashTypes.SHA512
                    Hasher = New Security.Cryptography.SHA512Managed
                Case Else
                    Hasher = New Security.Cryptography.SHA1Managed
            End Select
            Dim ret() As Byte = Hasher.ComputeHash(toHash)
            Hasher = Nothing
            Err.Clear()
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Holds the public key of the certificate last found by SerialNumberFirstCert or by the
    ''' CAPICOM path of GetPrivateKey, as hex.
    ''' </summary>
    Private LastPublicKey As String
    ''' <summary>
    ''' Returns the certificate recorded by the last successful sign, verify, encrypt or decrypt, or
    ''' by GetPrivateKey's CAPICOM path. GetPrivateKey clears it at the start of every call.
    ''' </summary>
    Public ReadOnly Property LastCert() As X509Certificate Implements iSelravioCrytpto.LastCert
        Get
            On Error Resume Next

            Return LastX509Cert

            Err.Clear()

        End Get

    End Property

    Public ReadOnly Property LastPublicKeyHEX() As String Implements iSelravioCrytpto.LastPublicKeyHEX
        Get
            On Error Resume Next

            Return LastPublicKey

            Err.Clear()

        End Get

    End Property

    ''' <summary>
    ''' Holds the DER encoding, as hex, of the certificate found by the last SerialNumberFirstCert
    ''' call.
    ''' </summary>
    Private LastSearchCert As String

    Public ReadOnly Property LastSerialNumberSearchCertHEX() As String Implements iSelravioCrytpto.LastSerialNumberSearchCertHEX
        Get
            On Error Resume Next

            Return LastSearchCert

            Err.Clear()

        End Get

    End Property

    ''' <summary>
    ''' Holds the DER encoding, as hex, of the certificate opened through the CAPICOM path of
    ''' GetPrivateKey. It is empty after a lookup that went through the .NET store.
    ''' </summary>
    Private LastCertString As String

    Private LastX509Cert As X509Certificate = Nothing
    Public ReadOnly Property LastCertHEX() As String Implements iSelravioCrytpto.LastCertHEX
        Get
            On Error Resume Next

            Return LastCertString

            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Chooses a certificate and verifies Signature over an already computed Hash with its public
    ''' key. With no serial and no thumbprint, it uses the first certificate with a private key,
    ''' trying valid ones first. It returns False for hashes of 10 bytes or fewer, when no key is
    ''' found, or when verification throws twice.
    ''' </summary>
    Public ReadOnly Property SignedHashBA_Valid(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal Hash() As Byte, ByVal Signature() As Byte) As Boolean Implements iSelravioCrytpto.SignedHashBA_Valid
        Get

            Dim retBool As Boolean = False
            Dim X509Cert As X509Certificate = Nothing
            Dim PublicKey As RSACryptoServiceProvider = Nothing
            Dim HashOID As String = ""
            Dim hlen As Integer = 0

            ' Defaulting happens in two steps: the first time-valid certificate with a key, and
            ' failing that any certificate with a key.
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , True)
            End If
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , False)
            End If
            ' The hash OID is inferred from the length alone: 16 bytes map to MD5, 20 to SHA1, 32
            ' to SHA256, 48 to SHA384 and 64 to SHA512. For example, a 32-byte digest from
            ' Hash(..., SHA256) gets the SHA256 OID. Any other length over 10 bytes is passed with
            ' an empty OID.
            hlen = Hash.Length

            If hlen > 10 Then
                Select Case hlen
                    Case 16
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("MD5")
                    Case 20
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA1")
                    Case 32
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA256")
                    Case 48
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA384")
                    Case 64
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA512")
                    Case Else
                        HashOID = ""
                End Select

                ' GetPublicKey only consults the .NET lookup through CertObj, never the CAPICOM
                ' stores.
                If GetPublicKey(SerialNumber:=SerialNumber, FingerPrint:=FingerPrint, X509Cert:=X509Cert, PublicKey:=PublicKey) Then
                    If Not PublicKey Is Nothing Then
                        Try
                            ' A successful verification records the certificate as LastX509Cert,
                            ' and Clear releases the provider.
                            retBool = PublicKey.VerifyHash(Hash, HashOID, Signature)
                            LastX509Cert = X509Cert
                            PublicKey.Clear()
                        Catch ex As Exception
                            Dim e1 As String = ex.Message
                            Dim e2 As String = ""
                            Try
                                ' The retry opens a fresh provider on the same key container and
                                ' key number as the certificate's key, then verifies again.
                                Dim CSPPars As New Security.Cryptography.CspParameters
                                CSPPars.KeyContainerName = PublicKey.CspKeyContainerInfo.KeyContainerName
                                CSPPars.KeyNumber = PublicKey.CspKeyContainerInfo.KeyNumber
                                Dim pub As New System.Security.Cryptography.RSACryptoServiceProvider(CSPPars)
                                retBool = pub.VerifyHash(Hash, HashOID, Signature)
                                pub.Clear()
                                pub = Nothing
                                PublicKey.Clear()
                                PublicKey = Nothing
                            Catch ex2 As Exception
                                ' The two messages are logged only when the retry fails as well.
                                e2 = ex2.Message
                                PlainHelper.Logge("Verify Error 1: " & e1, False, "")
                                PlainHelper.Logge("Verify Error 2: " & e2, False, "")
                            End Try
                        End Try
                    Else
                        PlainHelper.Logge("Validation key not referenced", False, "")
                    End If
                End If
            End If
            If Not PublicKey Is Nothing Then
                PublicKey = Nothing
            End If
            If Not X509Cert Is Nothing Then
                X509Cert = Nothing
            End If
            Err.Clear()
            Return retBool
        End Get
    End Property
    ''' <summary>
    ''' Holds the thumbprint of the certificate GetPrivateKey last matched in a CAPICOM store.
    ''' SignHashBA falls back to it when the caller gives no thumbprint.
    ''' </summary>
    Dim lastPrivateKeyFinger As String = ""
    ''' <summary>
    ''' Signs an already computed hash and returns the signature, or an empty array. The key comes
    ''' from GetPrivateKey. When no usable RSA provider results, signing is passed by thumbprint to
    ''' a Crypto routine, with the PIN cached first. Hashes of 10 bytes or fewer are never signed.
    ''' </summary>
    Public ReadOnly Property SignHashBA(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal Hash() As Byte) As Byte() Implements iSelravioCrytpto.SignHashBA
        Get
            Dim X509Cert As X509Certificate = Nothing
            Dim PrivateKey As RSACryptoServiceProvider = Nothing
            Dim HashOID As String = ""
            Dim hlen As Integer = 0
            Dim dummy(-1) As Byte
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , True)
            End If
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , False)
            End If
            Dim RetByte() As Byte = dummy
            hlen = Hash.Length
            If hlen > 10 Then
                Select Case hlen
                    Case 16
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("MD5")
                    Case 20
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA1")
                    Case 32
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA256")
                    Case 48
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA384")
                    Case 64
                        HashOID = Security.Cryptography.CryptoConfig.MapNameToOID("SHA512")
                    Case Else
                        HashOID = ""
                End Select

                ' There are three outcomes. If a key is obtained, it signs the hash itself. If a
                ' reference comes back but the key is Nothing (GetPrivateKeyNET reports success
                ' even then), or if no reference is found, signing goes through the thumbprint
                ' fallback.
                If GetPrivateKey(SerialNumber:=SerialNumber, FingerPrint:=FingerPrint, X509Cert:=X509Cert, PrivateKey:=PrivateKey) Then
                    If PrivateKey Is Nothing Then
                        PlainHelper.Logge("Could not get private key", False, "")
                        ' The fallback needs a thumbprint. When the caller passed only a serial,
                        ' the one GetPrivateKey last matched is used.
                        If FingerPrint = "" And lastPrivateKeyFinger <> "" Then
                            FingerPrint = lastPrivateKeyFinger
                        End If
                        If FingerPrint <> "" Then
                            ' The PIN is stored under the thumbprint with spaces removed. This is
                            ' the same cache key GetPrivateKey and GetPrivateKeyNET read when _PIN
                            ' is empty, so the PIN carries over to later calls.
                            If _PIN <> "" Then PlainHelper.PermCache(Replace(FingerPrint, " ", "")) = _PIN
                            RetByte = Crypto.AloahasignHASH_BA(FingerPrint, Hash)
                        End If
                        ' No need to release since this is a key exchange key 
                        ' and thus just a reference and not really a new key 
                    Else
                        Try
                            ' Signs with the OID derived above, records the certificate and clears
                            ' the provider.
                            RetByte = PrivateKey.SignHash(Hash, HashOID)
                            LastX509Cert = X509Cert
                            PrivateKey.Clear()
                        Catch ex As Exception
                            Dim e1 As String = ex.Message
                            Dim e2 As String = ""
                            Try
                                ' If the first provider throws, a second provider is opened on the
                                ' same container and key number and asked to sign.
                                Dim CSPPars As New Security.Cryptography.CspParameters
                                CSPPars.KeyContainerName = PrivateKey.CspKeyContainerInfo.KeyContainerName
                                CSPPars.KeyNumber = PrivateKey.CspKeyContainerInfo.KeyNumber
                                Dim priv As New System.Security.Cryptography.RSACryptoServiceProvider(CSPPars)
                                RetByte = priv.SignHash(Hash, HashOID)
                                priv.Clear()
                                priv = Nothing
                                PrivateKey.Clear()
                                PrivateKey = Nothing
                            Catch ex2 As Exception
                                e2 = ex2.Message
                                PlainHelper.Logge("Signature Error 1: " & e1, False, "")
                                PlainHelper.Logge("Signature Error 2: " & e2, False, "")
                            End Try
                        End Try
                        ' After the retry path PrivateKey is already Nothing, so this Clear
                        ' applies only to the first-try path.
                        If Not PrivateKey Is Nothing Then
                            PrivateKey.Clear()
                        End If
                    End If
                Else
                    ' This branch runs when GetPrivateKey reports failure, and it uses the same
                    ' thumbprint fallback as above.
                    PlainHelper.Logge("Could not get reference to private key", False, "")
                    If FingerPrint = "" And lastPrivateKeyFinger <> "" Then
                        FingerPrint = lastPrivateKeyFinger
                    End If
                    If FingerPrint <> "" Then
                        If _PIN <> "" Then PlainHelper.PermCache(Replace(FingerPrint, " ", "")) = _PIN
                        RetByte = Crypto.AloahasignHASH_BA(FingerPrint, Hash)
                    End If
                End If
            End If
            PrivateKey = Nothing
            X509Cert = Nothing
            Err.Clear()
            Return RetByte
        End Get
    End Property


    ''' <summary>
    ''' Decrypts InputData with the RSA private key of the selected certificate. DoNotUsePKCS1 goes
    ''' straight to the fOAEP argument of RSACryptoServiceProvider.Decrypt, so True means OAEP
    ''' padding and False means PKCS#1 v1.5. Any failure returns an empty array.
    ''' </summary>
    Public ReadOnly Property DecryptPrivateKeyBA(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal InputData() As Byte, Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte() Implements iSelravioCrytpto.DecryptPrivateKeyBA
        Get
            Dim X509Cert As X509Certificate = Nothing
            Dim PrivateKey As RSACryptoServiceProvider = Nothing
            Dim tmp() As Byte = New Byte(-1) {}
            Dim RetByte() As Byte = tmp
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , True)
            End If
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , False)
            End If
            If GetPrivateKey(SerialNumber:=SerialNumber, FingerPrint:=FingerPrint, X509Cert:=X509Cert, PrivateKey:=PrivateKey) Then
                Try
                    RetByte = PrivateKey.Decrypt(InputData, DoNotUsePKCS1)
                    LastX509Cert = X509Cert
                Catch ex As Exception
                    PlainHelper.Logge("DecryptPrivateKeyBA Error: " & ex.Message, False, "")
                End Try
            Else
                PlainHelper.Logge("could not reference key!", False, "")
            End If
            ' Clear releases the provider's handle on the key container whether or not decryption
            ' succeeded.
            If PrivateKey IsNot Nothing Then PrivateKey.Clear()
            PrivateKey = Nothing
            X509Cert = Nothing
            Err.Clear()
            Return RetByte
        End Get
    End Property

    ''' <summary>
    ''' Encrypts InputData with the selected certificate's RSA key, passing DoNotUsePKCS1 as the
    ''' fOAEP flag just as DecryptPrivateKeyBA does. The key is loaded through GetPrivateKey, so the
    ''' certificate's private key must be reachable even though only its public part is used.
    ''' Failure returns an empty array.
    ''' </summary>
    Public ReadOnly Property EncryptPublicKeyBA(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal InputData() As Byte, Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte() Implements iSelravioCrytpto.EncryptPublicKeyBA
        Get
            Dim X509Cert As X509Certificate = Nothing
            Dim PrivateKey As RSACryptoServiceProvider = Nothing
            Dim tmp() As Byte = New Byte(-1) {}
            Dim RetByte() As Byte = tmp
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , True)
            End If
            If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert(, , , False)
            End If
            If GetPrivateKey(SerialNumber:=SerialNumber, FingerPrint:=FingerPrint, X509Cert:=X509Cert, PrivateKey:=PrivateKey) Then
                Try
                    RetByte = PrivateKey.Encrypt(InputData, DoNotUsePKCS1)
                    LastX509Cert = X509Cert
                Catch ex As Exception
                    PlainHelper.Logge("EncryptPublicKeyBA Error: " & ex.Message, False, "")
                End Try
            Else
                PlainHelper.Logge("could not reference key!", False, "")
            End If
            If PrivateKey IsNot Nothing Then PrivateKey.Clear()
            PrivateKey = Nothing
            X509Cert = Nothing
            Err.Clear()
            Return RetByte
        End Get
    End Property


    ''' <summary>
    ''' Looks the certificate up through CertObj and returns its RSA public key. With both
    ''' identifiers empty, it returns False without any lookup.
    ''' </summary>
    Public Function GetPublicKeyNET(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PublicKey As RSACryptoServiceProvider) As Boolean Implements iSelravioCrytpto.GetPublicKeyNET
        On Error Resume Next

        Dim c As X509Certificate2 = Nothing
        Dim findup As Boolean = False


        If SerialNumber <> "" Or FingerPrint <> "" Then
            Err.Clear()

            c = CertObj(SerialNumber, FingerPrint)

            ' If CertObj returns Nothing, reading Subject raises an error and Resume Next carries
            ' on into the block. The Err.Number test is what keeps a missing certificate from
            ' being reported as found.
            If c.Subject <> "" Then
                If Err.Number = 0 Then
                    X509Cert = c
                    PublicKey = c.PublicKey.Key()
                    findup = True


                End If
            End If

        End If
        Err.Clear()
        Return findup
    End Function
    ''' <summary>
    ''' Same lookup as GetPublicKeyNET, but it hands back the certificate's PrivateKey. findup
    ''' becomes True whenever the certificate is found, even if PrivateKey turns out to be Nothing,
    ''' which is why SignHashBA checks for Nothing after a True result.
    ''' </summary>
    Public Function GetPrivateKeyNET(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean Implements iSelravioCrytpto.GetPrivateKeyNET
        On Error Resume Next
        Dim c As X509Certificate2 = Nothing
        Dim findup As Boolean = False


        If SerialNumber <> "" Or FingerPrint <> "" Then
            Err.Clear()

            c = CertObj(SerialNumber, FingerPrint)

            ' As in GetPublicKeyNET, a Nothing certificate makes Subject fail, and the Err.Number
            ' check below stops the assignments.
            If c.Subject <> "" Then
                If Err.Number = 0 Then
                    X509Cert = c
                    PrivateKey = c.PrivateKey


                    findup = True

                    If FingerPrint <> "" Then
                        If _PIN = "" Then
                            ' A PIN cached under the thumbprint (spaces removed) is loaded only
                            ' when none is set yet.
                            _PIN = PlainHelper.PermCache(Replace(FingerPrint, " ", ""))
                            If _PIN <> "" Then
                                ' Assigning through the PIN property rebuilds _sPIN from the
                                ' cached text, so the plain and secure copies agree.
                                PIN = _PIN
                            End If

                        End If

                    End If

                End If
            End If
        End If
        Err.Clear()
        Return findup
    End Function

    ''' <summary>
    ''' Only wraps GetPublicKeyNET, so public keys never come through CAPICOM.
    ''' </summary>
    Public Function GetPublicKey(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PublicKey As RSACryptoServiceProvider) As Boolean Implements iSelravioCrytpto.GetPublicKey
        On Error Resume Next
        Dim retBool As Boolean = GetPublicKeyNET(SerialNumber, FingerPrint, X509Cert, PublicKey)
        Err.Clear()
        Return retBool
    End Function

    ''' <summary>
    ''' Resolves a certificate's RSA private key in stages. With no PIN it tries the .NET lookup
    ''' first. Failing that, or when a PIN is set, it searches the CAPICOM My stores of CurrentUser
    ''' and then LocalMachine, matching by serial or thumbprint. A CAPICOM match is opened as a
    ''' CspParameters container, with the provider substituted or swapped and the key number
    ''' retried. Only the CAPICOM path records LastX509Cert, LastPublicKey and LastCertString.
    ''' </summary>
    Public Function GetPrivateKey(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean Implements iSelravioCrytpto.GetPrivateKey
        On Error Resume Next

        Dim objStore = Nothing
        Dim CertStore As String = "My"
        Dim objCertificates = Nothing
        Dim objCertificate = Nothing
        Dim mycert = Nothing
        Dim foundcert As Boolean = False
        Dim CertString As String = ""
        Dim strippers As Char() = {Chr(10), Chr(13), Chr(0)}
        Dim CertByte() As Byte = {}
        Dim PrivKey As CspParameters = Nothing
        Dim KeyNumber As Integer = 0
        Dim altProv As String = ""
        Dim maxloop As Integer = 0
        Dim retbool As Boolean = False

        If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
            SerialNumber = SerialNumberFirstCert(, , , True)
        End If
        If Replace(Trim(SerialNumber), " ", "") = "" And Replace(Trim(FingerPrint), " ", "") = "" Then
            SerialNumber = SerialNumberFirstCert(, , , False)
        End If

        ' These are reset before any lookup. When the .NET path succeeds they stay empty, and
        ' callers such as SignHashBA set LastX509Cert themselves after using the key.
        LastX509Cert = Nothing
        LastPublicKey = ""
        LastCertString = ""
        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
        PlainHelper.Logge("Entering GetPrivate Key: " & SerialNumber & " / " & FingerPrint, False, "")

        If FingerPrint <> "" Then
            If _PIN = "" Then
                _PIN = PlainHelper.PermCache(Replace(FingerPrint, " ", ""))
                If _PIN <> "" Then
                    PIN = _PIN
                End If
            End If
        End If

        'from netstore
        If Trim(_PIN) = "" Then
            retbool = GetPrivateKeyNET(SerialNumber, FingerPrint, X509Cert, PrivateKey)
        Else
            retbool = False
        End If
        If retbool Then
            GetPrivateKey = True
        Else
            ' CAPICOM is late-bound. If it isn't registered, the Open and Certificates calls fail
            ' silently, foundcert stays False, and the LocalMachine search and the .NET retry
            ' follow.
            objStore = CreateObject("CapiCom.Store")
            objStore.Open(CAPICOM_CURRENT_USER_STORE, CertStore, CAPICOM_STORE_OPEN_READ_ONLY)
            objCertificates = objStore.Certificates
            Err.Clear()
            ' Scanning requires at least one certificate and at least one non-blank identifier.
            If objCertificates.count > 0 And (Trim(FingerPrint) <> "" Or Trim(SerialNumber) <> "") Then
                If Err.Number = 0 Then


                    For Each objCertificate In objCertificates


                        If Err.Number = 0 Then
                            If objCertificate.HasPrivateKey = True Then


                                If Trim(objCertificate.serialnumber) <> "" Then
                                    If Err.Number = 0 Then


                                        ' Serials are compared with spaces removed and case
                                        ' ignored. When the serial doesn't match, the thumbprint
                                        ' is compared the same way. On a match, FingerPrint is
                                        ' replaced by the certificate's thumbprint and remembered
                                        ' in lastPrivateKeyFinger for SignHashBA.
                                        If LCase(Replace(SerialNumber, " ", "")) = LCase(Replace(objCertificate.serialnumber, " ", "")) Then
                                            foundcert = True
                                            FingerPrint = objCertificate.Thumbprint
                                            lastPrivateKeyFinger = FingerPrint
                                            PlainHelper.Logge("Found Cert", False, "")
                                            mycert = objCertificate
                                            Exit For

                                        Else

                                            If LCase(Replace(FingerPrint, " ", "")) = LCase(Replace(objCertificate.Thumbprint, " ", "")) Then
                                                foundcert = True
                                                PlainHelper.Logge("Found Cert", False, "")
                                                mycert = objCertificate
                                                FingerPrint = objCertificate.Thumbprint
                                                lastPrivateKeyFinger = FingerPrint

                                                Exit For
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Else
                            ' Any error while scanning ends the loop rather than risking a match
                            ' on a half-read certificate.
                            Exit For
                        End If
                    Next
                End If
            End If

            ' The LocalMachine store is searched only when the CurrentUser store had no match,
            ' using the same matching rules.
            If foundcert = False Then
                objStore.close()
                objStore = Nothing
                objCertificates = Nothing
                Err.Clear()
                objStore = CreateObject("CapiCom.Store")
                objStore.Open(CAPICOM_LOCAL_MACHINE_STORE, CertStore, CAPICOM_STORE_OPEN_READ_ONLY)
                objCertificates = objStore.Certificates
                Err.Clear()
                If objCertificates.count > 0 And (Trim(FingerPrint) <> "" Or Trim(SerialNumber) <> "") Then
                    If Err.Number = 0 Then

                        For Each objCertificate In objCertificates

                            If Err.Number = 0 Then
                                If objCertificate.HasPrivateKey = True Then


                                    If Trim(objCertificate.serialnumber) <> "" Then
                                        If Err.Number = 0 Then


                                            If LCase(Replace(SerialNumber, " ", "")) = LCase(Replace(objCertificate.serialnumber, " ", "")) Then
                                                foundcert = True
                                                FingerPrint = objCertificate.Thumbprint
                                                lastPrivateKeyFinger = FingerPrint
                                                PlainHelper.Logge("Found Cert", False, "")
                                                mycert = objCertificate
                                                Exit For

                                            Else

                                                If LCase(Replace(FingerPrint, " ", "")) = LCase(Replace(objCertificate.Thumbprint, " ", "")) Then
                                                    foundcert = True
                                                    PlainHelper.Logge("Found Cert", False, "")
                                                    mycert = objCertificate
                                                    FingerPrint = objCertificate.Thumbprint
                                                    lastPrivateKeyFinger = FingerPrint

                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            ' With no CAPICOM match, the .NET lookup is tried once more, now with whatever
            ' FingerPrint and SerialNumber hold, and its result is returned.
            If foundcert = False Then
                retbool = GetPrivateKeyNET(SerialNumber, FingerPrint, X509Cert, PrivateKey)
            End If

            If foundcert = True Then


                ' The thumbprint is now known even when only a serial was given, so a PIN cached
                ' under it can be loaded before the container is opened.
                If FingerPrint <> "" Then
                    If _PIN = "" Then
                        _PIN = PlainHelper.PermCache(Replace(FingerPrint, " ", ""))
                        If _PIN <> "" Then
                            PIN = _PIN
                        End If
                    End If
                End If

                Err.Clear()

                ' CAPICOM exports the certificate as Base64 text. Trailing line breaks and NUL
                ' characters are stripped so Convert.FromBase64String accepts it.
                CertString = mycert.Export(CAPICOM_ENCODE_BASE64)


                If CertString <> "" And Err.Number = 0 Then
                    CertString = CertString.TrimEnd(strippers)
                    strippers(0) = Chr(13)
                    strippers(1) = Chr(10)
                    CertString = CertString.TrimEnd(strippers)

                    CertByte = Convert.FromBase64String(CertString)
                    Err.Clear()
                    ' This .NET copy of the certificate supplies the Subject check and the public
                    ' key and DER hex recorded after success.
                    X509Cert = New X509Certificate(CertByte)


                    If Trim(X509Cert.Subject) <> "" And Err.Number = 0 Then

                        ' Two passes are allowed only when the RSA and AES provider is registered.
                        ' The first pass may open the container through it, and the second uses
                        ' the key's own provider.
                        If RSAAESexists Then
                            maxloop = 2
                        Else
                            maxloop = 1
                        End If
                        PlainHelper.Logge("Maxloop: " & maxloop, False, "")
                        ' Each pass builds fresh CspParameters from the CAPICOM key's container
                        ' name, provider and key spec. A pass that opens a provider ends the loop.
                        ' A pass whose key-number retries all fail leaves GetPrivateKey False and
                        ' moves on to the next pass.
                        For i As Integer = 1 To maxloop

                            PrivKey = Nothing
                            PrivKey = New CspParameters
                            ' Grab the key information from the certificate.


                            PrivKey.KeyContainerName = mycert.PrivateKey.ContainerName
                            PlainHelper.Logge("KeyContainerName: " & PrivKey.KeyContainerName, False, "")
                            altProv = mycert.PrivateKey.ProviderName()

                            ' Determine which CryptoAPI provider this key was generated with.


                            If i = 1 Or Not RSAAESexists Then
                                ' This substitution happens only on the first pass. A key from the
                                ' named older enhanced provider is opened through the RSA and AES
                                ' provider; every other key keeps its own provider name and type.
                                If LCase(Trim(altProv)) = LCase(Trim("Microsoft Enhanced Cryptographic Provider v1.0")) And RSAAESexists = True Then

                                    PrivKey.ProviderName = "Microsoft Enhanced RSA and AES Cryptographic Provider"
                                    PrivKey.ProviderType = 24

                                Else

                                    PrivKey.ProviderName = altProv
                                    PrivKey.ProviderType = Convert.ToInt32(mycert.PrivateKey.ProviderType)

                                End If
                            Else

                                PrivKey.ProviderName = altProv
                                PrivKey.ProviderType = Convert.ToInt32(mycert.PrivateKey.ProviderType)
                            End If
                            PlainHelper.Logge("ProviderName: " & PrivKey.ProviderName, False, "")
                            PlainHelper.Logge("ProviderType: " & PrivKey.ProviderType, False, "")
                            ' Determine which key cryptographic key of the of the CryptoAPI provider is in use.


                            Select Case mycert.PrivateKey.KeySpec

                                ' CAPICOM key spec 1 (key exchange) becomes key number 1, and 2
                                ' (signature) becomes key number 2. Any other value defaults to 1.
                                Case CAPICOM_KEY_SPEC_KEYEXCHANGE
                                    PrivKey.KeyNumber = 1
                                    KeyNumber = 1

                                Case CAPICOM_KEY_SPEC_SIGNATURE
                                    PrivKey.KeyNumber = 2
                                    KeyNumber = 2

                                Case Else
                                    PrivKey.KeyNumber = 1
                                    KeyNumber = 1

                            End Select

                            PlainHelper.Logge("KeyNumber: " & KeyNumber, False, "")
                            ' Machine-level keys need UseMachineKeyStore, or the provider looks
                            ' for the container among the user's keys.
                            If mycert.PrivateKey.IsMachineKeyset = True Then
                                PrivKey.Flags = CspProviderFlags.UseMachineKeyStore
                            End If
                            ' With a PIN, the SecureString copy is supplied as the container
                            ' password and NoPrompt is set, so the provider never shows a PIN
                            ' dialog.
                            If _PIN <> "" Then
                                PrivKey.KeyPassword = _sPIN
                                PrivKey.Flags = PrivKey.Flags Or CspProviderFlags.NoPrompt
                            End If
                            PlainHelper.Logge("Flags: " & PrivKey.Flags, False, "")
                            Err.Clear()
                            ' Under Resume Next, a failing constructor leaves Err set and
                            ' PrivateKey unchanged. That state is what the checks below react to.
                            PrivateKey = New RSACryptoServiceProvider(PrivKey)


                            ' If the first key number fails, the other one is tried. If that fails
                            ' too, or gives a key under 100 bits, the first number is tried once
                            ' more. For example, KeySpec 2 tries 2, then 1, then 2 again before
                            ' the pass counts as failed.
                            If Err.Number <> 0 Then
                                PlainHelper.Logge("Problems with Keynumber " & KeyNumber & " Error: " & Err.Number & " : " & Err.Description, False, "")
                                Err.Clear()
                                If KeyNumber = 1 Then
                                    KeyNumber = 2
                                Else
                                    KeyNumber = 1
                                End If
                                PrivKey.KeyNumber = KeyNumber
                                Err.Clear()
                                PrivateKey = New RSACryptoServiceProvider(PrivKey)
                                If Err.Number <> 0 Or PrivateKey.KeySize < 100 Then
                                    PlainHelper.Logge("Problems with Keynumber " & KeyNumber, False, "")
                                    If KeyNumber = 1 Then
                                        KeyNumber = 2
                                    Else
                                        KeyNumber = 1
                                    End If
                                    PrivKey.KeyNumber = KeyNumber
                                    Err.Clear()
                                    PrivateKey = New RSACryptoServiceProvider(PrivKey)
                                    If Err.Number <> 0 Then
                                        PlainHelper.Logge("Problems with Keynumber " & KeyNumber, False, "")
                                        GetPrivateKey = False
                                    Else
                                        PlainHelper.Logge("Got Private Key", False, "")
                                        GetPrivateKey = True
                                        Exit For

                                    End If

                                Else
                                    GetPrivateKey = True
                                    PlainHelper.Logge("Got Private Key", False, "")
                                    Exit For
                                End If
                            Else
                                GetPrivateKey = True
                                PlainHelper.Logge("Got Private Key", False, "")
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                PlainHelper.Logge("No Cert Found", False, "")
            End If
            ' Only a successful CAPICOM-path key records the certificate, its public key hex and
            ' its DER hex for the Last* properties.
            If GetPrivateKey = True Then
                LastX509Cert = X509Cert
                LastPublicKey = PlainHelper.Bytes2hex(X509Cert.GetPublicKey, False)
                LastCertString = PlainHelper.Bytes2hex(X509Cert.Export(X509ContentType.Cert), False)
            End If
            ' The CAPICOM store is closed on both the success and the failure path. After a failed
            ' Open this call fails silently.
            objStore.close()
            objStore = Nothing
            objCertificate = Nothing
            mycert = Nothing
            objCertificates = Nothing
            If retbool Then GetPrivateKey = True
        End If
        Err.Clear()
    End Function


    ''' <summary>
    ''' Reports whether the RSA and AES provider has an Image Path in the registry, and caches the
    ''' answer as "true" or "false" for the object's lifetime. If the provider key is missing,
    ''' OpenSubKey returns Nothing, the GetValue error is skipped, altProv stays empty, and the
    ''' cached answer is "false".
    ''' </summary>
    Private ReadOnly Property RSAAESexists() As Boolean
        Get
            On Error Resume Next
            If RSAAESexistsCache = "true" Or RSAAESexistsCache = "false" Then
                If RSAAESexistsCache = "true" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Dim altProv As String = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography\Defaults\Provider\Microsoft Enhanced RSA and AES Cryptographic Provider", False).GetValue("Image Path")
            Dim AESProviderExists As Boolean = False
            RSAAESexistsCache = "false"
            If altProv <> "" Then
                RSAAESexistsCache = "true"
                AESProviderExists = True
            End If
            Err.Clear()
            Return AESProviderExists
        End Get
    End Property
    ''' <summary>
    ''' This is Nothing until the first RSAAESexists call. Any value other than "true" or "false"
    ''' makes the registry lookup run.
    ''' </summary>
    Dim RSAAESexistsCache As String

    ''' <summary>
    ''' Opens a PFX file, with the password only when one is given, and returns its serial as
    ''' uppercase hex with spaces removed. A missing file, or a file that can't be opened, leaves
    ''' retString unassigned, so Nothing is returned.
    ''' </summary>
    Public ReadOnly Property PFXSerial(ByVal PFXPath As String, ByVal pass As String) As String Implements iSelravioCrytpto.PFXSerial
        Get
            On Error Resume Next
            Dim retString As String
            Dim c As X509Certificate = Nothing

            If File.Exists(PFXPath) Then
                If Trim(pass) = "" Then
                    c = New X509Certificate(PFXPath)
                Else
                    c = New X509Certificate(PFXPath, pass)
                End If
                retString = UCase(Replace(c.GetSerialNumberString, " ", ""))
            End If
            Err.Clear()
            Return retString
        End Get
    End Property
    ''' <summary>
    ''' Sends the hash as hex through the COM object created from the ProgID shown, which POSTs it
    ''' to URL, and converts the response text to bytes. Any failure returns an empty array.
    ''' </summary>
    Public Function makeTSA(Hash() As Byte, Optional URL As String = "http://SelravioTimestamper") As Byte() Implements iSelravioCrytpto.makeTSA
        On Error Resume Next
        Dim ahex As String = ""
        Dim o As Object = Nothing
        Dim str$ = ""
        Dim r() As Byte = {}
        Dim tmpbyte() As Byte = {}
        Dim retByte() As Byte = r

        ahex = PlainHelper.Bytes2hex(Hash, False)

        Err.Clear()

        o = CreateObject("aloahacsp.selravio_csp")

        ' If CreateObject failed, reading info raises an error and Resume Next continues into the
        ' block. The Err.Number test is what stops POSTURL from running in that case.
        If o.info > 0 Then
            o.forcetimestamp = True
            If Err.Number = 0 Then
                str = o.POSTURL(URL, ahex, "")
                tmpbyte = PlainHelper.StrToByteArray(str)
                retByte = tmpbyte
            End If
        End If
        o = Nothing
        Err.Clear()


        Return retByte
    End Function


    ''' <summary>
    ''' Data is encoded as UTF-16LE before signing, so "AB" becomes the bytes 41 00 42 00. A
    ''' verifier must rebuild the same bytes to check a detached signature.
    ''' </summary>
    Public ReadOnly Property CMS_Signature(ByVal CertificateSerialNumber As String, ByVal Data As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte() Implements iSelravioCrytpto.CMS_Signature
        Get
            On Error Resume Next
            Dim UnicodeEncode As New UnicodeEncoding()
            Dim buff() As Byte = UnicodeEncode.GetBytes(Data)
            Dim ret() As Byte
            ret = CMS_Signature(CertificateSerialNumber, buff, HashType, Detached)
            Err.Clear()
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Same as the string overload, but with ASCII encoding, so "AB" becomes 41 42 and characters
    ''' outside ASCII are replaced by '?' before signing.
    ''' </summary>
    Public ReadOnly Property CMS_SignaturePlain(ByVal CertificateSerialNumber As String, ByVal Data As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte() Implements iSelravioCrytpto.CMS_SignaturePlain
        Get
            On Error Resume Next
            Dim AsciiEncoding As New ASCIIEncoding()
            Dim buff() As Byte = AsciiEncoding.GetBytes(Data)
            Dim ret() As Byte
            ret = CMS_Signature(CertificateSerialNumber, buff, HashType, Detached)
            Err.Clear()
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Signs the file's full contents. An empty path, a missing file or an empty file returns an
    ''' empty array.
    ''' </summary>
    Public ReadOnly Property CMS_SignatureFile(ByVal CertificateSerialNumber As String, ByVal FilePath As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte() Implements iSelravioCrytpto.CMS_SignatureFile
        Get
            On Error Resume Next
            Dim retByte() As Byte = New Byte() {}
            Array.Resize(retByte, 0)
            Dim fileByte() As Byte = {}
            If FilePath <> "" Then
                If File.Exists(FilePath) Then
                    fileByte = File.ReadAllBytes(FilePath)
                    If fileByte.Length > 0 Then
                        retByte = CMS_Signature(CertificateSerialNumber, fileByte, HashType, Detached)
                    End If
                End If
            End If
            Return retByte
        End Get
    End Property
    ''' <summary>
    ''' Turns signed attributes off for this call and for every later call on the same instance,
    ''' because the flag is never reset here.
    ''' </summary>
    Public ReadOnly Property VB6Signature(ByVal CertificateSerialNumber As String, ByVal UniCodeData() As Byte, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte() Implements iSelravioCrytpto.VB6Signature
        Get
            On Error Resume Next
            _DoNotIncludeSignedAttributes = True
            Dim retByte() As Byte = CMS_Signature(CertificateSerialNumber, UniCodeData, HashType, Detached)
            Err.Clear()
            Return retByte
        End Get
    End Property

    ''' <summary>
    ''' Builds a CMS/PKCS#7 signature over the bytes with the certificate found by serial, embedding
    ''' the content unless Detached is True. Empty data returns Nothing. Otherwise the result is the
    ''' encoded SignedCms, output from the Crypto path for containers with the tested prefix, or an
    ''' empty array on failure.
    ''' </summary>
    Public ReadOnly Property CMS_Signature(ByVal CertificateSerialNumber As String, ByVal UniCodeData() As Byte, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte() Implements iSelravioCrytpto.CMS_Signature100
        Get
            On Error Resume Next
            Dim certCert As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
            Dim returnByte() As Byte
            If UniCodeData.Length > 0 Then
                Dim ContentInfo As New System.Security.Cryptography.Pkcs.ContentInfo(UniCodeData)
                Dim MySignedCms As System.Security.Cryptography.Pkcs.SignedCms = Nothing
                Dim MySigner As CmsSigner = Nothing
                Dim retbyte() As Byte = {}
                Dim ContainerName As String = ""
                Dim vistafix As Boolean = False

                Dim tmpHashname As String = ""

                Dim dummy1(-1) As Byte
                returnByte = dummy1

                ' From here on, logging goes to DotNetCrypt.log until another member sets the main
                ' log file again.
                PlainHelper.LogFileName = "DotNetCrypt.log"
                PlainHelper.Logge("Entering CMS_Signature with " & UniCodeData.Length() & " data and certificate serial: " & CertificateSerialNumber, False, "")
                Array.Resize(dummy1, 0)
                returnByte = dummy1
                If Replace(CertificateSerialNumber, " ", "").Length > 0 Then
                    Err.Clear()
                    ' FindCert searches the CurrentUser store first and then LocalMachine.
                    certCert = FindCert(CertificateSerialNumber)
                    If certCert Is Nothing Then
                        PlainHelper.LogFileName = "DotNetCrypt.log"
                        PlainHelper.Logge("Could not find certificate with serial: " & CertificateSerialNumber, False, "")
                        returnByte = dummy1
                    Else
                        ' A HashType outside 1 to 5 is resolved from the HashName registry value,
                        ' trying CurrentUser, then LocalMachine, then the Wow6432Node copy, and
                        ' matching on a substring. For example, "SHA-384" gives 3, "SHA512" gives
                        ' 5, and an empty or unrecognised value gives 1. "256" is tested first, so
                        ' a name containing both 256 and 512 resolves to 2.
                        If HashType > 5 Or HashType < 1 Then
                            tmpHashname = Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                            Err.Clear()
                            If tmpHashname = "" Then
                                tmpHashname = Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                Err.Clear()
                            End If
                            If tmpHashname = "" Then
                                tmpHashname = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("HashName")
                                Err.Clear()
                            End If
                            If InStr(tmpHashname, "256") > 0 Then
                                HashType = 2
                            ElseIf InStr(tmpHashname, "384") > 0 Then
                                HashType = 3
                            ElseIf InStr(tmpHashname, "512") > 0 Then
                                HashType = 5
                            ElseIf InStr(tmpHashname, "160") > 0 Then
                                HashType = 4
                            Else
                                HashType = 1
                            End If
                        End If
                        ' Only digests stronger than SHA-1 can take the Crypto path. A container
                        ' name (from the thumbprint) containing the tested prefix marks the key
                        ' for it.
                        If HashType > 1 Then
                            ContainerName = LCase(Trim(Crypto.GetUniqueContainerName(certCert.Thumbprint)))
                            If ContainerName <> "" Then
                                If InStr(ContainerName, "selravio_") > 0 Then
                                    vistafix = True
                                End If
                            End If
                        End If
                        ' Signing goes ahead only when the found certificate's serial equals the
                        ' requested one, ignoring case and spaces. Otherwise returnByte stays
                        ' empty.
                        If Replace(certCert.SerialNumber, " ", "").Length > 0 And Err.Number = 0 Then
                            If LCase(Replace(CertificateSerialNumber, " ", "")) = LCase(Replace(certCert.SerialNumber, " ", "")) Then
                                MySigner = New CmsSigner(certCert)
                                Dim currHash As System.Security.Cryptography.Oid

                                ' Each HashType maps to a digest OID. Cases 1 and 2 also write
                                ' HashName to all three registry keys, so a later call with an
                                ' out-of-range HashType reuses that choice. A key that is missing
                                ' or not writable is skipped silently.
                                Select Case HashType
                                    Case 1
                                        currHash = New Oid("1.3.14.3.2.26")
                                        Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                                        Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                                        Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA1")
                                    Case 2
                                        currHash = New Oid("2.16.840.1.101.3.4.2.1")
                                        Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                                        Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                                        Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA256")
                                    Case 3
                                        currHash = New Oid("2.16.840.1.101.3.4.2.2")
                                    Case 4
                                        currHash = New Oid("1.3.36.3.2.1")
                                    Case 5
                                        currHash = New Oid("2.16.840.1.101.3.4.2.3")
                                    Case 99
                                        tmpHashname = Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                        If tmpHashname = "" Then
                                            tmpHashname = Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                        End If
                                        If tmpHashname = "" Then
                                            tmpHashname = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("HashName")
                                        End If
                                        If InStr(tmpHashname, "256") > 0 Then
                                            currHash = New Oid("2.16.840.1.101.3.4.2.1")
                                        Else
                                            currHash = New Oid("1.3.14.3.2.26")
                                        End If
                                    Case Else
                                        tmpHashname = Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                        If tmpHashname = "" Then
                                            tmpHashname = Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                        End If
                                        If tmpHashname = "" Then
                                            tmpHashname = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("HashName")
                                        End If
                                        If InStr(tmpHashname, "256") > 0 Then
                                            currHash = New Oid("2.16.840.1.101.3.4.2.1")
                                        Else
                                            currHash = New Oid("1.3.14.3.2.26")
                                        End If
                                End Select

                                ' The Crypto path is kept only if the COM hash object can be
                                ' created and its info returns above zero. Otherwise signing falls
                                ' back to SignedCms.
                                If vistafix Then
                                    Err.Clear()
                                    Dim tstHash = CreateObject("aloahacsp.hash")
                                    Err.Clear()
                                    If tstHash Is Nothing Or Err.Number <> 0 Then
                                        vistafix = False
                                    Else
                                        If tstHash.info > 0 Then
                                            If Err.Number <> 0 Then
                                                vistafix = False
                                            End If
                                        Else
                                            vistafix = False
                                        End If
                                    End If
                                End If
                                Err.Clear()
                                If vistafix Then
                                    MySigner = Nothing
                                    ' This path signs through Crypto using the container name, so
                                    ' the CmsSigner built above is dropped.
                                    retbyte = Crypto.CMS_SelravioSignature(UniCodeData, ContainerName, HashType, Detached, "")
                                    returnByte = retbyte
                                Else
                                    If currHash IsNot Nothing Then
                                        MySigner.DigestAlgorithm = currHash
                                    End If

                                    ' A signing-time attribute with the local current time is
                                    ' added unless signed attributes are turned off.
                                    If Not _DoNotIncludeSignedAttributes Then
                                        MySigner.SignedAttributes.Add(New System.Security.Cryptography.Pkcs.Pkcs9SigningTime(DateTime.Now))
                                    End If
                                    If Err.Number = 0 Then

                                        ' The whole chain is tried first. If ComputeSignature
                                        ' fails (silent, so no UI), the signature is rebuilt with
                                        ' only the end certificate.
                                        MySigner.IncludeOption = X509IncludeOption.WholeChain
                                        Err.Clear()
                                        ' With Detached True the content stays out of the encoded
                                        ' message, and the verifier has to supply it.
                                        MySignedCms = New SignedCms(ContentInfo, Detached)
                                        MySignedCms.ComputeSignature(MySigner, True)
                                        If Err.Number = 0 Then
                                            retbyte = MySignedCms.Encode()
                                            returnByte = retbyte
                                        Else
                                            Err.Clear()
                                            MySigner.IncludeOption = X509IncludeOption.EndCertOnly
                                            Err.Clear()
                                            MySignedCms = New SignedCms(ContentInfo, Detached)
                                            MySignedCms.ComputeSignature(MySigner, True)
                                            If Err.Number = 0 Then
                                                retbyte = MySignedCms.Encode()
                                                returnByte = retbyte
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    PlainHelper.LogFileName = "DotNetCrypt.log"
                    PlainHelper.Logge("certificate serial not specified", False, "")
                    returnByte = dummy1

                End If
                MySignedCms = Nothing
            End If
            certCert = Nothing
            Err.Clear()
            Return returnByte
        End Get
    End Property
    ''' <summary>
    ''' Adds a counter-signature to the first SignerInfo of an existing PKCS#7 message and returns
    ''' the whole message re-encoded. Input that can't be decoded, carries no certificates, or whose
    ''' signing certificate can't be found yields an empty array.
    ''' </summary>
    Public ReadOnly Property CounterSign_CMSSignature(ByVal CertificateSerialNumber As String, ByVal PKCS7Data() As Byte, Optional ByVal HashType As Integer = 1) As Byte() Implements iSelravioCrytpto.CounterSign_CMSSignature
        Get
            On Error Resume Next
            Dim AppSignedCms As SignedCms = New SignedCms()
            Dim MySigningCert As X509Certificate2 = Nothing
            Dim MySigner As CmsSigner = Nothing
            Dim retbyte() As Byte = {}

            Dim returnByte() As Byte = retbyte

            Err.Clear()
            If PKCS7Data.Length > 0 Then
                AppSignedCms.Decode(PKCS7Data)
                If AppSignedCms.Certificates.Count > 0 Then
                    If Err.Number = 0 Then
                        MySigningCert = FindCert(CertificateSerialNumber)
                        ' If FindCert returned Nothing, this read fails and Resume Next enters the
                        ' block. The Err.Number test then stops the signing.
                        If Replace(MySigningCert.SerialNumber, " ", "").Length > 0 Then
                            If Err.Number = 0 Then
                                MySigner = New CmsSigner(MySigningCert)
                                Dim currHash As System.Security.Cryptography.Oid
                                Select Case HashType
                                    Case 1
                                        currHash = New Oid("1.3.14.3.2.26")
                                    Case 2
                                        currHash = New Oid("2.16.840.1.101.3.4.2.1")
                                    Case 3
                                        currHash = New Oid("2.16.840.1.101.3.4.2.2")
                                    Case 4
                                        currHash = New Oid("1.3.36.3.2.1")
                                    Case 5
                                        currHash = New Oid("2.16.840.1.101.3.4.2.3")
                                    Case Else
                                        currHash = New Oid("1.3.14.3.2.26")
                                End Select
                                Dim signTime As Pkcs9SigningTime = New Pkcs9SigningTime(DateTime.Now)
                                If Not _DoNotIncludeSignedAttributes Then
                                    MySigner.SignedAttributes.Add(signTime)
                                End If
                                If Err.Number = 0 Then
                                    ' The counter-signature reuses the existing signer's digest
                                    ' algorithm. The HashType-based OID is used only if copying it
                                    ' fails.
                                    MySigner.DigestAlgorithm = AppSignedCms.SignerInfos(0).DigestAlgorithm
                                    If Err.Number <> 0 Then
                                        MySigner.DigestAlgorithm = currHash
                                    End If
                                    Err.Clear()
                                    MySigner.IncludeOption = X509IncludeOption.WholeChain
                                    ' The counter-signature is attempted with the whole chain, and
                                    ' then once with only the end certificate if that fails.
                                    AppSignedCms.SignerInfos(0).ComputeCounterSignature(MySigner)
                                    If Err.Number = 0 Then
                                        retbyte = AppSignedCms.Encode
                                        returnByte = retbyte
                                    Else
                                        MySigner.IncludeOption = X509IncludeOption.EndCertOnly
                                        AppSignedCms.SignerInfos(0).ComputeCounterSignature(MySigner)
                                        If Err.Number = 0 Then
                                            retbyte = AppSignedCms.Encode
                                            returnByte = retbyte
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If


            Return returnByte
        End Get
    End Property

    ''' <summary>
    ''' Turns a .NET certificate collection into a CAPICOM Recipients collection. Each certificate's
    ''' raw DER is imported into a CAPICOM.Certificate and added to a new EnvelopedData's
    ''' recipients. Certificates that fail to import or have a blank serial are skipped. The return
    ''' type is undeclared, so the late-bound Recipients object comes back as Object.
    ''' </summary>
    Private Function Collection2CapiComRecipients(ByVal InputCollection As X509Certificate2Collection)
        On Error Resume Next
        Dim i As Integer = 0
        Dim bytecert As Byte() = {}

        Dim XmitCert = Nothing
        Dim CAPICOMEnvelopedData As Object = CreateObject("CAPICOM.EnvelopedData")

        Dim Recipients = Nothing

        If InputCollection.Count > 0 Then

            For i = 0 To InputCollection.Count - 1
                bytecert = Nothing
                XmitCert = Nothing
                Err.Clear()

                bytecert = InputCollection(i).GetRawCertData
                XmitCert = CreateObject("CAPICOM.Certificate")
                XmitCert.import(bytecert)

                If XmitCert.serialnumber <> "" Then
                    If Err.Number = 0 Then
                        CAPICOMEnvelopedData.Recipients.add(XmitCert)
                    End If
                End If

            Next
        End If
        Recipients = CAPICOMEnvelopedData.Recipients

        bytecert = Nothing
        Err.Clear()

        Return Recipients
    End Function

    ''' <summary>
    ''' When set, AuthenticodeTimeStamp signs with this certificate and FindCert is not consulted.
    ''' </summary>
    Dim _TSACert As X509Certificate2
    Public Property TSACert As X509Certificate2 Implements iSelravioCrytpto.TSACert
        Get
            Return _TSACert
        End Get
        Set(value As X509Certificate2)
            _TSACert = value
        End Set
    End Property
    ''' <summary>
    ''' Answers an Authenticode timestamp request in three steps. It finds the content OID in the
    ''' DER request, takes the octet string that follows it, and signs those bytes as an embedded
    ''' SignedCms. The result is Nothing when the request can't be parsed, an empty array when
    ''' signing fails, and otherwise the encoded message.
    ''' </summary>
    Public ReadOnly Property AuthenticodeTimeStamp(ByVal CertificateSerialNumber As String, ByVal AuthenticodeRequest As Byte(), Optional ByVal HashType As Integer = 1) As Byte() Implements iSelravioCrytpto.AuthenticodeTimeStamp
        Get
            On Error Resume Next
            '06090A2A864886F70D0107028084308180020103310D300B06096086480165030402013000060330050606068801000403033F001418F8C0DBAE23A2053DEC3CC93258C870EEC25DAD20
            ' Hier die SequenceLength auslesen ... dann bis zum Ende lesen 
            '04818CF081895917815588E966B9637AC1220002AF7D49FF2CB706B12C80B3E1A970B0FFA98D25684A0FB2CA6B1671F5002303A8066B4C50F083116153923AFB1113D2AFBC43CC68EDCB4
            'schaun ob die ersten beiden als 04 82 anfangen ... 
            ' wenn 820x4... abschneiden wenn 81 0F4 abschneiden 
            ' wenn 0F4 abschneiden 
            ' dann SequenceLength
            ' HexZahl / 2 = Länge des Codes... 
            ' dann lesen... 
            Dim r() As Byte = {}
            Dim res As Byte() = {}
            Dim SingleCert As X509Certificate2 = Nothing
            Dim AppSignedCms As SignedCms = Nothing
            Dim returnByte() As Byte = {}

            Dim contentLength As Integer = 0
            Dim contentStart As Integer = 0
            Dim pointer As Integer = 0
            ' HashName and AuthenticodeHashAlgo only matter when the caller leaves HashType at 1.
            Dim Hashname As String = PlainHelper.RegistryValueHKLM_and_HKCU("Software\Selravio\CSP", "HashName", False)
            Dim AuthenticodeHashName As String = PlainHelper.RegistryValueHKLM_and_HKCU("Software\Selravio\TSA", "AuthenticodeHashAlgo", False)
            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            PlainHelper.Logge("Entering AuthenticodeTimeStamp: " & CertificateSerialNumber, False, "")
            ' An empty serial falls back to the first timestamping certificate (valid ones first),
            ' and then to the PFX_Serial registry value.
            If CertificateSerialNumber = "" Then
                CertificateSerialNumber = SerialNumberFirstTimeStampingCert(False)
            End If
            If CertificateSerialNumber = "" Then
                CertificateSerialNumber = PlainHelper.RegistryValueHKLM_and_HKCU("Software\Selravio\TSA", "PFX_Serial", False)
            End If
            PlainHelper.Logge("CertificateSerialNumber: " & CertificateSerialNumber, False, "")
            PlainHelper.WriteEventLog("Authenticode Serial Number: " & CertificateSerialNumber, "Selravio", EventLogEntryType.Information, 0)
            ' The scan looks for an OID element with tag 06, length 09 and the fixed nine content
            ' bytes. The upper bound Length - 10 keeps i + 10 inside the array. Bytes i to i + 10
            ' make up that element, i + 11 is treated as the next element's tag, and pointer lands
            ' on its first length byte.
            For i As Integer = 1 To AuthenticodeRequest.Length - 10
                If AuthenticodeRequest(i) = &H6 Then
                    If AuthenticodeRequest(i + 1) = &H9 Then
                        If AuthenticodeRequest(i + 2) = &H2A Then
                            If AuthenticodeRequest(i + 3) = &H86 Then
                                If AuthenticodeRequest(i + 4) = &H48 Then
                                    If AuthenticodeRequest(i + 5) = &H86 Then
                                        If AuthenticodeRequest(i + 6) = &HF7 Then
                                            If AuthenticodeRequest(i + 7) = &HD Then
                                                If AuthenticodeRequest(i + 8) = &H1 Then
                                                    If AuthenticodeRequest(i + 9) = &H7 Then
                                                        If AuthenticodeRequest(i + 10) = &H1 Then
                                                            pointer = i + 12
                                                            Exit For

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' This decodes a DER length. 82 means the next two bytes give the length, 81 means the
            ' next byte does, and any other byte is the length itself. For example, 82 01 0F gives
            ' 271 bytes starting at pointer + 3, and 30 gives 48 bytes starting at pointer + 1.
            If pointer > 0 And pointer < AuthenticodeRequest.Length Then
                contentStart = 0
                contentLength = 0

                Select Case AuthenticodeRequest(pointer)
                    Case &H82
                        If pointer + 2 < AuthenticodeRequest.Length Then
                            contentLength = Val("&H" & Right("00" & Hex(AuthenticodeRequest(pointer + 1)), 2) & Right("00" & Hex(AuthenticodeRequest(pointer + 2)), 2))
                            contentStart = pointer + 3
                        End If
                    Case &H81
                        If pointer + 1 < AuthenticodeRequest.Length Then
                            contentLength = Val("&H" & Right("00" & Hex(AuthenticodeRequest(pointer + 1)), 2))
                            contentStart = pointer + 2
                        End If
                    Case Else
                        contentLength = Val("&H" & Right("00" & Hex(AuthenticodeRequest(pointer)), 2))
                        contentStart = pointer + 1
                End Select
                ' The element's content is copied into r only when the decoded length fits inside
                ' the request. Otherwise r stays empty and the octet-string check below logs a
                ' failure.
                If contentLength > 0 And contentStart > 0 And contentStart + contentLength <= AuthenticodeRequest.Length Then
                    ReDim r(contentLength - 1)
                    Buffer.BlockCopy(AuthenticodeRequest, contentStart, r, 0, r.Length)
                Else
                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                    PlainHelper.Logge("request length invalid", False, "")
                End If
            Else
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("Pos not found", False, "")
                PlainHelper.WriteEventLog("Authenticode Pos not found", "Selravio", EventLogEntryType.Error, 0)
            End If

            ' The content must begin with the octet-string tag 04, and it is decoded with the same
            ' length rules. For example, 04 81 8C gives contentLength 140 and contentStart 3, so res
            ' is r(3) through r(142).
            If r.Length > 1 AndAlso r(0) = &H4 Then
                contentStart = 0
                contentLength = 0

                Select Case r(1)
                    Case &H82
                        If r.Length > 3 Then
                            contentLength = Val("&H" & Right("00" & Hex(r(2)), 2) & Right("00" & Hex(r(3)), 2))
                            contentStart = 4
                        End If
                    Case &H81
                        If r.Length > 2 Then
                            contentLength = Val("&H" & Right("00" & Hex(r(2)), 2))
                            contentStart = 3
                        End If
                    Case Else
                        contentLength = Val("&H" & Right("00" & Hex(r(1)), 2))
                        contentStart = 2
                End Select
                If contentLength > 0 And contentStart > 0 And contentStart + contentLength <= r.Length Then
                    ReDim res(contentLength - 1)
                    Buffer.BlockCopy(r, contentStart, res, 0, res.Length)
                Else
                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                    PlainHelper.Logge("request content length invalid", False, "")
                End If
            Else
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("request 0 not 4", False, "")
                PlainHelper.WriteEventLog("request 0 not 4", "Selravio", EventLogEntryType.Error, 0)
            End If

            Err.Clear()

            ' Requests whose octet-string content is 10 bytes or shorter are rejected.
            If res.Length > 10 Then
                If Err.Number = 0 Then
                    ' Each test requires HashType still to be 1, so the first match wins. HashName
                    ' values "sha256", "sha-256" or "256" give 2. Otherwise an
                    ' AuthenticodeHashAlgo of "2" to "5" gives that number. For example, HashName
                    ' "SHA256" with AuthenticodeHashAlgo "5" yields 2.
                    If HashType = 1 And Trim(LCase(Hashname)) = "sha256" Then
                        HashType = 2
                    End If
                    If HashType = 1 And Trim(LCase(Hashname)) = "sha-256" Then
                        HashType = 2
                    End If
                    If HashType = 1 And Trim(LCase(Hashname)) = "256" Then
                        HashType = 2
                    End If
                    If HashType = 1 And Trim(LCase(AuthenticodeHashName)) = "2" Then
                        HashType = 2
                    End If
                    If HashType = 1 And Trim(LCase(AuthenticodeHashName)) = "3" Then
                        HashType = 3
                    End If
                    If HashType = 1 And Trim(LCase(AuthenticodeHashName)) = "4" Then
                        HashType = 4
                    End If
                    If HashType = 1 And Trim(LCase(AuthenticodeHashName)) = "5" Then
                        HashType = 5
                    End If
                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                    PlainHelper.Logge("Hashtype: " & HashType, False, "")
                    PlainHelper.WriteEventLog("Authenticode Hashtype: " & HashType, "Selravio", EventLogEntryType.Information, 0)
                    ' The result is an empty array from here on, replaced only by a successful
                    ' signature.
                    AuthenticodeTimeStamp = returnByte
                    If Err.Number = 0 And r.Length > 10 Then
                        If Err.Number = 0 Then
                            ' A configured _TSACert always takes precedence. A serial is used only
                            ' when no TSACert has been set.
                            If Trim(CertificateSerialNumber) <> "" And _TSACert Is Nothing Then
                                SingleCert = FindCert(CertificateSerialNumber)
                            Else
                                SingleCert = _TSACert
                            End If
                            If Replace(SingleCert.SerialNumber, " ", "").Length > 0 Then
                                Dim MySigner As CmsSigner = New CmsSigner(SingleCert)
                                Dim currHash As System.Security.Cryptography.Oid
                                Select Case HashType
                                    Case 1
                                        currHash = New Oid("1.3.14.3.2.26")
                                    Case 2
                                        currHash = New Oid("2.16.840.1.101.3.4.2.1")
                                    Case 3
                                        currHash = New Oid("2.16.840.1.101.3.4.2.2")
                                    Case 4
                                        currHash = New Oid("1.3.36.3.2.1")
                                    Case 5
                                        currHash = New Oid("2.16.840.1.101.3.4.2.3")
                                    Case Else
                                        currHash = New Oid("1.3.14.3.2.26")
                                End Select
                                MySigner.DigestAlgorithm = currHash
                                Dim signTime As Pkcs9SigningTime = New Pkcs9SigningTime(DateTime.Now)
                                If Not _DoNotIncludeSignedAttributes Then
                                    MySigner.SignedAttributes.Add(signTime)
                                End If
                                If Err.Number = 0 Then
                                    MySigner.IncludeOption = X509IncludeOption.WholeChain
                                    Err.Clear()
                                    ' The octet-string bytes are wrapped as data content twice, so
                                    ' the signature covers exactly those bytes.
                                    Dim requestInfo As ContentInfo = New ContentInfo(res)
                                    Dim contentInfoAsn = New ContentInfo(requestInfo.Content)
                                    If Err.Number <> 0 Then
                                        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                        PlainHelper.Logge("Error in adding content: " & Err.Description, False, "")
                                        PlainHelper.WriteEventLog("Error in adding content: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)
                                    End If
                                    ' Detached is False here, so the signed content is embedded in
                                    ' the returned SignedCms.
                                    AppSignedCms = New SignedCms(contentInfoAsn, False)
                                    AppSignedCms.ComputeSignature(MySigner, True)
                                    If Err.Number = 0 Then
                                        returnByte = AppSignedCms.Encode()
                                        AuthenticodeTimeStamp = returnByte
                                    Else
                                        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                        PlainHelper.Logge("Error in Compute Signature: " & Err.Description, False, "")
                                        PlainHelper.WriteEventLog("Error in Compute Signature: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)
                                        Err.Clear()
                                        ' If signing with the whole chain fails, it is retried
                                        ' with only the end certificate, and both failures are
                                        ' logged.
                                        MySigner.IncludeOption = X509IncludeOption.EndCertOnly
                                        Err.Clear()
                                        AppSignedCms = New SignedCms(contentInfoAsn, False)
                                        AppSignedCms.ComputeSignature(MySigner, True)
                                        If Err.Number = 0 Then
                                            returnByte = AppSignedCms.Encode()
                                            AuthenticodeTimeStamp = returnByte
                                        Else

                                            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                            PlainHelper.Logge("Error in Compute Signature again: " & Err.Description, False, "")
                                            PlainHelper.WriteEventLog("Error in Compute Signature again: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)

                                        End If
                                    End If

                                Else
                                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                    PlainHelper.Logge("Error adding signing time: " & Err.Description, False, "")
                                    PlainHelper.WriteEventLog("Error adding signing time: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)
                                End If

                            Else
                                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                PlainHelper.Logge("Signcert Serialnumber too short", False, "")
                                PlainHelper.WriteEventLog("Signcert Serialnumber too short", "Selravio", EventLogEntryType.Error, 0)
                            End If
                        End If
                    End If
                End If
            Else
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("request too short", False, "")

            End If
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Tries the CurrentUser store and falls back to LocalMachine when nothing, or a certificate
    ''' with a blank serial, comes back. An exception also falls back to LocalMachine. A Nothing or
    ''' empty serial returns Nothing.
    ''' </summary>
    Private ReadOnly Property FindCert(ByVal CertificateSerialNumber As String) As X509Certificate2
        Get
            If CertificateSerialNumber Is Nothing Then
                CertificateSerialNumber = ""
            End If
            If CertificateSerialNumber <> "" Then
                Try
                    Dim Erg As X509Certificate2 = Nothing
                    Erg = FindCertInStore(CertificateSerialNumber, False)
                    If Erg Is Nothing Then
                        Erg = FindCertInStore(CertificateSerialNumber, True)
                    Else
                        If Trim(Erg.SerialNumber) = "" Then
                            Erg = FindCertInStore(CertificateSerialNumber, True)
                        End If
                    End If
                    FindCert = Erg
                Catch ex As Exception
                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                    PlainHelper.Logge("Problem: " & ex.Message, False, "")
                    FindCert = FindCertInStore(CertificateSerialNumber, True)
                End Try
            Else
                FindCert = Nothing
            End If
            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            PlainHelper.Logge("Leaving FindCert Property", False, "")
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Searches the My store at the chosen location for a serial. It tries X509Store's
    ''' FindBySerialNumber first (spaces removed), and scans every certificate itself when that
    ''' finds nothing.
    ''' </summary>
    Private ReadOnly Property FindCertInStore(ByVal CertificateSerialNumber As String, Optional ByVal UseLocalMachineStore As Boolean = False) As X509Certificate2
        Get
            On Error Resume Next
            Dim NotFound As Boolean = False
            Dim foundserialname As String = ""

            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            PlainHelper.Logge("Entering FindCert: " & CertificateSerialNumber, False, "")
            Err.Clear()
            If Err.Number <> 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("Error1: " & Err.Description, False, "")
            End If
            Err.Clear()
            Dim SLoc As StoreLocation
            If Not UseLocalMachineStore Then
                SLoc = StoreLocation.CurrentUser
            Else
                SLoc = StoreLocation.LocalMachine
            End If
            Dim MyStore As New X509Store(StoreName.My, SLoc)
            If Err.Number <> 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("Error2: " & Err.Description, False, "")
            End If
            Err.Clear()

            Dim tmpCertificates As X509Certificate2Collection = Nothing
            Dim SingleCert As X509Certificate2 = Nothing
            Dim retCert As X509Certificate2 = Nothing

            MyStore.Open(OpenFlags.ReadOnly)
            If Err.Number <> 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("Error3: " & Err.Description, False, "")
            End If
            Err.Clear()
            tmpCertificates = MyStore.Certificates.Find(X509FindType.FindBySerialNumber, Replace(CertificateSerialNumber, " ", ""), False)
            ' When the Find call returns nothing, the full scan below runs.
            If tmpCertificates Is Nothing Then
                NotFound = True
            Else
                If tmpCertificates.Count < 1 Then
                    NotFound = True
                End If
            End If
            If NotFound Then
                tmpCertificates = MyStore.Certificates
                If Not tmpCertificates Is Nothing Then
                    Dim tmpCertificatesExt As X509Certificate2Collection = New X509Certificate2Collection
                    For Each UniCert As X509Certificate2 In tmpCertificates
                        If Not UniCert Is Nothing Then
                            foundserialname = ""
                            Err.Clear()
                            foundserialname = LCase(Replace(Trim(UniCert.SerialNumber), " ", ""))
                            If foundserialname Is Nothing Then
                                foundserialname = ""
                            End If
                            If foundserialname <> "" Then
                                If Err.Number = 0 Then
                                    ' The scan compares the certificate's lowercased, trimmed,
                                    ' space-free serial with the lowercased, trimmed input. After
                                    ' the scan tmpCertificates holds the match, or nothing.
                                    If LCase(Trim(foundserialname)) = LCase(Trim(CertificateSerialNumber)) Then
                                        tmpCertificatesExt.Add(UniCert)
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                    tmpCertificates = tmpCertificatesExt
                End If
            End If

            ' A single candidate is returned as it is. With several, the first whose serial equals
            ' the input ignoring case and spaces is returned. With none, retCert stays Nothing.
            If tmpCertificates.Count = 1 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("Only one cert", False, "")

                retCert = tmpCertificates.Item(0)

            ElseIf tmpCertificates.Count > 1 And Err.Number = 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("More than one cert", False, "")

                For Each SingleCert In tmpCertificates
                    Err.Clear()
                    If Trim(Replace(SingleCert.SerialNumber, " ", "")) <> "" Then


                        If UCase(Trim(Replace(SingleCert.SerialNumber, " ", ""))) = UCase(Trim(Replace(CertificateSerialNumber, " ", ""))) Then
                            retCert = SingleCert
                            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                            PlainHelper.Logge("Found Cert", False, "")
                            Exit For


                        End If
                    End If
                Next
            Else
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                PlainHelper.Logge("Did not find any certificate", False, "")
            End If
            MyStore.Close()
            MyStore = Nothing
            tmpCertificates = Nothing
            SingleCert = Nothing
            Err.Clear()
            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            ' When retCert is Nothing, reading its SerialNumber fails. Resume Next skips the log
            ' line, and the next check logs the error text instead.
            PlainHelper.Logge("Leaving FindCert: " & retCert.SerialNumber, False, "")
            If Err.Number <> 0 Then
                PlainHelper.Logge("Leaving FindCert with error: " & Err.Description, False, "")
            End If
            Err.Clear()
            Return retCert
        End Get
    End Property

    ''' <summary>
    ''' Passes to PlainHelper.WriteEventLog. EType carries an EventLogEntryType value as an Integer
    ''' so COM clients can pass a plain number.
    ''' </summary>
    Public Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As Integer = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0) Implements iSelravioCrytpto.WriteEventLog
        On Error Resume Next
        PlainHelper.WriteEventLog(Value, AModule, EType, EventID)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Delegates to Crypto.CertBA. Errors are swallowed, and whatever ret holds is returned.
    ''' </summary>
    Public ReadOnly Property CertBA(ByVal SerialNumber As String, ByVal finger As String) As Byte() Implements iSelravioCrytpto.CertBA
        Get
            On Error Resume Next
            Dim ret() As Byte = Crypto.CertBA(SerialNumber, finger)
            Err.Clear()
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Delegates to Crypto.CertObj. GetPublicKeyNET and GetPrivateKeyNET get their certificate
    ''' through this property, so its lookup rules decide what they can find.
    ''' </summary>
    Public ReadOnly Property CertObj(ByVal SerialNumber As String, ByVal finger As String) As X509Certificate2 Implements iSelravioCrytpto.CertObj
        Get
            On Error Resume Next
            Dim ret As X509Certificate2 = Crypto.CertObj(SerialNumber, finger)
            Err.Clear()
            Return ret
        End Get
    End Property


End Class

''' <summary>
''' The COM interface of SelravioCrypto: every member that the class marks Implements iSelravioCrytpto.
''' </summary>
Public Interface iSelravioCrytpto
    Function info() As Integer
    WriteOnly Property DoNotIncludeSignedAttributes() As Boolean
    ''' <summary>
    ''' Write-only, so callers can't read back what they set. Crypto.AloahasignHASH_BA takes its PIN
    ''' from PermCache under the thumbprint with spaces removed, and OpenKey ignores an empty PIN.
    ''' </summary>
    WriteOnly Property PIN() As String
    ReadOnly Property SerialNumberFirstTimeStampingCert(Optional ByVal ValidOnly As Boolean = False) As String
    ReadOnly Property SerialNumberFirstCert(Optional ByVal OIDstr As String = "", Optional ByVal IssuerString As String = "", Optional ByVal CertNameString As String = "", Optional ByVal ValidOnly As Boolean = False) As String
    Sub test()
    ReadOnly Property Hash(ByVal String2Hash As String, Optional ByVal HashType As Integer = SelravioCrypto.HashTypes.SHA1) As Byte()
    ReadOnly Property LastCert() As X509Certificate
    ReadOnly Property LastPublicKeyHEX() As String
    ReadOnly Property LastSerialNumberSearchCertHEX() As String
    ReadOnly Property LastCertHEX() As String
    ReadOnly Property SignedHashBA_Valid(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal Hash() As Byte, ByVal Signature() As Byte) As Boolean
    ''' <summary>
    ''' Hash is a finished digest, not the data. In Crypto.AloahasignHASH_BA the digest length picks
    ''' the OID: 16 bytes MD5, 20 SHA1, 32 SHA256, 48 SHA384, 64 SHA512; any other length leaves the
    ''' OID empty.
    ''' </summary>
    ReadOnly Property SignHashBA(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal Hash() As Byte) As Byte()
    ReadOnly Property DecryptPrivateKeyBA(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal InputData() As Byte, Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte()
    ReadOnly Property EncryptPublicKeyBA(ByVal SerialNumber As String, ByVal FingerPrint As String, ByVal InputData() As Byte, Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte()
    ''' <summary>
    ''' These four share one signature, returning the certificate and key through the ByRef
    ''' arguments besides the Boolean.
    ''' </summary>
    Function GetPublicKeyNET(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PublicKey As RSACryptoServiceProvider) As Boolean
    Function GetPrivateKeyNET(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean
    Function GetPublicKey(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PublicKey As RSACryptoServiceProvider) As Boolean
    Function GetPrivateKey(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean
    ReadOnly Property PFXSerial(ByVal PFXPath As String, ByVal pass As String) As String
    Function makeTSA(Hash() As Byte, Optional URL As String = "http://SelravioTimestamper") As Byte()
    ''' <summary>
    ''' In Crypto.CMS_SelravioSignature HashType indexes a table whose slot 0 repeats slot 1, so 1
    ''' to 5 give SHA1, SHA256, SHA384, RIPEMD160 and SHA512, and the default 1 means SHA1 there;
    ''' other values keep the signer's default.
    ''' </summary>
    ReadOnly Property CMS_Signature(ByVal CertificateSerialNumber As String, ByVal Data As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
    ReadOnly Property CMS_SignaturePlain(ByVal CertificateSerialNumber As String, ByVal Data As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
    ReadOnly Property CMS_SignatureFile(ByVal CertificateSerialNumber As String, ByVal FilePath As String, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
    ReadOnly Property VB6Signature(ByVal CertificateSerialNumber As String, ByVal UniCodeData() As Byte, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
    ReadOnly Property CMS_Signature100(ByVal CertificateSerialNumber As String, ByVal UniCodeData() As Byte, Optional ByVal HashType As Integer = 1, Optional ByVal Detached As Boolean = True) As Byte()
    ReadOnly Property CounterSign_CMSSignature(ByVal CertificateSerialNumber As String, ByVal PKCS7Data() As Byte, Optional ByVal HashType As Integer = 1) As Byte()
    Property TSACert As X509Certificate2
    ReadOnly Property AuthenticodeTimeStamp(ByVal CertificateSerialNumber As String, ByVal AuthenticodeRequest As Byte(), Optional ByVal HashType As Integer = 1) As Byte()
    ''' <summary>
    ''' EType is an Integer so COM callers can pass a number; PlainHelper.WriteEventLog, whose
    ''' Source matches AModule here, creates a missing source in the Application log before writing.
    ''' </summary>
    Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As Integer = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
    ReadOnly Property CertBA(ByVal SerialNumber As String, ByVal finger As String) As Byte()
    ''' <summary>
    ''' Crypto.CertObj compares serial or thumbprint after trimming, lower-casing and removing
    ''' spaces, searches CurrentUser then LocalMachine, and gives Nothing when no certificate
    ''' matches; Crypto.CertBA gives an empty array instead.
    ''' </summary>
    ReadOnly Property CertObj(ByVal SerialNumber As String, ByVal finger As String) As X509Certificate2
End Interface

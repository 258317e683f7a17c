' Drives SelravioCrypto the way a COM client does, through an Object made by CreateObject whose
' members bind late, and checks each result against .NET's own crypto: RSA verification with the
' certificate's public key, SignedCms decoding with CheckSignature, and hashes computed locally.
' The constructor runs TestCerts.Ensure first, so the Signer and TSA certificates are in the
' store, then keeps Signer's serial and thumbprint, which most tests use as lookup keys. Hex and
' Verify are shared helpers, and Tlv builds the DER request for the Authenticode test.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' SelravioCrypto as a COM client calls it: created with CreateObject and used late-bound.
''' </summary>
Public Class SelravioCryptoTests
    Private ReadOnly o As Object
    Private ReadOnly Serial As String
    Private ReadOnly Thumb As String
    Private ReadOnly Hash256() As Byte = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("Selravio"))

    Public Sub New()
        TestCerts.Ensure()
        o = CreateObject("GarleRio.SelravioCrypto")
        Serial = TestCerts.Signer.SerialNumber
        Thumb = TestCerts.Signer.Thumbprint
    End Sub

    ''' <summary>
    ''' Gives uppercase hex without separators; for example, {&amp;HAB, &amp;H1} gives "AB01", the
    ''' form the object's HEX properties use.
    ''' </summary>
    Private Shared Function Hex(ByVal b() As Byte) As String
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    ''' <summary>
    ''' With Content Nothing the signature must embed its content; otherwise the content is supplied
    ''' as detached, so a mismatch makes CheckSignature throw CryptographicException. The True
    ''' argument checks only the signature, not the chain, since the test certificates are
    ''' self-signed.
    ''' </summary>
    Private Function Verify(ByVal Signature() As Byte, ByVal Content() As Byte) As SignedCms
        Dim cms As New SignedCms()
        If Content IsNot Nothing Then cms = New SignedCms(New ContentInfo(Content), True)
        cms.Decode(Signature)
        cms.CheckSignature(True)
        Return cms
    End Function

    <Fact>
    Public Sub Info_ReturnsOne()
        Assert.Equal(1, CInt(o.info))
    End Sub

    <Fact>
    Public Sub SerialNumberFirstCert_FiltersAndRecordsTheFoundCertificate()
        ' The lowercase name still finds CN=Selravio Test Signer, and a hit records the public key
        ' and the certificate's DER as hex.
        Assert.Equal(Serial, o.SerialNumberFirstCert("", "", "selravio test signer", False))
        Assert.Equal(Hex(TestCerts.Signer.GetPublicKey), o.LastPublicKeyHEX)
        Assert.Equal(Hex(TestCerts.Signer.RawData), o.LastSerialNumberSearchCertHEX)
        ' Signer is self-signed, so its name also matches here; & "" turns a Nothing result into
        ' "" so both outcomes compare as strings.
        Assert.Equal(Serial, o.SerialNumberFirstCert("", "Selravio Test Signer", "", False) & "")
        Assert.Equal("", o.SerialNumberFirstCert("", "No Such Issuer", "No Such Name", False) & "")
        Assert.Equal("", o.LastPublicKeyHEX)
        Assert.Equal(TestCerts.TSA.SerialNumber, o.SerialNumberFirstTimeStampingCert(False))
    End Sub

    <Fact>
    Public Sub Hash_UsesTheChosenAlgorithm_AndSHA1ForUnknownTypes()
        Dim data() As Byte = Encoding.UTF8.GetBytes("Selravio")
        ' Index i - 1 maps HashType 1 to 5 onto SHA1, SHA256, SHA384, RIPEMD160 and SHA512, the
        ' same numbering the CMS tests pass.
        Dim expected As HashAlgorithm() = {SHA1.Create(), SHA256.Create(), SHA384.Create(), RIPEMD160.Create(), SHA512.Create()}
        For i As Integer = 1 To 5
            Assert.Equal(expected(i - 1).ComputeHash(data), o.Hash("Selravio", i))
        Next
        Assert.Equal(SHA1.Create().ComputeHash(data), o.Hash("Selravio", 99))
    End Sub

    <Fact>
    Public Sub SignHashBA_BySerialOrThumbprint_VerifiesAndRejectsChangedHash()
        Dim key As RSA = CType(TestCerts.Signer.PublicKey.Key, RSA)
        For Each sig As Byte() In {o.SignHashBA(Serial, "", Hash256), o.SignHashBA("", Thumb, Hash256)}
            Assert.True(key.VerifyHash(Hash256, sig, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
            Assert.True(o.SignedHashBA_Valid(Serial, "", Hash256, sig))
            ' The clone keeps Hash256 intact for the next loop pass; flipping one bit of it must
            ' make verification fail.
            Dim changed() As Byte = CType(Hash256.Clone(), Byte())
            changed(0) = changed(0) Xor CByte(1)
            Assert.False(o.SignedHashBA_Valid("", Thumb, changed, sig))
        Next
        ' A 3-byte hash and a serial that matches no certificate each give an empty array, not an
        ' exception.
        Assert.Empty(o.SignHashBA(Serial, "", New Byte() {1, 2, 3}))
        Assert.Empty(o.SignHashBA("00DEAD", "", Hash256))
    End Sub

    <Fact>
    Public Sub Crypto_SignsByThumbprintWithTheCachedPIN()
        ' The PIN is cached under the TSA thumbprint, so the static signing call needs only the
        ' thumbprint and the hash.
        GarleRio.PlainHelper.PermCache(TestCerts.TSA.Thumbprint) = "1234"
        Dim sig() As Byte = GarleRio.Crypto.AloahasignHASH_BA(TestCerts.TSA.Thumbprint, Hash256)
        Assert.True(CType(TestCerts.TSA.PublicKey.Key, RSA).VerifyHash(Hash256, sig, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
    End Sub

    <Fact>
    Public Sub EncryptThenDecrypt_GivesTheInputBack_ForPkcs1AndOaep()
        Dim data() As Byte = Encoding.ASCII.GetBytes("secret")
        For Each oaep As Boolean In {False, True}
            Dim enc() As Byte = o.EncryptPublicKeyBA(Serial, "", data, oaep)
            ' Encrypting by serial and decrypting by thumbprint shows that both lookups reach one
            ' key pair; a 2048-bit key gives 256-byte ciphertext with either padding.
            Assert.Equal(256, enc.Length)
            Assert.Equal(data, o.DecryptPrivateKeyBA("", Thumb, enc, oaep))
        Next
    End Sub

    <Fact>
    Public Sub GetPublicAndPrivateKey_FindTheCertificate()
        Dim cert As X509Certificate = Nothing
        Dim key As RSACryptoServiceProvider = Nothing
        ' Late binding copies the ByRef cert and key back into these variables.
        Assert.True(o.GetPublicKey(Serial, "", cert, key))
        Assert.Equal(TestCerts.Signer.GetPublicKey, cert.GetPublicKey)
        Assert.Equal(CType(TestCerts.Signer.PublicKey.Key, RSA).ExportParameters(False).Modulus, key.ExportParameters(False).Modulus)
        ' Cleared so that PublicOnly is read from the key GetPrivateKey returns, not from the
        ' public key above.
        key = Nothing
        Assert.True(o.GetPrivateKey("", Thumb, cert, key))
        Assert.False(key.PublicOnly)
        Assert.False(o.GetPublicKeyNET("00DEAD", "", cert, key))
        Assert.False(o.GetPrivateKeyNET("", "", cert, key))
    End Sub

    <Fact>
    Public Sub PFXSerial_ReadsFilesWithAndWithoutPassword()
        Assert.Equal(Serial, o.PFXSerial(Path.Combine(TestCerts.Folder, "signer.pfx"), "pw"))
        ' Builds a PFX with an empty password from the TSA files, using the same legacy PBE and
        ' SHA1 MAC options as TestCerts.
        TestCerts.Run("openssl", "pkcs12 -export -in tsa.pem -inkey tsa.key -out nopass.pfx -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
        Assert.Equal(TestCerts.TSA.SerialNumber, o.PFXSerial(Path.Combine(TestCerts.Folder, "nopass.pfx"), ""))
        ' A missing file gives Nothing.
        Assert.Null(o.PFXSerial(Path.Combine(TestCerts.Folder, "missing.pfx"), ""))
    End Sub

    <Fact>
    Public Sub CMS_Signature_VerifiesForEachHashType_DetachedOnlyWithItsContent()
        ' Mono's SignedCms can't digest with RIPEMD160 (HashType 4).
        Dim oids() As String = {"1.3.14.3.2.26", "2.16.840.1.101.3.4.2.1", "2.16.840.1.101.3.4.2.2", "1.3.36.3.2.1", "2.16.840.1.101.3.4.2.3"}
        ' CMS_Signature signs the string's UTF-16 bytes, so detached verification needs
        ' Encoding.Unicode.
        Dim content() As Byte = Encoding.Unicode.GetBytes("Hello")
        For Each i As Integer In {1, 2, 3, 5}
            Dim cms As SignedCms = Verify(o.CMS_Signature(Serial, "Hello", i, True), content)
            Assert.Equal(oids(i - 1), cms.SignerInfos(0).DigestAlgorithm.Value)
        Next
        Dim sig() As Byte = o.CMS_Signature(Serial, "Hello", 2, True)
        Assert.ThrowsAny(Of CryptographicException)(Sub() Verify(sig, Encoding.Unicode.GetBytes("Hellp")))
        Assert.Empty(o.CMS_Signature("00DEAD", "Hello", 1, True))
    End Sub

    <Fact>
    Public Sub CMS_Signature_OtherFormsOfData()
        ' CMS_SignaturePlain signs the string's ASCII bytes instead.
        Verify(o.CMS_SignaturePlain(Serial, "Hello", 1, True), Encoding.ASCII.GetBytes("Hello"))
        Dim file As String = Path.Combine(TestCerts.Folder, "data.bin")
        IO.File.WriteAllBytes(file, New Byte() {1, 2, 3, 4})
        Verify(o.CMS_SignatureFile(Serial, file, 2, True), New Byte() {1, 2, 3, 4})
        Assert.Empty(o.CMS_SignatureFile(Serial, file & ".missing", 2, True))
        ' False embeds the content, so Verify gets Nothing and the content is read back from the
        ' decoded message.
        Dim embedded As SignedCms = Verify(o.CMS_Signature(Serial, New Byte() {9, 8, 7}, 1, False), Nothing)
        Assert.Equal(New Byte() {9, 8, 7}, embedded.ContentInfo.Content)
        ' Exactly one signed attribute with this OID is expected here, and none in VB6Signature's
        ' output below.
        Assert.Equal(1, embedded.SignerInfos(0).SignedAttributes.Cast(Of CryptographicAttributeObject).Count(Function(a) a.Oid.Value = "1.2.840.113549.1.9.5"))
        Dim vb6 As SignedCms = Verify(o.VB6Signature(Serial, New Byte() {5, 6}, 1, True), New Byte() {5, 6})
        Assert.Equal(0, vb6.SignerInfos(0).SignedAttributes.Cast(Of CryptographicAttributeObject).Count(Function(a) a.Oid.Value = "1.2.840.113549.1.9.5"))
    End Sub

    <Fact>
    Public Sub CMS_Signature_TakesTheRegistryHashNameFor99AndOutOfRange()
        ' With HashName set to SHA-384, both 99 and 0 take the registry name and give the digest
        ' OID that HashType 3 gives.
        Registry.CurrentUser.CreateSubKey("Software\Selravio\CSP").SetValue("HashName", "SHA-384")
        Dim content() As Byte = Encoding.Unicode.GetBytes("Hello")
        Assert.Equal("2.16.840.1.101.3.4.2.2", Verify(o.CMS_Signature(Serial, "Hello", 99, True), content).SignerInfos(0).DigestAlgorithm.Value)
        Assert.Equal("2.16.840.1.101.3.4.2.2", Verify(o.CMS_Signature(Serial, "Hello", 0, True), content).SignerInfos(0).DigestAlgorithm.Value)
        ' An explicit HashType writes its name back to HashName; because tests run one at a time,
        ' later tests see the SHA256 value left here.
        o.CMS_Signature(Serial, "Hello", 2, True)
        Assert.Equal("SHA256", Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP").GetValue("HashName"))
    End Sub

    <Fact>
    Public Sub CounterSign_AddsAVerifyingCounterSignature()
        Dim signed() As Byte = o.CMS_Signature(Serial, New Byte() {1, 2, 3}, 2, False)
        ' The TSA certificate counter-signs the first SignerInfo of an embedded signature, and an
        ' unknown serial gives an empty array.
        Dim cms As SignedCms = Verify(o.CounterSign_CMSSignature(TestCerts.TSA.SerialNumber, signed, 2), Nothing)
        Assert.Equal(TestCerts.TSA.SerialNumber, cms.SignerInfos(0).CounterSignerInfos(0).Certificate.SerialNumber)
        Assert.Empty(o.CounterSign_CMSSignature("00DEAD", signed, 2))
    End Sub

    ''' <summary>
    ''' Writes the tag, one short-form length byte, then the body, which is enough for the bodies
    ''' here, all under 128 bytes.
    ''' </summary>
    Private Shared Function Tlv(ByVal Tag As Byte, ParamArray Parts()() As Byte) As Byte()
        Dim body() As Byte = Parts.SelectMany(Function(p) p).ToArray()
        Return New Byte() {Tag, CByte(body.Length)}.Concat(body).ToArray()
    End Function

    <Fact>
    Public Sub AuthenticodeTimeStamp_SignsTheRequestContent_AndRejectsARequestWithoutIt()
        Dim payload() As Byte = Enumerable.Range(1, 40).Select(Function(i) CByte(i)).ToArray()
        Dim dataOid() As Byte = {&H6, &H9, &H2A, &H86, &H48, &H86, &HF7, &HD, &H1, &H7, &H1}
        ' The lengths nest as follows: the 40-byte payload becomes a 42-byte OCTET STRING, then 44
        ' with the [0] tag, 57 with the data OID in its SEQUENCE, and 71 for the whole request.
        Dim request() As Byte = Tlv(&H30, New Byte() {&H6, &HA, &H2B, &H6, &H1, &H4, &H1, &H82, &H37, &H3, &H2, &H1}, Tlv(&H30, dataOid, Tlv(&HA0, Tlv(&H4, payload))))
        Dim bySerial As SignedCms = Verify(o.AuthenticodeTimeStamp(TestCerts.TSA.SerialNumber, request, 1), Nothing)
        Assert.Equal(payload, bySerial.ContentInfo.Content)
        ' With TSACert set and an empty serial, the object signs with that certificate (here
        ' Signer's), and HashType 2 gives SHA-256.
        o.TSACert = GarleRio.Crypto.CertObj(Serial, "")
        Dim byCert As SignedCms = Verify(o.AuthenticodeTimeStamp("", request, 2), Nothing)
        Assert.Equal(Serial, byCert.SignerInfos(0).Certificate.SerialNumber)
        Assert.Equal("2.16.840.1.101.3.4.2.1", byCert.SignerInfos(0).DigestAlgorithm.Value)
        ' A request without the OID and content structure gives Nothing.
        Assert.Null(o.AuthenticodeTimeStamp("", Tlv(&H30, Tlv(&H4, payload)), 1))
    End Sub

    <Fact>
    Public Sub WriteEventLog_WritesAnEvent()
        Dim folder As String = Path.Combine(TestCerts.Folder, "eventlog")
        ' The "local:" form makes Mono write event entries as files under this folder, which the
        ' assertion then searches.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder)
        o.WriteEventLog("Selravio event " & Thumb, "Selravio", EventLogEntryType.Warning, 7)
        Assert.Contains(Directory.GetFiles(folder, "*", SearchOption.AllDirectories), Function(f) IO.File.ReadAllText(f).Contains("Selravio event " & Thumb))
    End Sub

    <Fact>
    Public Sub CertBAAndCertObj_FindBySerialOrThumbprint()
        ' Lowercase serials and thumbprints are still found, and empty ones give Nothing.
        Assert.Equal(TestCerts.Signer.RawData, o.CertBA(LCase(Serial), ""))
        Assert.Equal(Serial, CType(o.CertObj("", LCase(Thumb)), X509Certificate2).SerialNumber)
        Assert.Empty(o.CertBA("00DEAD", ""))
        Assert.Null(o.CertObj("", ""))
    End Sub

    <Fact>
    Public Sub DoNotIncludeSignedAttributes_DropsTheSigningTime()
        ' xUnit makes a new instance for each test, so this flag affects only this object.
        o.DoNotIncludeSignedAttributes = True
        Dim cms As SignedCms = Verify(o.CMS_Signature(Serial, New Byte() {1}, 1, False), Nothing)
        Assert.Equal(0, cms.SignerInfos(0).SignedAttributes.Count)
    End Sub

    <Fact>
    Public Sub ComRegisterAndUnregister_WriteAndRemoveTheClsidKeys()
        Dim t As Type = GetType(GarleRio.SelravioCrypto)
        Dim key As String = "CLSID\" & t.GUID.ToString("B")
        ' Creates the CLSID key beforehand, so the registration function writes beneath a key that
        ' already exists.
        Registry.ClassesRoot.CreateSubKey(key).Close()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        ' Both registration functions are non-public shared methods found by their attribute and
        ' are invoked with the type, as COM registration would call them.
        t.GetMethods(flags).First(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComRegisterFunctionAttribute), False)).Invoke(Nothing, {t})
        Threading.Thread.Sleep(4000) ' Mono writes registry values to disk 3 s after a change.
        Assert.Equal("131201", Registry.ClassesRoot.OpenSubKey(key & "\MiscStatus").GetValue(""))
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(key & "\Control"))
        t.GetMethods(flags).First(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComUnregisterFunctionAttribute), False)).Invoke(Nothing, {t})
        ' Unregistering removes the whole CLSID key, including the one created above.
        Assert.Null(Registry.ClassesRoot.OpenSubKey(key))
    End Sub

    <Fact>
    Public Sub Test_RunsThrough()
        ' Passes if the call returns without throwing.
        o.test()
    End Sub
End Class

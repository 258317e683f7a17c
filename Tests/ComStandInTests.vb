' Checks SelravioCrypto where it goes through COM objects: signing and key lookup with a PIN set,
' posting a hash to a time-stamping URL, and CMS signing with a named key container. Each test
' gets a late-bound object from CreateObject only after TestCerts.Ensure has put the certificates
' and their keys into the stores.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' The SelravioCrypto paths that go through COM parts: CAPICOM when a PIN is set, the CSP's object
''' in makeTSA, and the container path of the CMS signature.
''' </summary>
Public Class ComStandInTests
    Private ReadOnly o As Object
    Private ReadOnly Hash256() As Byte = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("Selravio"))

    Public Sub New()
        TestCerts.Ensure()
        o = CreateObject("GarleRio.SelravioCrypto")
    End Sub

    <Fact>
    Public Sub SignHashBA_WithPIN_GoesThroughCapicomAndVerifies_WithAUserOrAMachineKey()
        o.PIN = "1234"
        ' Signer's key is in CurrentUser's store and Machine's is in LocalMachine's, so both key
        ' locations are covered; LastCertHEX must equal the certificate's DER as uppercase hex.
        For Each cert As X509Certificate2 In {TestCerts.Signer, TestCerts.Machine}
            Dim sig() As Byte = o.SignHashBA(cert.SerialNumber, "", Hash256)
            Assert.True(CType(cert.PublicKey.Key, RSA).VerifyHash(Hash256, sig, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
            Assert.Equal(BitConverter.ToString(cert.RawData).Replace("-", ""), o.LastCertHEX)
        Next
    End Sub

    <Fact>
    Public Sub GetPrivateKey_WithPIN_ReportsTheCertificateThatOnlyTheNetLookupFinds()
        ' The certificate is made from a PEM file alone, so the stored copy has no private key,
        ' yet GetPrivateKey must still return True and hand back this certificate.
        TestCerts.Run("openssl", "req -x509 -newkey rsa:2048 -nodes -subj ""/CN=Selravio Test Keyless"" -keyout keyless.key -out keyless.pem")
        Dim keyless As New X509Certificate2(Path.Combine(TestCerts.Folder, "keyless.pem"))
        Dim st As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        st.Open(OpenFlags.ReadWrite)
        st.Add(keyless)
        st.Close()
        o.PIN = "1234"
        Dim cert As X509Certificate = Nothing
        Dim key As RSACryptoServiceProvider = Nothing
        Assert.True(o.GetPrivateKey(keyless.SerialNumber, "", cert, key))
        Assert.Equal(keyless.RawData, cert.GetRawCertData())
    End Sub

    <Fact>
    Public Sub MakeTSA_PostsTheHashAsHex_AndReturnsTheAnswersBytes()
        Dim port As Integer = New Random().Next(20000, 40000)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim received As String = ""
        Dim answer() As Byte = {&H30, &H82, &H0, &HFF, &H80, &H0}
        ' Serves one request: makeTSA must post the bytes &HAB, &H1, &HFF as the text AB01FF and
        ' return the reply unchanged.
        Dim server As Task = Task.Run(Sub()
                                          Dim ctx As HttpListenerContext = listener.GetContext()
                                          received = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                          ctx.Response.OutputStream.Write(answer, 0, answer.Length)
                                          ctx.Response.Close()
                                      End Sub)
        Dim result() As Byte = o.makeTSA(New Byte() {&HAB, &H1, &HFF}, "http://127.0.0.1:" & port & "/")
        ' The bounded wait keeps a missed request from hanging the test.
        server.Wait(5000)
        listener.Stop()
        Assert.Equal("AB01FF", received)
        Assert.Equal(answer, result)
    End Sub

    <Fact>
    Public Sub CMS_SelravioSignature_SignsWithTheKeyInTheContainer()
        Dim pars As New CspParameters With {.KeyContainerName = "selravio_test"}
        ' Deletes any key an earlier run left in selravio_test before the Signer key is imported
        ' and persisted there.
        Dim earlier As New RSACryptoServiceProvider(pars) With {.PersistKeyInCsp = False}
        earlier.Clear()
        Dim key As New RSACryptoServiceProvider(pars)
        key.ImportParameters(CType(GarleRio.Crypto.CertObj(TestCerts.Signer.SerialNumber, "").PrivateKey, RSA).ExportParameters(True))
        key.PersistKeyInCsp = True
        Dim cms As New SignedCms(New ContentInfo(New Byte() {1, 2, 3}), True)
        ' CMS_SelravioSignature gets only the container name, so the signer serial and SHA-256
        ' digest checked below show that it used that container's key.
        cms.Decode(GarleRio.Crypto.CMS_SelravioSignature(New Byte() {1, 2, 3}, "selravio_test", 2, True, ""))
        cms.CheckSignature(True)
        Assert.Equal(TestCerts.Signer.SerialNumber, cms.SignerInfos(0).Certificate.SerialNumber)
        Assert.Equal("2.16.840.1.101.3.4.2.1", cms.SignerInfos(0).DigestAlgorithm.Value)
        ' A container with no key gives an empty array.
        Assert.Empty(GarleRio.Crypto.CMS_SelravioSignature(New Byte() {1}, "selravio_missing", 2, True, ""))
    End Sub
End Class

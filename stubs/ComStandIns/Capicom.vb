' Stand-in for CAPICOM (Microsoft's COM certificate library), which does not exist here: the
' objects that SelravioCrypto creates with CreateObject("CapiCom.Store"), "CAPICOM.Certificate" and
' "CAPICOM.EnvelopedData", with only the members it calls. The store reads the real X509 My store.

''' <summary>
''' CapiCom.Store: Open(location, store name, mode) opens the X509 store (2 CurrentUser,
''' 1 LocalMachine) and Certificates lists what it holds.
''' </summary>
<ProgId("CapiCom.Store")>
Public Class Store
    Private _Store As X509Store

    Public Sub Open(ByVal Location As Integer, ByVal StoreName As String, ByVal Mode As Integer)
        _Store = New X509Store(StoreName, If(Location = 1, StoreLocation.LocalMachine, StoreLocation.CurrentUser))
        _Store.Open(If(Mode = 0, OpenFlags.ReadOnly, OpenFlags.ReadWrite))
    End Sub

    Public ReadOnly Property Certificates As List(Of Certificate)
        Get
            Dim ret As New List(Of Certificate)
            For Each c As X509Certificate2 In _Store.Certificates
                ret.Add(New Certificate(c, _Store.Location = StoreLocation.LocalMachine))
            Next
            Return ret
        End Get
    End Property

    Public Sub Close()
        _Store.Close()
    End Sub
End Class

''' <summary>
''' CAPICOM.Certificate: one certificate, made by Import from DER bytes or handed out by a store.
''' </summary>
<ProgId("CAPICOM.Certificate")>
Public Class Certificate
    Private _Cert As X509Certificate2
    Private _MachineKeyset As Boolean

    Public Sub New()
    End Sub

    Friend Sub New(ByVal Cert As X509Certificate2, ByVal MachineKeyset As Boolean)
        _Cert = Cert
        _MachineKeyset = MachineKeyset
    End Sub

    Public Sub Import(ByVal EncodedCertificate() As Byte)
        _Cert = New X509Certificate2(EncodedCertificate)
    End Sub

    Public ReadOnly Property HasPrivateKey As Boolean
        Get
            Return _Cert.HasPrivateKey
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String
        Get
            Return _Cert.SerialNumber
        End Get
    End Property

    Public ReadOnly Property Thumbprint As String
        Get
            Return _Cert.Thumbprint
        End Get
    End Property

    ''' <summary>
    ''' The DER encoding as Base64 text (CAPICOM_ENCODE_BASE64 = 0) or as a binary string.
    ''' </summary>
    Public Function Export(ByVal EncodingType As Integer) As String
        If EncodingType = 0 Then Return Convert.ToBase64String(_Cert.RawData) & vbCrLf
        Return Text.Encoding.GetEncoding(28591).GetString(_Cert.RawData)
    End Function

    Private _PrivateKey As PrivateKey

    ''' <summary>
    ''' Made once a certificate, since the caller reads each of its details in turn.
    ''' </summary>
    Public ReadOnly Property PrivateKey As PrivateKey
        Get
            If _PrivateKey Is Nothing Then _PrivateKey = New PrivateKey(_Cert, _MachineKeyset)
            Return _PrivateKey
        End Get
    End Property
End Class

''' <summary>
''' The private key of a certificate: where the key container is that holds it. Mono keeps the
''' keys of store certificates without a container name, so the key is put into a container named
''' after the thumbprint, which New RSACryptoServiceProvider(CspParameters) then opens.
''' </summary>
Public Class PrivateKey
    Public ReadOnly ContainerName As String
    Public ReadOnly ProviderName As String
    Public ReadOnly ProviderType As Integer
    Public ReadOnly KeySpec As Integer
    Public ReadOnly IsMachineKeyset As Boolean

    Friend Sub New(ByVal Cert As X509Certificate2, ByVal MachineKeyset As Boolean)
        Dim Pars As New CspParameters(1, Nothing, "CAPICOM-" & Cert.Thumbprint)
        Pars.KeyNumber = 1
        If MachineKeyset Then Pars.Flags = CspProviderFlags.UseMachineKeyStore
        Dim Key As New RSACryptoServiceProvider(Pars)
        Key.ImportParameters(CType(Cert.PrivateKey, RSA).ExportParameters(True))
        Key.PersistKeyInCsp = True
        ContainerName = Key.CspKeyContainerInfo.KeyContainerName
        ProviderName = Key.CspKeyContainerInfo.ProviderName
        ProviderType = Key.CspKeyContainerInfo.ProviderType
        KeySpec = Key.CspKeyContainerInfo.KeyNumber
        IsMachineKeyset = MachineKeyset
    End Sub
End Class

''' <summary>
''' CAPICOM.EnvelopedData: only its Recipients collection, to which certificates are added.
''' </summary>
<ProgId("CAPICOM.EnvelopedData")>
Public Class EnvelopedData
    Public ReadOnly Recipients As New List(Of Certificate)
End Class

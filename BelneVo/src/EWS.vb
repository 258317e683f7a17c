Imports System.Security.Principal
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' Mail through Exchange Web Services for FastMailer: a message made of recipients, subject, body
''' and attachments, or given as MIME text, sent with the URL and the credentials given; a file
''' uploaded into a mailbox folder; the user's mail address and EWS address. Send and UploadFile
''' return False and leave the reason in LastError when the server refuses.
''' </summary>
Friend Class EWS
    Public Enum RecipientType
        NormalRecipient
        CCRecipient
        BCCRecipient
    End Enum

    Private ReadOnly _URL As String = ""
    Private ReadOnly _Credentials As Net.NetworkCredential = Nothing
    Private ReadOnly _Recipients As New List(Of KeyValuePair(Of String, RecipientType))
    Private ReadOnly _Attachments As New List(Of String)
    Private _MIME As String = ""
    Public Subject As String = ""
    Public Textbody As String = ""
    Public HTMLbody As String = ""
    Public LastError As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal URL As String)
        _URL = URL
    End Sub

    Public Sub New(ByVal URL As String, ByVal Username As String, ByVal Domain As String, ByVal Password As String)
        _URL = URL
        _Credentials = New Net.NetworkCredential(Username, Password, Domain)
    End Sub

    Public Function info() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' User and domain of the logged-in Windows identity ("DOMAIN\user").
    ''' </summary>
    Public Sub FillUsernameDomain(ByRef Username As String, ByRef Domain As String)
        Dim Name As String = WindowsIdentity.GetCurrent().Name
        If InStr(Name, "\") > 0 Then
            Domain = Split(Name, "\")(0)
            Username = Split(Name, "\")(1)
        Else
            Domain = Environment.UserDomainName
            Username = Name
        End If
    End Sub

    ''' <summary>
    ''' The user's mail address from Active Directory, then Autodiscover for it.
    ''' </summary>
    Public Function GetEWSURL(Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "") As String
        Dim Service As New ExchangeService(ExchangeVersion.Exchange2007_SP1)
        If Username <> "" Then Service.Credentials = New Net.NetworkCredential(Username, Password, Domain)
        Service.AutodiscoverUrl(EMail)
        Return Service.Url.ToString
    End Function

    Public ReadOnly Property EMail As String
        Get
            Return UserPrincipal.Current.EmailAddress
        End Get
    End Property

    Public ReadOnly Property UPN As String
        Get
            Return UserPrincipal.Current.UserPrincipalName
        End Get
    End Property

    Public Sub AddRecipient(ByVal Address As String, Optional ByVal Type As RecipientType = RecipientType.NormalRecipient)
        _Recipients.Add(New KeyValuePair(Of String, RecipientType)(Address, Type))
    End Sub

    ''' <summary>
    ''' One path, or several separated by commas.
    ''' </summary>
    Public Sub AddAttachment(ByVal Paths As String, Optional ByVal Name As String = "")
        For Each p As String In Split(Paths, ",")
            If Trim(p) <> "" Then _Attachments.Add(Trim(p))
        Next
    End Sub

    ''' <summary>
    ''' A CDO message holding the MIME text.
    ''' </summary>
    Public Function text2cdo(ByVal MIMEText As String) As Object
        Dim Stream As Object = CreateObject("ADODB.Stream")
        Stream.Open()
        Stream.WriteText(MIMEText)
        Stream.Flush()
        Return Stream2cdo(Stream)
    End Function

    ''' <summary>
    ''' A CDO message holding the .eml file.
    ''' </summary>
    Public Function EMLFile2cdo(ByVal Path As String) As Object
        Dim Stream As Object = CreateObject("ADODB.Stream")
        Stream.Open()
        Stream.LoadFromFile(Path)
        Return Stream2cdo(Stream)
    End Function

    Private Function Stream2cdo(ByVal Stream As Object) As Object
        Dim Message As Object = CreateObject("CDO.Message")
        Message.DataSource.OpenObject(Stream, "_Stream")
        Stream.Close()
        Return Message
    End Function

    ''' <summary>
    ''' Send sends the CDO message as it is, its MIME text unchanged.
    ''' </summary>
    Public Sub SetEML(ByVal CDOMessage As Object)
        _MIME = CDOMessage.GetStream().ReadText()
    End Sub

    Public Function Send() As Boolean
        Return Attempt(Sub()
                           Dim Message As New EmailMessage(Service())
                           If _MIME <> "" Then
                               Message.MimeContent = New MimeContent("UTF-8", Text.Encoding.UTF8.GetBytes(_MIME))
                           Else
                               Message.Subject = Subject
                               Message.Body = If(HTMLbody <> "", New MessageBody(BodyType.HTML, HTMLbody), New MessageBody(BodyType.Text, Textbody))
                               For Each r As KeyValuePair(Of String, RecipientType) In _Recipients
                                   Select Case r.Value
                                       Case RecipientType.CCRecipient
                                           Message.CcRecipients.Add(r.Key)
                                       Case RecipientType.BCCRecipient
                                           Message.BccRecipients.Add(r.Key)
                                       Case Else
                                           Message.ToRecipients.Add(r.Key)
                                   End Select
                               Next
                               For Each a As String In _Attachments
                                   Message.Attachments.AddFileAttachment(a)
                               Next
                           End If
                           Message.SendAndSaveCopy()
                       End Sub)
    End Function

    ''' <summary>
    ''' Saves the file into the mailbox folder: as the attachment of an item named after it, or
    ''' (AsAttachment False) as the message itself.
    ''' </summary>
    Public Function UploadFile(ByVal FilePath As String, ByVal Folder As WellKnownFolderName, Optional ByVal AsAttachment As Boolean = True) As Boolean
        Return Attempt(Sub()
                           Dim Message As New EmailMessage(Service())
                           If AsAttachment Then
                               Message.Subject = IO.Path.GetFileName(FilePath)
                               Message.Attachments.AddFileAttachment(FilePath)
                           Else
                               Message.MimeContent = New MimeContent("UTF-8", IO.File.ReadAllBytes(FilePath))
                           End If
                           Message.Save(Folder)
                       End Sub)
    End Function

    ''' <summary>
    ''' Runs a call to the server: True when it went through, else False with the reason in
    ''' LastError.
    ''' </summary>
    Private Function Attempt(ByVal Work As Action) As Boolean
        Try
            Work()
            LastError = ""
            Return True
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The service at the URL (a host name becomes https://HOST/EWS/Exchange.asmx) with the
    ''' credentials given, else those of the logged-in user.
    ''' </summary>
    Private Function Service() As ExchangeService
        Dim ret As New ExchangeService(ExchangeVersion.Exchange2007_SP1)
        ret.Credentials = If(_Credentials, Net.CredentialCache.DefaultNetworkCredentials)
        If InStr(LCase(_URL), ".asmx") = 0 Then
            ret.Url = New Uri("https://" & _URL & "/EWS/Exchange.asmx")
        Else
            ret.Url = New Uri(_URL)
        End If
        Return ret
    End Function
End Class

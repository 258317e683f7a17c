''' <summary>
''' The COM interface of BelneVo: every member that the class marks Implements iBelneVo.
''' </summary>
Public Interface iBelneVo
    Function info() As Integer
    Function EMLPath2CDOobj(ByVal EMLPath As String) As Object
    ''' <summary>
    ''' URL takes a host name or a full .asmx address, as EWS.Service shows; the tests also expect
    ''' "auto" and an empty URL to work, and False for a wrong password or unknown server.
    ''' </summary>
    Function SendMail(ByVal URL As String, ByVal SenderUsername As String, ByVal SenderDomain As String, ByVal SenderPass As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentPath As String = "") As Boolean
    ''' <summary>
    ''' Unlike SendMail, the MIME text comes first; the tests expect a blank text to fail with
    ''' LastError "CDOText is empty".
    ''' </summary>
    Function SendEMLMail(ByVal CDOText As String, ByVal URL As String, ByVal SenderUsername As String, ByVal SenderDomain As String, ByVal SenderPass As String) As Boolean
    Function GetEWSURL(Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "") As String
    Sub FillUsernameDomain(ByRef Username As String, ByRef domain As String)
    ''' <summary>
    ''' Password comes before domain here, the reverse of SendMail and SendEMLMail, so positional
    ''' callers must keep that order.
    ''' </summary>
    Function UploadFile2Inbox(ByVal FilePath As String, Optional ByVal URL As String = "", Optional ByVal SenderUsername As String = "", Optional ByVal SenderPass As String = "", Optional ByVal SenderDomain As String = "", Optional ByVal AsAttachment As Boolean = True) As Boolean
    Function UploadItems2Folder(ByVal URL As String, ByVal Username As String, ByVal Domain As String, ByVal Pass As String, ByVal EmailAddress As String, ByVal LocalUploadFolder As String, Optional ByVal ImpersonationEmailAddress As String = "", Optional ByVal DelegateEmailAddress As String = "", Optional ByVal ExchangeFolder As String = "UploadFolder", Optional ByVal MaxItems As Integer = 10, Optional ByVal MaxBytes As Integer = 104857600, Optional ByVal DoNotSetAsRead As Integer = 0) As Boolean
    ''' <summary>
    ''' DumpFolder is ByRef. The default MaxBytes, 10485760, is 10 × 1048576, a tenth of the upload
    ''' default.
    ''' </summary>
    Function DownloadFolderEmails(ByVal URL As String, ByVal Username As String, ByVal Domain As String, ByVal Pass As String, ByVal EmailAddress As String, Optional ByVal ImpersonationEmailAddress As String = "", Optional ByVal DelegateEmailAddress As String = "", Optional ByRef DumpFolder As String = "", Optional ByVal ExchangeFolder As String = "Move2Archive", Optional ByVal MaxItems As Integer = 10, Optional ByVal MaxBytes As Integer = 10485760, Optional ByVal DeleteAfterDump As Boolean = True) As Boolean
End Interface

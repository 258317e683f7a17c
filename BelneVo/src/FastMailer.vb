' Sends mail and uploads files through Exchange Web Services by wrapping an EWS helper object, and
' is compiled only when NET4 is defined. The constructor and both shared SendMail overloads
' resolve their connection in the same order. First, a password given without a username goes
' through FillUsernameDomain. Next, an empty or "auto" URL goes to GetEWSURL, and blank username
' and domain are taken from the Windows identity. Last, a still-empty URL falls back to the
' EWS_URL registry value. Most members run under On Error Resume Next, so failures surface only as
' False, Nothing or an MError text. The constructor stores the resolved values, which the instance
' SendMail hands to the eight-argument shared overload.
#If NET4 Then
Imports System.Security.Principal
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices.Autodiscover

Friend Class FastMailer
    Private _URL As String
    Private _SenderUsername As String
    Private _SenderDomain As String
    Private _SenderPass As String
    Private _Recipient As String
    Private _Subject As String
    Private _Body As String
    Private _AttachmentPath As String


    ''' <summary>
    ''' Asks the EWS helper for the service URL. When only a password is supplied,
    ''' FillUsernameDomain is tried first so the lookup has an account to work with. Any error
    ''' leaves the result Nothing, which later = "" tests treat as empty.
    ''' </summary>
    Public Shared Function GetEWSURL(Optional Username As String = "", Optional Password As String = "", Optional Domain As String = "") As String
        On Error Resume Next
        Dim objEWS As New EWS
        'Überprüft AD und Autodiscover nach EWS URL
        If Password <> "" And Username = "" Then
            objEWS.FillUsernameDomain(Username, Domain)
        End If
        GetEWSURL = objEWS.GetEWSURL(Username, Password, Domain)
        objEWS = Nothing
        ' Clears Err so a swallowed failure does not leave Err.Number set for the caller.
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns whatever the helper's info reports; on an error the Long result stays 0.
    ''' </summary>
    Public Shared Function info() As Long
        On Error Resume Next
        Dim objEWS As New EWS
        info = objEWS.info
        objEWS = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Both arguments are ByRef and passed straight to the helper, so callers get back whatever
    ''' username and domain it fills in.
    ''' </summary>
    Public Shared Sub FillUsernameDomain(ByRef Username As String, ByRef domain As String)
        On Error Resume Next
        Dim objEWS As New EWS
        objEWS.FillUsernameDomain(Username, domain)
        objEWS = Nothing
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Leaves every field Nothing. VB compares Nothing as equal to "", so the instance SendMail
    ''' then runs the full fallback chain with empty inputs.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Resolves URL, account and domain in the same order as the shared SendMail overloads.
    ''' Recipient, subject, body and attachment are stored unchanged.
    ''' </summary>
    Public Sub New(ByVal URL As String, ByVal SenderUsername As String, ByVal SenderDomain As String, ByVal SenderPass As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal AttachmentPath As String)
        On Error Resume Next
        Dim CurrentUser As String = WindowsIdentity.GetCurrent().Name
        If SenderPass <> "" And SenderUsername = "" Then
            FillUsernameDomain(SenderUsername, SenderDomain)
        End If
        If URL = "" Then
            URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
        End If
        ' An explicit "auto" triggers the same lookup as an empty URL.
        If URL = "auto" Then
            URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
        End If
        If SenderUsername = "" And CurrentUser <> "" Then
            If InStr(CurrentUser, "\") > 0 Then
                SenderUsername = Split(CurrentUser, "\")(1)
            End If
        End If
        If SenderDomain = "" And CurrentUser <> "" Then
            If InStr(CurrentUser, "\") > 0 Then
                SenderDomain = Split(CurrentUser, "\")(0)
            End If
        End If

        ' Last resort when neither the argument nor discovery produced a URL.
        If URL = "" Then
            URL = RegistryValueHKLM_and_HKCU("Software\Selravio\PDF", "EWS_URL", False)
        End If
        _URL = URL
        _SenderUsername = SenderUsername
        _SenderDomain = SenderDomain
        _SenderPass = SenderPass
        _Recipient = Recipient
        _Subject = Subject
        _Body = Body
        _AttachmentPath = AttachmentPath
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Returns True only when the file exists, a URL is resolved and the helper's upload reports
    ''' success. There is no fallback to the Windows identity here, so the credentialed EWS
    ''' constructor is used only when domain, username and password are all non-empty; otherwise the
    ''' URL-only one is used.
    ''' </summary>
    Public Shared Function UploadFile(ByVal FilePath As String, ByVal folder As WellKnownFolderName, Optional URL As String = "", Optional SenderUsername As String = "", Optional SenderPass As String = "", Optional SenderDomain As String = "", Optional ByRef AsAttachment As Boolean = True) As Boolean
        On Error Resume Next
        Dim objEWS As EWS
        UploadFile = False
        If FilePath <> "" Then
            If System.IO.File.Exists(FilePath) Then
                If SenderPass <> "" And SenderUsername = "" Then
                    FillUsernameDomain(SenderUsername, SenderDomain)
                End If
                If URL = "" Then
                    URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
                End If
                If URL = "auto" Then
                    URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
                End If
                If URL = "" Then
                    URL = RegistryValueHKLM_and_HKCU("Software\Selravio\pdf", "EWS_URL", False)
                End If
                If URL <> "" Then
                    If SenderDomain <> "" And SenderUsername <> "" And SenderPass <> "" Then
                        objEWS = New EWS(URL, SenderUsername, SenderDomain, SenderPass)
                    Else
                        objEWS = New EWS(URL)
                    End If
                    UploadFile = objEWS.UploadFile(FilePath, folder, AsAttachment)
                End If
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Sends a message given as CDO text. MError is reset first and then holds the helper's
    ''' LastError, a creation failure text, or a note that the text was empty. The result stays
    ''' False unless Send ran.
    ''' </summary>
    Public Shared Function SendMail(ByVal URL As String, ByVal SenderUsername As String, ByVal SenderDomain As String, ByVal SenderPass As String, ByVal CDOText As String, Optional ByRef MError As String = "") As Boolean
        On Error Resume Next
        Dim CurrentUser As String = WindowsIdentity.GetCurrent().Name
        MError = ""
        If SenderPass <> "" And SenderUsername = "" Then
            FillUsernameDomain(SenderUsername, SenderDomain)
        End If
        If URL = "" Then
            URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
        End If
        If URL = "auto" Then
            URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
        End If

        If SenderUsername = "" And CurrentUser <> "" Then
            If InStr(CurrentUser, "\") > 0 Then
                SenderUsername = Split(CurrentUser, "\")(1)
            End If
        End If
        If SenderDomain = "" And CurrentUser <> "" Then
            If InStr(CurrentUser, "\") > 0 Then
                SenderDomain = Split(CurrentUser, "\")(0)
            End If
        End If
   
        If URL = "" Then
            URL = RegistryValueHKLM_and_HKCU("Software\Selravio\PDF", "EWS_URL", False)
        End If
        ' Points the log at EWS.log in the install folder. The logged line carries URL, username
        ' and domain but not the password.
        LogFileName = GetInstallPath() & "EWS.log"
        Logge("Entering SendMail: " & URL & " " & SenderUsername & " " & SenderDomain, False, "")
        ' Clearing here makes the Err.Number test inside the With block reflect only the EWS
        ' construction.
        Err.Clear()
        Dim bool As Boolean
        ' Whitespace-only text counts as empty.
        If Trim(CDOText) <> "" Then
            With New EWS(URL, SenderUsername, SenderDomain, SenderPass)
                If Err.Number = 0 Then
                    ' The CDO text is converted by the helper and loaded as the message before
                    ' Send.
                    .SetEML(.text2cdo(CDOText))

                    bool = .Send

                    MError = .LastError
                Else
                    MError = "Could not create EWS Object"
                End If
            End With
        Else
            MError = "CDOText is empty"
            Logge("CDOText is empty", False, "")
        End If

        Err.Clear()
        SendMail = bool
    End Function
    ''' <summary>
    ''' Eight arguments match only the eight-parameter shared overload, so this sends the stored
    ''' recipient, subject, body and attachment rather than CDO text.
    ''' </summary>
    Public Function SendMail() As Boolean
        On Error Resume Next
        SendMail = SendMail(_URL, _SenderUsername, _SenderDomain, _SenderPass, _Recipient, _Subject, _Body, _AttachmentPath)
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns Nothing unless the path is non-empty and the file exists. The Err.Clear before the
    ''' checks means the Err.Number test reflects only the existence check.
    ''' </summary>
    Public Shared Function EMLPath2CDOobj(ByVal EMLPath As String) As Object
        On Error Resume Next
        EMLPath2CDOobj = Nothing
        Err.Clear()
        If EMLPath <> "" Then
            If System.IO.File.Exists(EMLPath) Then
                If Err.Number = 0 Then
                    Dim objEWS As New EWS
                    Return objEWS.EMLFile2cdo(EMLPath)
                End If
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Builds and sends a single-recipient message. The password is never taken from the identity,
    ''' so an empty password returns False without contacting the server. The same happens when the
    ''' username or domain stays empty after the fallbacks.
    ''' </summary>
    Public Shared Function SendMail(ByVal URL As String, ByVal SenderUsername As String, ByVal SenderDomain As String, ByVal SenderPass As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentPath As String = "") As Boolean
        On Error Resume Next
        Dim Sender As EWS = Nothing
        Dim CurrentUser As String = WindowsIdentity.GetCurrent().Name
        If SenderPass <> "" And SenderUsername = "" Then
            FillUsernameDomain(SenderUsername, SenderDomain)
        End If
        If URL = "" Then
            URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
        End If
        If URL = "auto" Then
            URL = GetEWSURL(SenderUsername, SenderPass, SenderDomain)
        End If
        SendMail = False
        If SenderUsername = "" And CurrentUser <> "" Then
            If InStr(CurrentUser, "\") > 0 Then
                SenderUsername = Split(CurrentUser, "\")(1)
            End If
        End If
        If SenderDomain = "" And CurrentUser <> "" Then
            If InStr(CurrentUser, "\") > 0 Then
                SenderDomain = Split(CurrentUser, "\")(0)
            End If
        End If

        If URL = "" Then
            URL = RegistryValueHKLM_and_HKCU("Software\Selravio\PDF", "EWS_URL", False)
        End If
        If SenderUsername <> "" And SenderDomain <> "" And SenderPass <> "" Then
            Sender = New EWS(URL, SenderUsername, SenderDomain, SenderPass)
            Sender.AddRecipient(Recipient, EWS.RecipientType.NormalRecipient)
            Sender.Subject = Subject
            ' Any "<" or ">" marks the body as HTML: "Hello <b>you</b>" goes to HTMLbody, and so
            ' does plain "a > b". Otherwise the body is sent as text.
            If InStr(Body, ">") > 0 Or InStr(Body, "<") > 0 Then
                Sender.HTMLbody = Body
            Else
                Sender.Textbody = Body
            End If
            ' Resets Err so the check below only reacts to the existence test.
            Err.Clear()
            If AttachmentPath <> "" Then
                ' A path containing a comma is passed on without the existence check. A single
                ' missing file is skipped and the mail is still sent.
                If System.IO.File.Exists(AttachmentPath) Or InStr(AttachmentPath, ",") > 0 Then
                    If Err.Number = 0 Then
                        Sender.AddAttachment(AttachmentPath, "")
                    End If
                End If
            End If
            SendMail = Sender.Send
        End If
        Err.Clear()
    End Function
    Public Shared ReadOnly Property FullUsernameWithDomain() As String
        Get
            On Error Resume Next
            FullUsernameWithDomain = WindowsIdentity.GetCurrent().Name
        End Get
    End Property
    Public Shared ReadOnly Property EMail As String
        Get
            On Error Resume Next
            ' Each read creates a fresh helper and returns its EMail; on an error the result is
            ' Nothing.
            Dim objEWS As New EWS
            Return objEWS.EMail
        End Get
    End Property
    Public Shared ReadOnly Property UPN As String
        Get
            On Error Resume Next
            ' Each read creates a fresh helper and returns its UPN; on an error the result is
            ' Nothing.
            Dim objEWS As New EWS
            Return objEWS.UPN
        End Get
    End Property
End Class
#End If

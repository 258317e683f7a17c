' Wraps Exchange mail operations over Exchange Web Services in a COM-visible class. On
' construction it writes the bundled EWS library files next to the assembly. The small public
' methods fill in a missing username and domain, resolve an empty or "auto" URL, and then forward
' the call to FastMailer. UploadItems2Folder and DownloadFolderEmails talk to EWS directly: one
' turns local files into items in a named mailbox folder, and the other saves items from a named
' folder and its direct subfolders as .eml files. Both rely on GetFolders to find or create that
' folder, and both add a text trace to _debugStr, which LastError falls back to. Errors are
' absorbed with On Error Resume Next, and the code checks Err.Number after the steps whose failure
' matters.
Imports System.IO
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net

''' <summary>
''' COM registration uses the class's ClassId, InterfaceId and EventsId constants; the members
''' marked Implements iBelneVo make up the COM interface.
''' </summary>
<ComClass(BelneVo.ClassId, BelneVo.InterfaceId, BelneVo.EventsId)> Public Class BelneVo
    ''' <summary>
    ''' Trace text built by GetFolders, UploadItems2Folder and DownloadFolderEmails.
    ''' DownloadFolderEmails resets it at its start, while the other two only append to it. It is
    ''' exposed through DebugStr and serves as the fallback text of LastError.
    ''' </summary>
    Private _debugStr As String = ""
    ''' <summary>
    ''' Set through the LastError property, cleared by SendEMLMail and then passed to
    ''' FastMailer.SendMail as its last argument.
    ''' </summary>
    Private _LastError As String = ""

    Public Sub New()
        MyBase.New()

        ' Runs before info() so that the library files it writes are in place before the first
        ' call into FastMailer.
        InstallResource()
        '--- Check and install if needed missing Exchange Webservices 
        Me.info()
        ' Leaves the Err object empty for the COM caller even when either call above recorded an
        ' error.
        Err.Clear()


    End Sub
    '-------------------------------------------------------------------------
    'Usage: DebugStr Property
    Public Property [DebugStr]() As String
        Get
            [DebugStr] = _debugStr
        End Get
        Set(ByVal Value As String)
            Me._debugStr = Value
        End Set
    End Property
    '-------------------------------------------------------------------------
    'Usage: LastError() Property
    Public Property [LastError]() As String
        Get
            ' The getter reports an explicit error first and falls back to the debug trace. The
            ' fallback is stored into _LastError, so later reads return that snapshot even after
            ' _debugStr grows, until a setter or SendEMLMail clears it.
            On Error Resume Next
            If _LastError Is Nothing Then _LastError = ""
            If _LastError = "" Then _LastError = Me.DebugStr
            ' A Nothing DebugStr would make _LastError Nothing again after the fallback, so it is
            ' normalised once more before it is returned.
            If _LastError Is Nothing Then _LastError = ""
            [LastError] = _LastError
        End Get
        Set(ByVal Value As String)
            _LastError = Value
        End Set
    End Property

    '-------------------------------------------------------------------------
    'Usage: InstallResource function
    Private Sub InstallResource()
        ' Resume Next lets a failure on one candidate directory, or a missing resource, go on to
        ' the next directory instead of aborting the constructor.
        On Error Resume Next
        Dim b() As Byte = {}
        Dim B1 As String = ""
        Dim i As Integer = 0
        Dim tmpPath As String
        ' Four candidate directories are fetched by the indexes 0 to 3 and visited in that order
        ' by the loop below. Any index that yields an empty path is skipped.
        Dim ModuleName1OPath As String = PlainHelper.AssemblyPath(0, False)
        Dim ModuleName1RPath As String = PlainHelper.AssemblyPath(1, False)
        Dim ModuleName1X86OPath As String = PlainHelper.AssemblyPath(2, False)
        Dim ModuleName1X86RPath As String = PlainHelper.AssemblyPath(3, False)
        tmpPath = ""
        For i = 0 To 3
            Select Case i
                Case 0
                    tmpPath = ModuleName1OPath
                Case 1
                    tmpPath = ModuleName1RPath
                Case 2
                    tmpPath = ModuleName1X86OPath
                Case 3
                    tmpPath = ModuleName1X86RPath
            End Select
            ' Clears before Directory.Exists so that the Err.Number test below reflects only that
            ' call, not an error from the previous directory.
            Err.Clear()

            If tmpPath <> "" Then
                If Directory.Exists(tmpPath) Then
                    If Err.Number = 0 Then
                        ' Guarantees a trailing backslash so that the file name can be appended
                        ' directly, e.g. C:\App becomes C:\App\ before
                        ' "Microsoft.Exchange.WebServices.dll" is added.
                        If Right(tmpPath, 1) <> "\" Then tmpPath = tmpPath & "\"

                        ' Existing files are never overwritten; only a missing DLL or XML is
                        ' written from the embedded resources.
                        If Not (File.Exists(tmpPath & "Microsoft.Exchange.WebServices.dll")) Then

                            b = My.Resources.Microsoft_Exchange_WebServices
                            Err.Clear()
                            ' A resource of 10 bytes or fewer is treated as unusable and nothing
                            ' is written. The Err check confirms that reading the resource itself
                            ' did not fail.
                            If b.Length > 10 Then
                                If Err.Number = 0 Then
                                    File.WriteAllBytes(tmpPath & "Microsoft.Exchange.WebServices.dll", b)
                                End If
                            End If
                            ' Drops the buffer before the next directory; each directory that
                            ' lacks the file reads the resource again.
                            Array.Resize(b, 0)
                        End If
                        If Not (File.Exists(tmpPath & "Microsoft.Exchange.WebServices.xml")) Then

                            ' The XML companion resource is a string, so it is written as text
                            ' rather than as bytes.
                            B1 = My.Resources.Microsoft_Exchange_WebServices1
                            Err.Clear()
                            If B1.Length > 10 Then
                                If Err.Number = 0 Then
                                    File.WriteAllText(tmpPath & "Microsoft.Exchange.WebServices.xml", B1)
                                End If
                            End If
                            B1 = ""

                        End If
                    End If

                End If
            End If

        Next

        ' Ensures the constructor sees no leftover error from the last write attempt.
        Err.Clear()

    End Sub
    '-------------------------------------------------------------------------
    Public Function info() As Integer Implements iBelneVo.info
        On Error Resume Next

        ' If FastMailer.info raises, Resume Next skips the assignment and the function returns 0.
        info = FastMailer.info()
        Err.Clear()

    End Function
    '-------------------------------------------------------------------------
    'Usage: EMLPath2CDOobj(string EMLPath) function
    Public Function EMLPath2CDOobj(ByVal EMLPath As String) As Object Implements iBelneVo.EMLPath2CDOobj
        On Error Resume Next

        ' On failure the result stays Nothing, because the assignment is skipped.
        EMLPath2CDOobj = FastMailer.EMLPath2CDOobj(EMLPath)
        Err.Clear()

    End Function
    '-------------------------------------------------------------------------
    'Usage: SendMail(string URL, string SenderUsername, string SenderDomain, string SenderPass, string Recipient, string Subject, string Body, string AttachmentPath) function
    Public Function SendMail(ByVal URL As String, ByVal SenderUsername As String, ByVal SenderDomain As String, ByVal SenderPass As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentPath As String = "") As Boolean Implements iBelneVo.SendMail
        On Error Resume Next

        ' Only when a password is given without a username does FillUsernameDomain fill both
        ' values by reference. Because this method's parameters are ByVal, the filled values apply
        ' only to this call and are never seen by the COM caller.
        If SenderPass <> "" And SenderUsername = "" Then
            Me.FillUsernameDomain(SenderUsername, SenderDomain)
        End If

        ' An empty URL or the literal "auto" switches to discovery through GetEWSURL with the
        ' credentials resolved above. Any other value is passed through unchanged.
        If URL = "" Or URL = "auto" Then URL = Me.GetEWSURL(SenderUsername, SenderPass, SenderDomain)
        ' Returns FastMailer's result; if that call raises, the skipped assignment leaves False.
        SendMail = FastMailer.SendMail(URL, SenderUsername, SenderDomain, SenderPass, Recipient, Subject, Body, AttachmentPath)
        Err.Clear()

    End Function
    '-------------------------------------------------------------------------
    'Usage: SendEMLMail(string CDOText, string URL, string SenderUsername, string SenderDomain, string SenderPass) function
    Public Function SendEMLMail(ByVal CDOText As String, ByVal URL As String, ByVal SenderUsername As String, ByVal SenderDomain As String, ByVal SenderPass As String) As Boolean Implements iBelneVo.SendEMLMail
        On Error Resume Next


        ' Cleared first so that an error from an earlier call is not reported for this send;
        ' FastMailer.SendMail receives it as its final argument.
        _LastError = ""

        ' Same fill rule as SendMail: a password with an empty username triggers
        ' FillUsernameDomain, and the results stay local to this call.
        If SenderPass <> "" And SenderUsername = "" Then
            Me.FillUsernameDomain(SenderUsername, SenderDomain)
        End If

        If URL = "" Or URL = "auto" Then URL = Me.GetEWSURL(SenderUsername, SenderPass, SenderDomain)

        ' LogFileName is set immediately before the Logge call. The logged line carries the URL,
        ' username and domain but never the password.
        PlainHelper.LogFileName = "EWS.log"
        PlainHelper.Logge("Entering SendEMLMail: " & URL & " " & SenderUsername & " " & SenderDomain, False, "")

        ' Uses the FastMailer.SendMail overload that takes the whole message text in CDOText,
        ' instead of recipient, subject, body and attachment.
        SendEMLMail = FastMailer.SendMail(URL, SenderUsername, SenderDomain, SenderPass, CDOText, _LastError)
        Err.Clear()

    End Function
    '-------------------------------------------------------------------------
    'Usage: EMail Property
    Public ReadOnly Property [EMail]() As String
        Get
            On Error Resume Next

            ' Read straight from FastMailer; if that read raises, an empty result is returned
            ' instead of an exception.
            EMail = FastMailer.EMail

        End Get
    End Property
    '-------------------------------------------------------------------------
    'Usage: UPN Property
    Public ReadOnly Property [UPN]() As String
        Get
            On Error Resume Next

            UPN = FastMailer.UPN

        End Get
    End Property
    '-------------------------------------------------------------------------
    'Usage: FullUsernameWithDomain property
    Public ReadOnly Property [FullUsernameWithDomain]() As String
        Get
            On Error Resume Next
            FullUsernameWithDomain = System.Security.Principal.WindowsIdentity.GetCurrent().Name

        End Get
    End Property
    '-------------------------------------------------------------------------
    'Usage: GetEWSURL(string Username, string Password, string Domain) function
    Public Function GetEWSURL(Optional ByVal Username As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "") As String Implements iBelneVo.GetEWSURL
        On Error Resume Next

        ' Discovery gets the same treatment as sending: a password without a username first fills
        ' username and domain from FastMailer.
        If Password <> "" And Username = "" Then
            Me.FillUsernameDomain(Username, Domain)
        End If

        GetEWSURL = FastMailer.GetEWSURL(Username, Password, Domain)
        Err.Clear()

    End Function
    '-------------------------------------------------------------------------
    'Usage: FillUsernameDomain(ByRef Username As String, ByRef domain As String) function
    Public Sub FillUsernameDomain(ByRef Username As String, ByRef domain As String) Implements iBelneVo.FillUsernameDomain
        On Error Resume Next

        ' Both parameters are ByRef here, so a COM caller that passes variables receives the
        ' filled username and domain.
        FastMailer.FillUsernameDomain(Username, domain)
        Err.Clear()

    End Sub
    '-------------------------------------------------------------------------
    'Usage: UploadFile2Inbox(string FilePath, string URL, string SenderUsername, string SenderPass, string SenderDomain, bool AsAttachment) function
    Public Function UploadFile2Inbox(ByVal FilePath As String, Optional ByVal URL As String = "", Optional ByVal SenderUsername As String = "", Optional ByVal SenderPass As String = "", Optional ByVal SenderDomain As String = "", Optional ByVal AsAttachment As Boolean = True) As Boolean Implements iBelneVo.UploadFile2Inbox
        On Error Resume Next

        ' Always targets the Inbox. Unlike SendMail, an empty or "auto" URL is forwarded to
        ' FastMailer.UploadFile as it stands.
        UploadFile2Inbox = FastMailer.UploadFile(FilePath, WellKnownFolderName.Inbox, URL, SenderUsername, SenderPass, SenderDomain, AsAttachment)
        Err.Clear()

    End Function

    '-------------------------------------------------------------------------
    'Usage: GetFolders function
    Private Function GetFolders(ByVal service As ExchangeService, Optional ByVal DelegateUser As String = "", Optional ByVal SearchFolderName As String = "Move2Archive", Optional ByRef SubFolders() As String = Nothing, Optional ByVal SubFolderName As String = "") As FolderId
        ' Returns the FolderId of the first folder directly under MsgFolderRoot whose trimmed
        ' display name matches SearchFolderName case-insensitively. It looks in the delegate's
        ' mailbox when DelegateUser contains "@". If SubFolderName is given, it returns the
        ' matching child of that folder instead, and it keeps the parent's id when no child
        ' matches. With an empty SubFolderName, it appends every child's name to SubFolders. A
        ' missing folder is created but not returned, so the caller must look it up again.
        On Error Resume Next
        Dim flded As Boolean = False

        Dim rf As Folder = Nothing
        Dim nrf As Folder = Nothing
        Dim nrfid As FolderId = Nothing

        Dim nf As Folder
        Dim nfrs As FindFoldersResults
        Dim nfv As FolderView
        Dim tnrf As Folder = Nothing

        Dim rfid As FolderId = Nothing
        Dim tnrfid As FolderId = Nothing
        _debugStr = _debugStr & "Entering GetFolders" & vbCrLf
        GetFolders = Nothing

        ' A blank name falls back to "Move2Archive", the same default that DownloadFolderEmails
        ' uses.
        If LCase(Trim(SearchFolderName)) = "" Then SearchFolderName = "Move2Archive"
        _debugStr = _debugStr & "FolderName: " & SearchFolderName & vbCrLf
        ' Without a service there is nothing to bind, so the result stays Nothing and only the
        ' trace records why.
        If service Is Nothing Or Err.Number <> 0 Then
            _debugStr = _debugStr & "There is no service: " & Err.Description & vbCrLf
            Exit Function
        End If

        Err.Clear()
        ' A delegate without "@" is discarded, e.g. "jdoe" becomes "" and the caller's own root
        ' folder is searched.
        If InStr(DelegateUser, "@") = 0 Then
            DelegateUser = ""
        End If

        Err.Clear()
        If Trim(DelegateUser) <> "" Then
            ' tnrfid is set only in the delegate case; it later decides under which root a newly
            ' created folder is saved.
            tnrfid = New FolderId(WellKnownFolderName.MsgFolderRoot, New Mailbox(DelegateUser))
            rf = Folder.Bind(service, tnrfid)
        Else
            rf = Folder.Bind(service, WellKnownFolderName.MsgFolderRoot)
        End If
        If rf Is Nothing Or Err.Number <> 0 Then
            _debugStr = _debugStr & "There is no rf: " & Err.Description & vbCrLf
            Exit Function

        End If


        ' A root with no child folders skips all searching and creating, so the result stays
        ' Nothing.
        If rf.ChildFolderCount > 0 Then
            _debugStr = _debugStr & "There are " & rf.ChildFolderCount & " folders" & vbCrLf
            Err.Clear()
            ' The page size equals the child count, so one FindFolders call returns every direct
            ' child. Requesting only the id and DisplayName keeps the response small.
            nfv = New FolderView(rf.ChildFolderCount)
            nfv.PropertySet = New PropertySet(BasePropertySet.IdOnly)
            nfv.PropertySet.Add(FolderSchema.DisplayName)
            nfv.Traversal = FolderTraversal.Shallow
            nfrs = rf.FindFolders(nfv)
            If nfrs Is Nothing Or Err.Number <> 0 Then
                _debugStr = _debugStr & "There are no search results: " & Err.Description & vbCrLf
                Exit Function
            End If

            If nfrs.Folders.Count > 0 Then
                For Each nf In nfrs
                    ' The comparison trims and lowercases both sides, so " move2archive" matches
                    ' "Move2Archive". The first match wins.
                    If LCase(Trim(nf.DisplayName)) = LCase(Trim(SearchFolderName)) Then
                        nrfid = nf.Id
                        GetFolders = nf.Id
                        flded = True
                        Exit For
                    End If
                Next
            End If
            ' Creation happens only when nothing matched and no subfolder was asked for. The new
            ' folder's id is not returned in this call, so the caller gets Nothing and must search
            ' again.
            If flded = False And Trim(SubFolderName) = "" Then
                Err.Clear()
                nrf = New Folder(service)
                nrf.DisplayName = SearchFolderName
                If tnrfid Is Nothing Then
                    nrf.Save(WellKnownFolderName.MsgFolderRoot)
                Else
                    If Trim(DelegateUser) <> "" Then
                        nrf.Save(tnrfid)
                    Else
                        nrf.Save(WellKnownFolderName.MsgFolderRoot)
                    End If
                End If
                If Err.Number <> 0 Then
                    Me._debugStr = _debugStr & "Create Folder " & SearchFolderName & ": " & Err.Description & vbCrLf
                End If
            End If
            ' The second phase opens the found folder in order to pick a child by name or to list
            ' all of its children.
            If flded = True Then
                If nrfid Is Nothing Then Exit Function
                Err.Clear()
                tnrf = Folder.Bind(service, nrfid)
                If tnrf Is Nothing Or Err.Number <> 0 Then Exit Function
                If tnrf.ChildFolderCount > 0 Then
                    _debugStr = _debugStr & "There are " & rf.ChildFolderCount & " folders" & vbCrLf
                    Err.Clear()
                    ' Same one-page, id-plus-name view as for the root, sized to the found
                    ' folder's own child count.
                    nfv = New FolderView(tnrf.ChildFolderCount)
                    nfv.PropertySet = New PropertySet(BasePropertySet.IdOnly)
                    nfv.PropertySet.Add(FolderSchema.DisplayName)
                    nfv.Traversal = FolderTraversal.Shallow
                    nfrs = tnrf.FindFolders(nfv)
                    If nfrs Is Nothing Or Err.Number <> 0 Then
                        Exit Function
                    End If

                    If nfrs.Folders.Count > 0 Then
                        For Each nf In nfrs
                            ' The child's id replaces the parent's id already assigned to the
                            ' result. When no child matches, the parent's id is returned.
                            If Trim(SubFolderName) <> "" Then
                                If LCase(Trim(nf.DisplayName)) = LCase(Trim(SubFolderName)) Then
                                    rfid = nf.Id
                                    GetFolders = nf.Id
                                    flded = True
                                    Exit For
                                End If
                            Else
                                ' Grows the array by one per child, so SubFolders must arrive as
                                ' an initialised array whose Length is 0 or more. Example:
                                ' children "A" and "B" turn an empty array into {"A","B"}. Calls
                                ' that pass a SubFolderName leave it untouched.
                                ReDim Preserve SubFolders(SubFolders.Length)
                                SubFolders(SubFolders.Length - 1) = nf.DisplayName
                            End If
                        Next
                    End If
                End If
            End If
        End If
        ' Releases all EWS object references before returning; the result has already been
        ' assigned.
        rf = Nothing
        nrf = Nothing
        nrfid = Nothing
        nf = Nothing
        nfrs = Nothing
        nfv = Nothing
        tnrf = Nothing
        rfid = Nothing
        tnrfid = Nothing
        Err.Clear()
    End Function
    '-------------------------------------------------------------------------
    'Usage: UploadItems2Folder function
    Public Function UploadItems2Folder(ByVal URL As String, ByVal Username As String, ByVal Domain As String, ByVal Pass As String, ByVal EmailAddress As String, ByVal LocalUploadFolder As String, Optional ByVal ImpersonationEmailAddress As String = "", Optional ByVal DelegateEmailAddress As String = "", Optional ByVal ExchangeFolder As String = "UploadFolder", Optional ByVal MaxItems As Integer = 10, Optional ByVal MaxBytes As Integer = 104857600, Optional ByVal DoNotSetAsRead As Integer = 0) As Boolean Implements iBelneVo.UploadItems2Folder
        ' Uploads up to MaxItems files from the top level of LocalUploadFolder as items into
        ' ExchangeFolder and moves each handled file into a done or error subfolder. It returns
        ' True once at least one Save succeeds, and stays False if any required argument is empty
        ' or no folder can be found.
        On Error Resume Next
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim fi As System.IO.FileInfo
        Dim l As Integer = 0
        Dim fid2 As ExtendedPropertyDefinition

        Dim eexv As ExchangeServerInfo
        Dim user1 As ImpersonatedUserId
        Dim FolderId1 As FolderId = Nothing
        Dim ews As ExchangeService = Nothing
        Dim rf As Folder = Nothing
        Dim FileName As String
        Dim FilesArray() As String = {}
        Dim em1 As EmailMessage = Nothing
        Dim tmpCDOEx As String = ""
        Dim extKey As RegistryKey = Nothing
        Dim fext As String = ""
        Dim fdir As String = ""
        Dim TmpMaxItems As Integer = 0
        Dim TmpMaxBytes As Integer = 0

        ' The trace records the connection inputs but never the password.
        _debugStr = _debugStr & "Server: " & URL & vbCrLf
        _debugStr = _debugStr & "Domain: " & Domain & vbCrLf
        _debugStr = _debugStr & "Username: " & Username & vbCrLf
        _debugStr = _debugStr & "EmailAddress: " & EmailAddress & vbCrLf
        _debugStr = _debugStr & "LocalUploadFolder: " & LocalUploadFolder & vbCrLf

        ' URL, Username, Pass and Domain must be non-blank after trimming; LocalUploadFolder and
        ' EmailAddress only need to be non-empty.
        If Trim(URL) <> "" And Trim(Username) <> "" And Trim(Pass) <> "" And Trim(Domain) <> "" And LocalUploadFolder <> "" And EmailAddress <> "" Then

            If LocalUploadFolder <> "" Then
                If Directory.Exists(LocalUploadFolder) Then
                    If Err.Number = 0 Then
                        ' GetFiles lists only the top level, so files already moved into the done\
                        ' or error\ subfolders are not picked up again.
                        FilesArray = Directory.GetFiles(LocalUploadFolder)
                        If FilesArray.Length > 0 Then
                            Err.Clear()
                            If Right(LocalUploadFolder, 1) <> "\" Then LocalUploadFolder = LocalUploadFolder & "\"
                            ' The callback is set process-wide on ServicePointManager, so it
                            ' applies to every HTTPS connection in the process, not just this
                            ' service.
                            ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback

                            ' The service speaks the Exchange2007_SP1 schema version regardless of
                            ' the server's actual version.
                            ews = New ExchangeService(ExchangeVersion.Exchange2007_SP1)
                            If ews Is Nothing Or Err.Number <> 0 Then
                                Exit Function
                            End If
                            ews.Credentials = New NetworkCredential(Username, Pass, Domain)

                            ' Up to three connection attempts run in loop order: l=1 uses the
                            ' given URL, l=2 uses autodiscovery from EmailAddress, and l=3 retries
                            ' the given URL. The first attempt after which ServerInfo reports a
                            ' MajorBuildNumber above 0 ends the loop.
                            For l = 1 To 3
                                Select Case l
                                    Case 2
                                        'set autodiscovery URL
                                        ews.AutodiscoverUrl(EmailAddress)
                                        rf = Folder.Bind(ews, WellKnownFolderName.MsgFolderRoot)
                                        eexv = ews.ServerInfo
                                        ' Cleared before MajorBuildNumber is read, so that a
                                        ' Nothing ServerInfo shows up as a fresh error and
                                        ' prevents the Exit For.
                                        Err.Clear()
                                        If eexv.MajorBuildNumber > 0 Then
                                            If Err.Number = 0 Then
                                                _debugStr = _debugStr & "Got Exchange Version (" & l & "): " & eexv.MajorBuildNumber & vbCrLf
                                                Exit For
                                            End If
                                        End If
                                    Case 1
                                        ' A URL without ".asmx" is treated as a bare host name:
                                        ' mailhost gets the https scheme and the
                                        ' /EWS/Exchange.asmx path added. A URL containing ".asmx"
                                        ' is used verbatim.
                                        If InStr(LCase(URL), ".asmx") = 0 Then
                                            ews.Url = New Uri("https://" & URL & "/EWS/Exchange.asmx")

                                        Else
                                            ews.Url = New Uri(URL)
                                        End If
                                        ' Reset so that a folder or server info left from an
                                        ' earlier attempt cannot count as success for this one.
                                        rf = Nothing
                                        eexv = Nothing

                                        Err.Clear()
                                        rf = Folder.Bind(ews, WellKnownFolderName.MsgFolderRoot)
                                        eexv = ews.ServerInfo
                                        Err.Clear()
                                        If eexv.MajorBuildNumber > 0 Then
                                            If Err.Number = 0 Then
                                                _debugStr = _debugStr & "Got Exchange Version (" & l & "): " & eexv.MajorBuildNumber & vbCrLf
                                                Exit For
                                            End If
                                        End If
                                    Case 3
                                        If InStr(LCase(URL), ".asmx") = 0 Then
                                            ews.Url = New Uri("https://" & URL & "/EWS/Exchange.asmx")
                                        Else
                                            ews.Url = New Uri(URL)
                                        End If

                                        rf = Nothing
                                        eexv = Nothing

                                        Err.Clear()
                                        rf = Folder.Bind(ews, WellKnownFolderName.MsgFolderRoot)
                                        eexv = ews.ServerInfo
                                        Err.Clear()
                                        If eexv.MajorBuildNumber > 0 Then
                                            If Err.Number = 0 Then
                                                _debugStr = _debugStr & "Got Exchange Version (" & l & "): " & eexv.MajorBuildNumber & vbCrLf
                                                Exit For
                                            End If
                                        End If
                                End Select
                            Next


                            ' Addresses without "@" are discarded, so impersonation and delegation
                            ' are off unless a full SMTP address is given.
                            If InStr(ImpersonationEmailAddress, "@") = 0 Then
                                ImpersonationEmailAddress = ""
                            End If

                            If InStr(DelegateEmailAddress, "@") = 0 Then
                                DelegateEmailAddress = ""
                            End If

                            ' A blank folder name falls back to "UploadFolder", the parameter's
                            ' default.
                            If Trim(ExchangeFolder) = "" Then
                                ExchangeFolder = "UploadFolder"
                            End If

                            Err.Clear()

                            ' Impersonation is applied after the connection attempts, so the
                            ' attempts run as the credential owner, while the folder lookup and
                            ' uploads run as the impersonated user.
                            If ImpersonationEmailAddress <> "" Then
                                user1 = New ImpersonatedUserId(ConnectingIdType.SmtpAddress, ImpersonationEmailAddress)
                                ews.ImpersonatedUserId = user1
                            End If
                            rf = Nothing

                            Err.Clear()

                            If DelegateEmailAddress <> "" Then
                                FolderId1 = GetFolders(ews, DelegateEmailAddress, ExchangeFolder)
                            Else
                                FolderId1 = GetFolders(ews, "", ExchangeFolder)
                            End If

                            ' When the lookup returns Nothing, the folder is created under the
                            ' service's own MsgFolderRoot, even in the delegate case, and then
                            ' looked up again to obtain its id.
                            If FolderId1 Is Nothing Then
                                Err.Clear()

                                rf = New Folder(ews)

                                rf.DisplayName = ExchangeFolder
                                rf.Save(WellKnownFolderName.MsgFolderRoot)
                                FolderId1 = Nothing

                                Err.Clear()
                                If DelegateEmailAddress <> "" Then
                                    FolderId1 = GetFolders(ews,
                                    DelegateEmailAddress, ExchangeFolder)
                                Else
                                    FolderId1 =
                                    GetFolders(ews, "", ExchangeFolder)
                                End If
                            End If

                            ' Without a destination folder id, nothing is uploaded and the result
                            ' stays False.
                            If FolderId1 Is Nothing Or Err.Number <> 0 Then
                                Exit Function

                            End If
                            ' A MaxItems below 2 is replaced by 10.
                            If MaxItems < 2 Then MaxItems = 10

                            Err.Clear()
                            ' The registry value is first read with the first flag True. If that
                            ' read fails or gives less than 2, it is read again with the flag
                            ' False. If it is still unusable, MaxItems is written back with both
                            ' flags True.
                            TmpMaxItems = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeUploadItems", True, False)
                            If Err.Number <> 0 Or TmpMaxItems < 2 Then
                                Err.Clear()
                                TmpMaxItems = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeUploadItems", False, False)
                            End If

                            If Err.Number <> 0 Or TmpMaxItems < 2 Then
                                Err.Clear()
                                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeUploadItems", True, True) = MaxItems
                            End If
                            Err.Clear()


                            ' Same pattern for bytes, where any value under 1024000 counts as
                            ' unusable and MaxBytes is written back.
                            TmpMaxBytes = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeUploadBytes", True, False)
                            If Err.Number <> 0 Or TmpMaxBytes < 1024000 Then
                                Err.Clear()
                                TmpMaxBytes = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeUploadBytes", False, False)
                            End If

                            If Err.Number <> 0 Or TmpMaxBytes < 1024000 Then
                                Err.Clear()
                                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeUploadBytes", True, True) = MaxBytes
                            End If
                            ' The effective limit is the larger of the argument and the registry
                            ' value. Example: argument 10 and registry 25 give 25; with only 7
                            ' files present, the cap below then gives 7.
                            If TmpMaxItems > MaxItems Then MaxItems = TmpMaxItems
                            If TmpMaxBytes > MaxBytes Then MaxBytes = TmpMaxBytes


                            If MaxItems > FilesArray.Length Then MaxItems = FilesArray.Length
                            ' One pass per file index. Skipped files, such as empty files or
                            ' thumbs.db, still use up a pass, so fewer than MaxItems items may be
                            ' uploaded.
                            For i = 0 To MaxItems - 1

                                em1 = Nothing
                                fid2 = Nothing
                                fi = Nothing
                                FileName = ""
                                fext = ""
                                tmpCDOEx = ""
                                fdir = ""
                                Err.Clear()
                                ' An empty path entry ends the whole loop rather than being
                                ' skipped.
                                If Trim(FilesArray(i)) = "" Then Exit For
                                If File.Exists(FilesArray(i)) Then
                                    Err.Clear()
                                    fi = New IO.FileInfo(FilesArray(i))
                                    ' A FileInfo that cannot be created skips this file and leaves
                                    ' it in place.
                                    If fi Is Nothing Or Err.Number <> 0 Then
                                        Continue For
                                    End If
                                    ' Zero-length files are neither uploaded nor moved. Every
                                    ' other file's size is added to j before any upload, thumbs.db
                                    ' included.
                                    If fi.Length > 0 Then
                                        j = j + fi.Length

                                        ' The file name is the text after the last backslash, e.g.
                                        ' C:\in\a.pdf gives a.pdf.
                                        FileName = Split(FilesArray(i), "\")(UBound(Split(FilesArray(i), "\")))
                                        ' thumbs.db is deleted instead of uploaded, and the next
                                        ' line skips the rest of the pass for it.
                                        If LCase(Trim(FileName)) = "thumbs.db" Then File.Delete(FilesArray(i))

                                        If LCase(Trim(FileName)) = "thumbs.db" Then Continue For

                                        ' fdir is the path minus the file name, e.g. C:\in\a.pdf
                                        ' gives C:\in\, including the trailing backslash.
                                        fdir = Left(FilesArray(i), Len(FilesArray(i)) - Len(FileName))

                                        If InStr(FileName, ".") > 0 Then
                                            ' The extension is taken after the last dot of the
                                            ' whole path and lowercased, e.g. Report.Final.DOCX
                                            ' gives docx. Its HKEY_CLASSES_ROOT default value then
                                            ' drives ItemClass below.
                                            fext = LCase(Trim(Split(FilesArray(i), ".")(UBound(Split(FilesArray(i), ".")))))

                                            If Trim(fext) <> "" Then
                                                ' When the extension has no registry key, the
                                                ' following calls raise under Resume Next and
                                                ' tmpCDOEx stays empty, so the item falls back to
                                                ' plain IPM.Document.
                                                extKey = Registry.ClassesRoot.OpenSubKey("." & fext, False)
                                                tmpCDOEx = extKey.GetValue("")
                                                extKey.Close()
                                            End If

                                        End If
                                        Err.Clear()

                                        em1 = New EmailMessage(ews)
                                        ' .eml files become messages built from their raw MIME
                                        ' bytes. PDFs get a fixed document class. Any other file
                                        ' becomes IPM.Document, or IPM.Document plus a registered
                                        ' type name that contains a dot (e.g. Some.Type.1 gives
                                        ' IPM.Document.Some.Type.1). Non-.eml items carry the file
                                        ' as an attachment, use the file name as Subject, and have
                                        ' From set when EmailAddress contains "@".
                                        Select Case fext
                                            Case "eml"
                                                em1.MimeContent = New MimeContent("UTF-8", System.IO.File.ReadAllBytes(FilesArray(i)))

                                            Case "pdf"
                                                em1.ItemClass = "IPM.Document.AcroExch.Document"
                                                em1.Subject = FileName
                                                em1.Attachments.AddFileAttachment(FilesArray(i))
                                                If InStr(EmailAddress, "@") > 0 Then
                                                    em1.From = New EmailAddress(Trim(EmailAddress))
                                                End If
                                            Case Else
                                                If InStr(tmpCDOEx, ".") > 0 Then
                                                    em1.ItemClass = "IPM.Document." & tmpCDOEx

                                                Else
                                                    em1.ItemClass = "IPM.Document"

                                                End If
                                                em1.Subject = FileName
                                                em1.Attachments.AddFileAttachment(FilesArray(i))
                                                If InStr(EmailAddress, "@") > 0 Then
                                                    em1.From = New EmailAddress(Trim(EmailAddress))
                                                End If

                                        End Select

                                        ' Every uploaded item gets this integer extended property
                                        ' set to 1 before the Update call.
                                        fid2 = New ExtendedPropertyDefinition(&HE07, MapiPropertyType.Integer)
                                        em1.SetExtendedProperty(fid2, "1")
                                        em1.Update(ConflictResolutionMode.AlwaysOverwrite)

                                        ' Any error from Update is discarded, so only the later
                                        ' Save decides whether the file counts as done or as an
                                        ' error.
                                        Err.Clear()

                                        ' IsRead is set before Save so that it is stored with the
                                        ' new item: DoNotSetAsRead = 1 leaves it unread, and any
                                        ' other value marks it read.
                                        If DoNotSetAsRead = 1 Then
                                            em1.IsRead = False
                                        Else
                                            em1.IsRead = True
                                        End If

                                        Err.Clear()

                                        ' The result becomes True on the first successful Save and
                                        ' is never reset, so one good upload makes the whole call
                                        ' succeed.
                                        em1.Save(FolderId1)
                                        If Err.Number = 0 Then UploadItems2Folder = True
                                        If DoNotSetAsRead = 1 Then
                                            em1.IsRead = False
                                        Else
                                            em1.IsRead = True
                                        End If

                                        ' Err.Number still reflects the Save, so a stored item is
                                        ' moved to fdir\done\ and a failed one to fdir\error\.
                                        ' Example: C:\in\a.pdf goes to C:\in\done\a.pdf.
                                        If fdir <> "" Then
                                            If Err.Number = 0 Then
                                                If Right(fdir, 1) <> "\" Then fdir = fdir & "\"
                                                fdir = fdir & "done\"
                                            Else
                                                If Right(fdir, 1) <> "\" Then fdir = fdir & "\"
                                                fdir = fdir & "error\"
                                            End If
                                            If Not (Directory.Exists(fdir)) Then Directory.CreateDirectory(fdir)

                                            If Directory.Exists(fdir) Then
                                                If Right(fdir, 1) <> "\" Then fdir = fdir & "\"
                                                ' File.Move raises when the target already exists.
                                                ' The file then stays in the upload folder and is
                                                ' met again on the next call.
                                                File.Move(FilesArray(i), fdir & FileName)

                                            End If

                                        End If
                                        fid2 = Nothing

                                        em1 = Nothing
                                        Err.Clear()
                                    End If

                                End If
                                ' The byte cap is checked after each file, so the file that
                                ' crosses it is still uploaded. Example: with MaxBytes 104857600
                                ' and 60 MB files, j is 62914560 after the first and 125829120
                                ' after the second, so the loop stops after two uploads.
                                If j > MaxBytes Then
                                    Exit For
                                End If

                            Next
                        End If
                    End If

                End If
            End If
        End If
        ' Releases the EWS objects on every path that reaches the end.
        rf = Nothing
        eexv = Nothing
        ews = Nothing
        FolderId1 = Nothing
        Err.Clear()
    End Function
    '-------------------------------------------------------------------------
    'Usage: RemoteCertificateValidationCallback function
    Private Shared Function RemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        On Error Resume Next
        ' Accepts a server certificate only when the platform reported no SSL policy errors for
        ' it.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    '-------------------------------------------------------------------------
    'Usage: LocalCertificateValidationCallback function
    Private Shared Function LocalCertificateValidationCallback(ByVal sender As Object, ByVal targetHost As String, ByVal localCertificates As X509CertificateCollection, ByVal remoteCertificate As X509Certificate, ByVal acceptableIssuers As String()) As X509Certificate
        On Error Resume Next
        Return localCertificates(0)
    End Function
    '-------------------------------------------------------------------------
    'Usage: DownloadFolderEmails function
    Public Function DownloadFolderEmails(ByVal URL As String, ByVal Username As String, ByVal Domain As String, ByVal Pass As String, ByVal EmailAddress As String, Optional ByVal ImpersonationEmailAddress As String = "", Optional ByVal DelegateEmailAddress As String = "", Optional ByRef DumpFolder As String = "", Optional ByVal ExchangeFolder As String = "Move2Archive", Optional ByVal MaxItems As Integer = 10, Optional ByVal MaxBytes As Integer = 10485760, Optional ByVal DeleteAfterDump As Boolean = True) As Boolean Implements iBelneVo.DownloadFolderEmails
        ' Saves up to MaxItems items (and roughly MaxBytes of MIME) from ExchangeFolder and then
        ' from each of its direct subfolders as .eml files in DumpFolder. Each file is prefixed
        ' with an X-Receiver header line, and items are moved to Deleted Items when
        ' DeleteAfterDump is set. It returns True once any .eml is confirmed on disk. DumpFolder
        ' is ByRef and hands back the folder that was actually used.
        On Error Resume Next
        Err.Clear()

        Dim setuser As ImpersonatedUserId
        Dim rfi As FolderId = Nothing
        Dim ews As ExchangeService = Nothing
        Dim i As Integer = 0
        Dim Count As Integer = 0

        Dim FInfo1 As FindItemsResults(Of Item)
        Dim c As Integer = 0
        Dim x As Integer = 0

        Dim baEmlContent() As Byte = {}
        Dim baCDOTEXT() As Byte = {}
        Dim baCDOHEADER() As Byte = {}
        Dim item1 As Item
        Dim item2 As Item
        Dim SetProps As PropertySet
        Dim tmpMaxItems As Integer
        Dim tmpMaxBytes As Integer

        Dim TmpSubFolders() As String
        Dim tmpFolderName As String = ""

        Dim TargetEmailAddress As String = ""

        Dim eexv As ExchangeServerInfo
        Dim rf As Folder = Nothing
        Dim nfo As String = ""

        ' Placeholder for the generated file name; it is replaced for every item before any file
        ' is written.
        Dim ReceivedDatestring As String = "0000000000000000"
        Dim SubFolderCount As Integer = 0

        Dim NewItemId As Integer = 0

        ' Unlike the upload path, this method starts a fresh trace instead of appending to the
        ' previous one.
        _debugStr = "Starting DownloadFolderEmails" & vbCrLf
        DownloadFolderEmails = False
        ' tmpMaxItems is a new local and is always 0 here, so the registry is always consulted. An
        ' unreadable value or one below 1 is replaced by MaxItems (10 if that is below 1) and
        ' written back.
        If tmpMaxItems = 0 Then
            Err.Clear()

            tmpMaxItems = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeDownloadItems", True, False)
            If Err.Number <> 0 Or tmpMaxItems < 1 Then
                tmpMaxItems = MaxItems
                If tmpMaxItems < 1 Then tmpMaxItems = 10
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeDownloadItems", True, True) = tmpMaxItems
            End If

        End If

        ' For bytes, an unusable registry value is replaced by MaxBytes, raised to at least
        ' 1024000, and written back.
        If tmpMaxBytes = 0 Then
            Err.Clear()
            tmpMaxBytes = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeDownloadBytes", True, False)
            If Err.Number <> 0 Or tmpMaxBytes < 1 Then
                tmpMaxBytes = MaxBytes
                If tmpMaxBytes < 1024000 Then tmpMaxBytes = 1024000
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\MaxExchangeDownloadBytes", True, True) = tmpMaxBytes
            End If

        End If
        Err.Clear()
        ' The larger of the registry and argument limits wins. Example: argument 10 and registry
        ' 50 give 50 items per call.
        If tmpMaxBytes > MaxBytes Then MaxBytes = tmpMaxBytes
        If tmpMaxItems > MaxItems Then MaxItems = tmpMaxItems
        ' DumpFolder is resolved in order: the argument, the registry read with flag True, the
        ' registry read with flag False, and finally an ExchangeDownloadFolder\ directory under
        ' the install path (or under the assembly path when the install path is empty).
        If Trim(DumpFolder) = "" Then
            DumpFolder = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\ExchangeDownloadFolder", True, False)
        End If
        If Trim(DumpFolder) = "" Then
            DumpFolder = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\ExchangeDownloadFolder", False, False)
        End If
        If Trim(DumpFolder) = "" Then
            DumpFolder = PlainHelper.GetInstallPath()
            If Trim(DumpFolder) = "" Then
                DumpFolder = PlainHelper.AssemblyPath(0, False)
            End If
            If Trim(DumpFolder) <> "" Then
                ' Both the base directory and its ExchangeDownloadFolder\ child are created as
                ' needed. If either cannot be confirmed, DumpFolder ends up empty and the guard
                ' below refuses to run.
                If Not (Directory.Exists(DumpFolder)) Then Directory.CreateDirectory(DumpFolder)
                If Directory.Exists(DumpFolder) Then
                    If Right(DumpFolder, 1) <> "\" Then DumpFolder = DumpFolder & "\"
                    DumpFolder = DumpFolder & "ExchangeDownloadFolder\"
                    If Not (Directory.Exists(DumpFolder)) Then Directory.CreateDirectory(DumpFolder)
                    If Directory.Exists(DumpFolder) Then
                        ' Stored under the flag-False registry entry, which the second lookup
                        ' above reads on later calls.
                        PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SMTP\ExchangeDownloadFolder", False, False) = DumpFolder
                    Else
                        DumpFolder = ""
                    End If
                Else
                    DumpFolder = ""
                End If

            Else
                DumpFolder = ""
            End If

        End If

        _debugStr = _debugStr & "Server: " & URL & vbCrLf
        _debugStr = _debugStr & "Domain: " & Domain & vbCrLf
        _debugStr = _debugStr & "Username: " & Username & vbCrLf
        _debugStr = _debugStr & "EmailAddress: " & EmailAddress & vbCrLf
        _debugStr = _debugStr & "DumpFolder: " & DumpFolder & vbCrLf
        Err.Clear()
        ' All connection values and a resolved DumpFolder are required. Otherwise only "Missing
        ' Property" is traced and False is returned.
        If Trim(URL) <> "" And Trim(Username) <> "" And Trim(Pass) <> "" And Trim(Domain) <> "" And DumpFolder <> "" And EmailAddress <> "" Then
            If Directory.Exists(DumpFolder) Then
                If Right(DumpFolder, 1) <> "\" Then DumpFolder = DumpFolder & "\"

                ' Same process-wide rule as in UploadItems2Folder: only certificates without
                ' policy errors are accepted.
                ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback

                ews = New ExchangeService(ExchangeVersion.Exchange2007_SP1)
                If ews Is Nothing Or Err.Number <> 0 Then
                    GoTo Show_Me_The_Exit
                End If
                ews.Credentials = New NetworkCredential(Username, Pass, Domain)

                ' Same three-attempt order as the upload path (given URL, autodiscovery, given URL
                ' again), except that here the first attempt also traces the bind error text.
                For i = 1 To 3
                    Select Case i
                        Case 2
                            'set autodiscovery URL
                            ews.AutodiscoverUrl(EmailAddress)
                            rf = Folder.Bind(ews, WellKnownFolderName.MsgFolderRoot)
                            eexv = ews.ServerInfo
                            Err.Clear()
                            If eexv.MajorBuildNumber > 0 Then
                                If Err.Number = 0 Then
                                    _debugStr = _debugStr & "Got Exchange Version (" & i & "): " & eexv.MajorBuildNumber & vbCrLf
                                    Exit For
                                End If
                            End If
                        Case 1
                            If InStr(LCase(URL), ".asmx") = 0 Then
                                ews.Url = New Uri("https://" & URL & "/EWS/Exchange.asmx", UriKind.Absolute)

                            Else
                                ews.Url = New Uri(URL)
                            End If
                            If ews Is Nothing Then
                                Continue For
                            End If
                            rf = Nothing
                            eexv = Nothing

                            Err.Clear()
                            rf = Folder.Bind(ews, WellKnownFolderName.MsgFolderRoot)
                            If Err.Number <> 0 Then
                                nfo = Err.Description
                                _debugStr = _debugStr & "Bind Error: " & nfo & vbCrLf

                            End If
                            eexv = ews.ServerInfo
                            Err.Clear()
                            If eexv.MajorBuildNumber > 0 Then
                                If Err.Number = 0 Then
                                    _debugStr = _debugStr & "Got Exchange Version (" & i & "): " & eexv.MajorBuildNumber & vbCrLf
                                    Exit For
                                End If
                            End If
                        Case 3
                            If InStr(LCase(URL), ".asmx") = 0 Then
                                ews.Url = New Uri("https://" & URL & "/EWS/Exchange.asmx")
                            Else
                                ews.Url = New Uri(URL)
                            End If

                            rf = Nothing
                            eexv = Nothing

                            Err.Clear()
                            rf = Folder.Bind(ews, WellKnownFolderName.MsgFolderRoot)
                            eexv = ews.ServerInfo
                            Err.Clear()
                            If eexv.MajorBuildNumber > 0 Then
                                If Err.Number = 0 Then
                                    _debugStr = _debugStr & "Got Exchange Version (" & i & "): " & eexv.MajorBuildNumber & vbCrLf
                                    Exit For
                                End If
                            End If
                    End Select
                Next


                ' As with uploads, addresses without "@" switch impersonation and delegation off.
                If InStr(ImpersonationEmailAddress, "@") = 0 Then
                    ImpersonationEmailAddress = ""
                End If

                If InStr(DelegateEmailAddress, "@") = 0 Then
                    DelegateEmailAddress = ""
                End If

                If Trim(ExchangeFolder) = "" Then
                    ExchangeFolder = "Move2Archive"
                End If

                Err.Clear()
                ' The receiver written into each file's header is, in order of preference, the
                ' impersonated address, then the delegate address, then EmailAddress.
                If ImpersonationEmailAddress <> "" Then
                    setuser = New ImpersonatedUserId(ConnectingIdType.SmtpAddress, ImpersonationEmailAddress)
                    ews.ImpersonatedUserId = setuser
                    If Trim(TargetEmailAddress) = "" Then
                        TargetEmailAddress = ImpersonationEmailAddress
                    End If
                End If

                tmpFolderName = ""
                ' Starts with an empty, non-Nothing array, because GetFolders reads its Length
                ' while appending child names.
                ReDim TmpSubFolders(-1)


                Err.Clear()

                If DelegateEmailAddress <> "" Then
                    If Trim(TargetEmailAddress) = "" Then
                        TargetEmailAddress = DelegateEmailAddress
                    End If

                    ' tmpFolderName is empty on this first call, so GetFolders returns the main
                    ' folder's id and fills TmpSubFolders with the names of its direct children.
                    rfi = GetFolders(ews, DelegateEmailAddress, ExchangeFolder, TmpSubFolders, tmpFolderName)

                Else
                    rfi = GetFolders(ews, "", ExchangeFolder, TmpSubFolders, tmpFolderName)

                End If

                If TmpSubFolders.Length > 0 Then
                    SubFolderCount = TmpSubFolders.Length
                Else
                    SubFolderCount = 0
                End If
                If Trim(TargetEmailAddress) = "" Then

                    TargetEmailAddress = EmailAddress

                End If

                ' The header is added only when the receiver contains "@"; otherwise baCDOHEADER
                ' stays empty and each .eml is written exactly as Exchange returned it. Example:
                ' a@b gives the bytes of "X-Receiver: a@b" followed by CRLF.
                If InStr(TargetEmailAddress, "@") > 0 Then
                    baCDOHEADER = System.Text.Encoding.ASCII.GetBytes("X-Receiver: " & TargetEmailAddress & vbCrLf)
                End If

                ' Pass 0 reads the main folder, and passes 1 to SubFolderCount read each child in
                ' turn, e.g. two children give three passes.
                For x = 0 To SubFolderCount

                    c = 0


                    If x > 0 Then
                        rfi = Nothing
                        ' Passing the child's name as SubFolderName makes GetFolders return that
                        ' child's id and leaves TmpSubFolders unchanged during the loop.
                        tmpFolderName = TmpSubFolders(x - 1)

                        Err.Clear()

                        If DelegateEmailAddress <> "" Then
                            If Trim(TargetEmailAddress) = "" Then TargetEmailAddress = DelegateEmailAddress

                            rfi = GetFolders(ews, DelegateEmailAddress, ExchangeFolder, TmpSubFolders, tmpFolderName)
                        Else
                            rfi = GetFolders(ews, "", ExchangeFolder, TmpSubFolders, tmpFolderName)
                        End If

                    End If

                    Err.Clear()
                    If rfi Is Nothing Or Err.Number <> 0 Then
                        _debugStr = _debugStr & "Could not get exchange root folder" & vbCrLf
                        ' A folder that cannot be resolved is skipped, but the shared limit checks
                        ' at NextFolder still run.
                        GoTo NextFolder
                    End If

                    Err.Clear()
                    ' Only the first page, of MaxItems items, is read per folder, so any further
                    ' items wait for the next call.
                    FInfo1 = ews.FindItems(rfi, New ItemView(MaxItems))
                    If FInfo1.Items.Count > 0 Then
                        If FInfo1 Is Nothing Or Err.Number <> 0 Then
                            _debugStr = _debugStr & "Did not find any itmes or object is zero" & vbCrLf 'Nothing to download...
                        Else

                            For Each item1 In FInfo1.Items
                                c = c + 1
                                If item1 Is Nothing Then
                                    _debugStr = _debugStr & "Mail Item is zero" & vbCrLf
                                    Exit For
                                End If
                                ReDim baEmlContent(-1)
                                ReDim baCDOTEXT(-1)
                                ReceivedDatestring = ""
                                ' The name is built by hashing the current time, subject, running
                                ' counter and received time, keeping the rightmost 16 characters
                                ' of GenerateMD5_HEX, hashing again and keeping the first 8 in
                                ' upper case. The counter keeps two items with the same subject in
                                ' the same second apart.
                                ReceivedDatestring = Right(PlainHelper.GenerateMD5_HEX(PlainHelper.Get_Date_SecondsSTR(Now) & PlainHelper.Get_Minutes(Now) & item1.Subject & NewItemId & PlainHelper.Get_Date_SecondsSTR(item1.DateTimeReceived)), 16)


                                ReceivedDatestring = UCase(Left(PlainHelper.GenerateMD5_HEX(ReceivedDatestring & PlainHelper.Get_Date_SecondsSTR(Now) & PlainHelper.Get_Minutes(Now) & item1.Subject & ReceivedDatestring), 8))
                                Err.Clear()
                                ' When the received time formats to a non-empty string, the name
                                ' becomes that string, then "_", then the 8 hash characters, all
                                ' upper case.
                                If Trim(PlainHelper.Get_Date_SecondsSTR(item1.DateTimeReceived)) <> "" Then
                                    If Err.Number = 0 Then
                                        ReceivedDatestring = UCase(PlainHelper.Get_Date_SecondsSTR(item1.DateTimeReceived) & "_" & ReceivedDatestring)
                                    End If
                                End If
                                ' Only the MIME content is requested, which is all that gets
                                ' written to disk.
                                SetProps = New PropertySet(New PropertyDefinitionBase() {ItemSchema.MimeContent})

                                ' Binding is tried as an EmailMessage, then as a PostItem, then as
                                ' a generic Item. A failed Bind is skipped under Resume Next,
                                ' leaving item2 Nothing so the next form is tried.
                                item2 = Microsoft.Exchange.WebServices.Data.EmailMessage.Bind(ews, item1.Id, SetProps)
                                If item2 Is Nothing Then item2 = Microsoft.Exchange.WebServices.Data.PostItem.Bind(ews, item1.Id, SetProps)
                                If item2 Is Nothing Then item2 = Microsoft.Exchange.WebServices.Data.Item.Bind(ews, item1.Id, SetProps)
                                If item2 Is Nothing Then

                                Else

                                    Err.Clear()

                                    baEmlContent = item2.MimeContent.Content()
                                    ' Items with empty MIME are neither written, counted nor
                                    ' deleted.
                                    If baEmlContent.Length > 0 Then
                                        ' NewItemId counts the files written across all folders.
                                        ' Count adds the MIME bytes only, without the header.
                                        NewItemId = NewItemId + 1
                                        Count = Count + baEmlContent.Length()
                                        ' The output buffer is the header followed by the MIME
                                        ' bytes. Example: a 20-byte header and 1000 bytes of MIME
                                        ' give 1020 bytes, with the MIME starting at offset 20.
                                        ReDim Preserve baCDOTEXT(baEmlContent.Length() + baCDOHEADER.Length() - 1)
                                        System.Array.Copy(baCDOHEADER, baCDOTEXT, baCDOHEADER.Length())
                                        System.Array.Copy(baEmlContent, 0, baCDOTEXT, baCDOHEADER.Length(), baEmlContent.Length())
                                        ' A .lock file with the same base name exists while the
                                        ' .eml and its alternate stream are written, and is
                                        ' deleted afterwards.
                                        File.WriteAllText(DumpFolder & ReceivedDatestring & ".lock", "lock")

                                        File.WriteAllBytes(DumpFolder & ReceivedDatestring & ".eml", baCDOTEXT)

                                        ' On subfolder passes, the subfolder name is stored in a
                                        ' "subfolder.txt" alternate stream on the .eml itself.
                                        If Trim(tmpFolderName) <> "" Then AlternateFileStream.WriteStringToFile(DumpFolder & ReceivedDatestring & ".eml", "subfolder.txt", tmpFolderName)
                                        File.Delete(DumpFolder & ReceivedDatestring & ".lock")
                                        ' The mailbox items are moved to Deleted Items only after
                                        ' the .eml is confirmed on disk, and only when
                                        ' DeleteAfterDump is True.
                                        If File.Exists(DumpFolder & ReceivedDatestring & ".eml") Then
                                            DownloadFolderEmails = True
                                            _debugStr = _debugStr & "Subject: " & item1.Subject & vbCrLf
                                            If DeleteAfterDump = True Then
                                                item2.Delete(DeleteMode.MoveToDeletedItems)
                                                item1.Delete(DeleteMode.MoveToDeletedItems)
                                            End If
                                        End If
                                    End If

                                End If
                                item2 = Nothing
                                SetProps = Nothing
                                ReDim baEmlContent(-1)
                                ReDim baCDOTEXT(-1)
                                ReceivedDatestring = ""
                                ' The item limit counts across all folders, e.g. with MaxItems 10
                                ' and 6 items saved from the main folder, at most 4 more are taken
                                ' from subfolders.
                                If MaxItems > 0 Then
                                    If NewItemId = MaxItems Or NewItemId > MaxItems Then
                                        Exit For
                                    End If
                                End If
                                ' The byte limit applies only once more than 102400 bytes have
                                ' been saved. Example: Count 150000 with MaxBytes 10485760 keeps
                                ' going, and the loop stops once Count reaches MaxBytes.
                                If Count > 102400 Then
                                    If Count = MaxBytes Or Count > MaxBytes Then
                                        Exit For
                                    End If

                                End If

                                If c > FInfo1.Items.Count + 1 Then
                                    Exit For
                                End If
                            Next

                        End If
                    Else
                        _debugStr = _debugStr & "Did not find any itmes" & vbCrLf 'Nothing to download...
                    End If
' Reached after every folder, including skipped ones. The same item and byte limits stop the
' subfolder loop as well.
NextFolder:
                    If MaxItems > 0 Then
                        If NewItemId = MaxItems Or NewItemId > MaxItems Then
                            Exit For
                        End If
                    End If
                    If Count > 102400 Then
                        If Count = MaxBytes Or Count > MaxBytes Then
                            Exit For
                        End If
                    End If

                Next

            Else
                _debugStr = _debugStr & DumpFolder & " does not exist" & vbCrLf
            End If
        Else
            _debugStr = _debugStr & "Missing Property" & vbCrLf
        End If
' The single exit point for the early GoTo and for normal completion; it closes the trace.
Show_Me_The_Exit:
        _debugStr = _debugStr & "Leaving DownloadFolderEmails" & vbCrLf
        Err.Clear()
        Exit Function

    End Function
    '-------------------------------------------------------------------------
End Class

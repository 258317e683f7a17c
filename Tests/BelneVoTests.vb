' Drives BelneVo through late-bound calls on a COM object created by ProgID and checks the results
' as files in a mail store on disk. The constructor lays out Root with mailbox folders, an
' accounts file and a directory file. It points the EWS_STORE_ROOT and AD_DIRECTORY_FILE variables
' at them and records RegASMPath before it creates the object. Mails reads a mailbox folder's .eml
' files back, NewFile writes inputs under Root\files, and Deliver fills any folder by sending
' mails and moving them out of the inbox.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' BelneVo as a COM client calls it, against a mailbox store with two mailboxes on one server that
''' each test lays out anew.
''' </summary>
Public Class BelneVoTests
    Implements IDisposable
    Private Const Server As String = "mail.selravio.test"
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, and the "N" GUID gives each one its own tree, so
    ''' tests never see each other's mails.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "SelravioStore", Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' As Object, calls bind at run time, which is how LastError, DebugStr, EMail, UPN and
    ''' FullUsernameWithDomain are reached though iBelneVo doesn't declare them.
    ''' </summary>
    Private o As Object

    Public Sub New()
        For Each box As String In {"alice@selravio.test", "bob@selravio.test"}
            For Each folder As String In {"Inbox", "Sent Items", "Deleted Items"}
                Directory.CreateDirectory(Path.Combine(Root, Server, box, folder))
            Next
        Next
        ' Each line is user;domain;password;address, matching the credentials the calls below
        ' pass; any other password is expected to fail.
        File.WriteAllLines(Path.Combine(Root, Server, "accounts.txt"), {"alice;SELRAVIO;pw1;alice@selravio.test", "bob;SELRAVIO;pw2;bob@selravio.test"})
        ' Maps the current Windows user to a mail address and a UPN, the values EMail and UPN are
        ' expected to return.
        File.WriteAllText(Path.Combine(Root, "directory.txt"), Environment.UserName & ";alice@selravio.test;alice@selravio.local")
        Environment.SetEnvironmentVariable("EWS_STORE_ROOT", Root)
        Environment.SetEnvironmentVariable("AD_DIRECTORY_FILE", Path.Combine(Root, "directory.txt"))
        ' Writing under HKLM needs an elevated process. The runtime folder doesn't exist yet; only
        ' New_InstallsTheEwsLibraryWhereItIsMissing creates it.
        Registry.LocalMachine.CreateSubKey("Software\Selravio").SetValue("RegASMPath", Path.Combine(Root, "runtime"))
        o = CreateObject("BelneVo.BelneVo")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Puts back the value that ClsRegisterDll_RecordsTheRuntimeFolder replaces.
        Registry.LocalMachine.CreateSubKey("Software\Selravio").SetValue("RegASMPath", Path.Combine(Root, "runtime"))
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Only *.eml files count, so .props files beside them are ignored; GetFiles order isn't fixed,
    ''' so callers never rely on positions.
    ''' </summary>
    Private Function Mails(ByVal Box As String, ByVal Folder As String) As String()
        Return Directory.GetFiles(Path.Combine(Root, Server, Box, Folder), "*.eml").Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Private Function NewFile(ByVal Name As String, ByVal Content As String) As String
        Dim p As String = Path.Combine(Root, "files", Name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, Content)
        Return p
    End Function

    <Fact>
    Public Sub New_InstallsTheEwsLibraryWhereItIsMissing()
        ' The constructor's object saw no runtime folder; the one created after it exists is
        ' expected to copy in the EWS library, byte for byte, and its XML file.
        Directory.CreateDirectory(Path.Combine(Root, "runtime"))
        o = CreateObject("BelneVo.BelneVo")
        Assert.Equal(1, CInt(o.info))
        Dim library As String = GetType(Microsoft.Exchange.WebServices.Data.ExchangeService).Assembly.Location
        Assert.Equal(File.ReadAllBytes(library), File.ReadAllBytes(Path.Combine(Root, "runtime", "Microsoft.Exchange.WebServices.dll")))
        Assert.Contains("<doc>", File.ReadAllText(Path.Combine(Root, "runtime", "Microsoft.Exchange.WebServices.xml")))
    End Sub

    <Fact>
    Public Sub SendMail_DeliversToTheRecipientAndKeepsACopy()
        Dim attachment As String = NewFile("report.txt", "report")
        Assert.True(o.SendMail(Server, "alice", "SELRAVIO", "pw1", "bob@selravio.test", "Quarterly", "Plain body", attachment))
        Dim received As String = Assert.Single(Mails("bob@selravio.test", "Inbox"))
        Assert.Contains("Subject: Quarterly", received)
        Assert.Contains("text/plain", received)
        Assert.Contains("filename=""report.txt""", received)
        ' "report" is six UTF-8 bytes whose Base64 is cmVwb3J0; finding it shows the file went in
        ' as an encoded attachment part.
        Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("report")), received)
        Assert.Single(Mails("alice@selravio.test", "Sent Items"))
    End Sub

    <Fact>
    Public Sub SendMail_SendsHtml_FindsTheServerByAutodiscover_AndFailsOnWrongCredentials()
        ' Neither "auto" nor an empty URL is a host name; both are expected to find the server
        ' through the current user's directory address.
        Assert.True(o.SendMail("auto", "alice", "SELRAVIO", "pw1", "bob@selravio.test", "Html", "<b>Hi</b>"))
        Assert.True(o.SendMail("", "alice", "SELRAVIO", "pw1", "bob@selravio.test", "Html", "<b>Hi</b>"))
        Assert.All(Mails("bob@selravio.test", "Inbox"), Sub(m) Assert.Contains("text/html", m))
        Assert.False(o.SendMail(Server, "alice", "SELRAVIO", "wrong", "bob@selravio.test", "No", "No"))
        Assert.False(o.SendMail("unknown.selravio.test", "alice", "SELRAVIO", "pw1", "bob@selravio.test", "No", "No"))
        Assert.Equal(2, Mails("bob@selravio.test", "Inbox").Length)
    End Sub

    <Fact>
    Public Sub SendEMLMail_SendsTheMimeAsItIs_OrTellsWhyNot()
        Dim mime As String = "From: alice@selravio.test" & vbCrLf & "To: Bob <bob@selravio.test>" & vbCrLf & "Subject: Raw" & vbCrLf & vbCrLf & "raw body" & vbCrLf
        Assert.True(o.SendEMLMail(mime, Server, "alice", "SELRAVIO", "pw1"))
        ' Equality with the input means the MIME must go out unchanged, headers and line breaks
        ' included.
        Assert.Equal(mime, Assert.Single(Mails("bob@selravio.test", "Inbox")))
        Assert.False(o.SendEMLMail("  ", Server, "alice", "SELRAVIO", "pw1"))
        Assert.Equal("CDOText is empty", o.LastError)
        Assert.False(o.SendEMLMail(mime, Server, "alice", "SELRAVIO", "wrong"))
        Assert.Contains("401", o.LastError)
    End Sub

    <Fact>
    Public Sub EMLPath2CDOobj_ReadsTheFileIntoAMessage()
        Dim eml As String = NewFile("in.eml", "Subject: From disk" & vbCrLf & "To: bob@selravio.test" & vbCrLf & vbCrLf & "body")
        Dim message As Object = o.EMLPath2CDOobj(eml)
        Assert.Equal("From disk", message.Subject)
        Assert.Equal("bob@selravio.test", message.To)
        Assert.Null(o.EMLPath2CDOobj(eml & ".missing"))
    End Sub

    <Fact>
    Public Sub GetEWSURL_FindsTheServerOfTheUsersAddress()
        Assert.Equal("https://" & Server & "/EWS/Exchange.asmx", o.GetEWSURL("", "", ""))
        File.WriteAllText(Path.Combine(Root, "directory.txt"), Environment.UserName & ";carol@elsewhere.test;carol@elsewhere.local")
        ' Appending "" turns Nothing into "", so either result is accepted for an address whose
        ' server isn't found.
        Assert.Equal("", o.GetEWSURL("", "", "") & "")
    End Sub

    <Fact>
    Public Sub UserDetails_ComeFromTheIdentityAndTheDirectory()
        Dim user As String = "", domain As String = ""
        o.FillUsernameDomain(user, domain)
        Assert.Equal(Environment.UserName, user)
        Assert.Equal("alice@selravio.test", o.EMail)
        Assert.Equal("alice@selravio.local", o.UPN)
        Assert.Equal(Security.Principal.WindowsIdentity.GetCurrent().Name, o.FullUsernameWithDomain)
    End Sub

    <Fact>
    Public Sub UploadFile2Inbox_AsAttachmentOrAsTheMessage()
        Assert.True(o.UploadFile2Inbox(NewFile("scan.pdf", "%PDF"), Server, "alice", "pw1", "SELRAVIO", True))
        Assert.Contains("filename=""scan.pdf""", Assert.Single(Mails("alice@selravio.test", "Inbox")))
        Dim mime As String = "Subject: Uploaded" & vbCrLf & vbCrLf & "text"
        Assert.True(o.UploadFile2Inbox(NewFile("up.eml", mime), Server, "alice", "pw1", "SELRAVIO", False))
        ' Contains over the array needs one mail whose whole text equals the file, so with
        ' AsAttachment False the file becomes the message unchanged.
        Assert.Contains(mime, Mails("alice@selravio.test", "Inbox"))
        Assert.False(o.UploadFile2Inbox(Path.Combine(Root, "none.pdf"), Server, "alice", "pw1", "SELRAVIO", True))
    End Sub

    <Fact>
    Public Sub UploadItems2Folder_MakesTheFolder_UploadsTheFiles_AndMovesThemToDone()
        Dim local As String = Path.GetDirectoryName(NewFile("a.pdf", "%PDF-a"))
        NewFile("b.eml", "Subject: B" & vbCrLf & vbCrLf & "b")
        ' The failing call must leave both files in place, since the next call still uploads two.
        Assert.False(o.UploadItems2Folder(Server, "alice", "SELRAVIO", "wrong", "alice@selravio.test", local.Replace("/", "\") & "\"))
        Assert.True(o.UploadItems2Folder(Server, "alice", "SELRAVIO", "pw1", "alice@selravio.test", local.Replace("/", "\") & "\"))
        Dim uploaded As String() = Mails("alice@selravio.test", "UploadFolder")
        Assert.Equal(2, uploaded.Length)
        Assert.Contains(uploaded, Function(m) m.Contains("filename=""a.pdf""") And m.Contains("From: alice@selravio.test"))
        Assert.Contains("Subject: B" & vbCrLf & vbCrLf & "b", uploaded)
        ' GetFiles isn't recursive, so the files moved into local\done don't count here.
        Assert.Empty(Directory.GetFiles(local))
        Assert.Equal(2, Directory.GetFiles(Path.Combine(local, "done")).Length)
    End Sub

    Private Sub Deliver(ByVal Folder As String, ParamArray Subjects() As String)
        Dim inbox As String = Path.Combine(Root, Server, "alice@selravio.test", "Inbox")
        For Each subject As String In Subjects
            ' Results aren't checked; afterwards every file in the inbox, mail or .props, moves to
            ' Folder.
            o.SendEMLMail("To: alice@selravio.test" & vbCrLf & "Subject: " & subject & vbCrLf & vbCrLf & subject, Server, "bob", "SELRAVIO", "pw2")
        Next
        Directory.CreateDirectory(Folder)
        For Each f As String In Directory.GetFiles(inbox)
            ' ".*" stops at the line end, so only the Received value is replaced, giving every
            ' moved mail the same received time.
            If f.EndsWith(".props") Then File.WriteAllText(f, RegularExpressions.Regex.Replace(File.ReadAllText(f), "Received=.*", "Received=2026-12-18T10:00:00"))
            File.Move(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
    End Sub

    <Fact>
    Public Sub DownloadFolderEmails_SavesTheMailsOfTheFolderAndItsSubfolders_AndDeletesThem()
        Dim archive As String = Path.Combine(Root, Server, "alice@selravio.test", "Move2Archive")
        Deliver(archive, "Top", "Top", "Top")
        Deliver(Path.Combine(archive, "Projects"), "Sub", "Sub")
        Dim dump As String = Directory.CreateDirectory(Path.Combine(Root, "dump")).FullName
        Dim ok As Boolean = o.DownloadFolderEmails(Server, "alice", "SELRAVIO", "pw1", "alice@selravio.test", "", "", dump, "Move2Archive", 10, 10485760, True)
        Assert.True(ok, o.DebugStr)
        Dim saved As String() = Directory.GetFiles(dump, "*.eml")
        Assert.Equal(5, saved.Length)
        Assert.All(saved, Sub(f) Assert.StartsWith("X-Receiver: alice@selravio.test" & vbCrLf, File.ReadAllText(f)))
        Dim fromSub As String() = saved.Where(Function(f) File.ReadAllText(f).Contains("Subject: Sub")).ToArray()
        Assert.Equal(2, fromSub.Length)
        ' Reads the NTFS alternate stream subfolder.txt of each file, the form
        ' AlternateFileStream.WriteStringToFile writes.
        Assert.All(fromSub, Sub(f) Assert.Equal("Projects", File.ReadAllText(f & ":subfolder.txt")))
        Assert.Empty(Directory.GetFiles(archive, "*.eml", SearchOption.AllDirectories))
        ' With DeleteAfterDump True all five are expected in Deleted Items rather than gone
        ' entirely.
        Assert.Equal(5, Directory.GetFiles(Path.Combine(Root, Server, "alice@selravio.test", "Deleted Items"), "*.eml").Length)
    End Sub

    <Fact>
    Public Sub ClsRegisterDll_RecordsTheRuntimeFolder()
        Dim installer As Object = CreateObject("BelneVo.clsRegisterDll")
        ' Given an empty Hashtable as state, Install is expected to overwrite RegASMPath with the
        ' runtime directory.
        installer.Install(New Hashtable())
        Assert.StartsWith(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), CStr(Registry.LocalMachine.OpenSubKey("Software\Selravio").GetValue("RegASMPath")))
    End Sub
End Class

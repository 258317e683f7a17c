' Stand-in for an Exchange server: the mailbox store on disk that the EWS stand-in (Data.vb) reads
' and writes in its place. The root folder comes from the environment variable EWS_STORE_ROOT.
' Under it, one folder per server, named after the host of ExchangeService.Url, holding
' accounts.txt (one line per account: user;domain;password;SMTP address) and one folder per mailbox,
' named after its SMTP address. In a mailbox, the message root holds a folder per mail folder
' (Inbox, Sent Items, Deleted Items and those that Folder.Save makes, nested as made), and each item
' is an .eml file with a .props file beside it (item class, read state, time received, extended
' properties).

Namespace Data
    Friend Module MailStore
        Private ReadOnly IgnoreCase As StringComparison = StringComparison.OrdinalIgnoreCase

        Friend Function Root() As String
            Dim r As String = Environment.GetEnvironmentVariable("EWS_STORE_ROOT")
            If String.IsNullOrEmpty(r) Then Throw New InvalidOperationException("EWS_STORE_ROOT names no mailbox store.")
            Return r
        End Function

        ''' <summary>
        ''' The accounts of a server folder: user, domain, password and SMTP address each.
        ''' </summary>
        Friend Function Accounts(ByVal ServerDir As String) As List(Of String())
            Return File.ReadAllLines(Path.Combine(ServerDir, "accounts.txt")).Where(Function(l) l.Trim <> "").Select(Function(l) l.Split(";"c).Select(Function(p) p.Trim).ToArray).ToList
        End Function

        ''' <summary>
        ''' The host of the server whose accounts hold the address, or "".
        ''' </summary>
        Friend Function FindServer(ByVal Address As String) As String
            For Each d As String In Directory.GetDirectories(Root())
                If File.Exists(Path.Combine(d, "accounts.txt")) AndAlso Accounts(d).Any(Function(a) a(3).Equals(Address, IgnoreCase)) Then Return Path.GetFileName(d)
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The mailbox folder of the account with this address, or "" when no server holds it.
        ''' </summary>
        Friend Function MailboxDir(ByVal Address As String) As String
            Dim host As String = FindServer(Address)
            If host = "" Then Return ""
            Return Path.Combine(Root(), host, Address.ToLowerInvariant)
        End Function

        ''' <summary>
        ''' Stores an item in the folder and returns the path of its .eml file.
        ''' </summary>
        Friend Function SaveItem(ByVal Folder As String, ByVal Mime() As Byte, ByVal Props As Dictionary(Of String, String)) As String
            Directory.CreateDirectory(Folder)
            Dim p As String = Path.Combine(Folder, Guid.NewGuid.ToString("N") & ".eml")
            File.WriteAllBytes(p, Mime)
            If Not Props.ContainsKey("Received") Then Props("Received") = Date.Now.ToString("o")
            WriteProps(p, Props)
            Return p
        End Function

        Friend Function ReadProps(ByVal Eml As String) As Dictionary(Of String, String)
            Dim ret As New Dictionary(Of String, String)
            For Each l As String In File.ReadAllLines(Path.ChangeExtension(Eml, ".props"))
                ret(l.Split("="c)(0)) = l.Substring(l.IndexOf("="c) + 1)
            Next
            Return ret
        End Function

        Friend Sub WriteProps(ByVal Eml As String, ByVal Props As Dictionary(Of String, String))
            File.WriteAllLines(Path.ChangeExtension(Eml, ".props"), Props.Select(Function(kv) kv.Key & "=" & kv.Value))
        End Sub

        ''' <summary>
        ''' The value of a MIME header (folded lines joined, UTF-8 B-encoded words decoded), or "".
        ''' </summary>
        Friend Function Header(ByVal Mime() As Byte, ByVal Name As String) As String
            Dim content As String = Encoding.UTF8.GetString(Mime)
            Dim head As String = content.Split({vbCrLf & vbCrLf, vbLf & vbLf}, 2, StringSplitOptions.None)(0)
            head = Regex.Replace(head, "\r?\n[ \t]+", " ")
            For Each l As String In head.Split({vbCrLf, vbLf}, StringSplitOptions.None)
                If l.StartsWith(Name & ":", IgnoreCase) Then
                    Return Regex.Replace(l.Substring(Name.Length + 1).Trim, "=\?utf-8\?B\?([^?]*)\?=", Function(m) Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value)), RegexOptions.IgnoreCase)
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The SMTP addresses in an address list such as "A &lt;a@x&gt;, b@y".
        ''' </summary>
        Friend Function Addresses(ByVal List As String) As List(Of String)
            Return Regex.Matches(List, "[^\s<>,;""]+@[^\s<>,;""]+").Cast(Of Match).Select(Function(m) m.Value).ToList
        End Function
    End Module
End Namespace

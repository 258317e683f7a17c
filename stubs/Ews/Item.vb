' Stand-in for the item types of the EWS managed API (Item, EmailMessage, PostItem) as far as
' BelneVo.vb and the EWS class call them. Items are .eml files in the mailbox store (MailStore.vb);
' an item given no MIME content is written as MIME from its fields.

Namespace Data
    Public Class Item
        Protected ReadOnly Service As ExchangeService
        Protected Props As New Dictionary(Of String, String) From {{"ItemClass", "IPM.Note"}, {"IsRead", "False"}}
        Private _Id As ItemId
        Public Property Subject As String = ""
        Public Property MimeContent As MimeContent
        Public Property Body As MessageBody
        Public ReadOnly Attachments As New AttachmentCollection

        Public Sub New(ByVal Service As ExchangeService)
            Me.Service = Service
        End Sub

        Public ReadOnly Property Id As ItemId
            Get
                Return _Id
            End Get
        End Property

        Public Property ItemClass As String
            Get
                Return Props("ItemClass")
            End Get
            Set(ByVal value As String)
                Props("ItemClass") = value
            End Set
        End Property

        Public ReadOnly Property DateTimeReceived As Date
            Get
                ' An item never saved or loaded has no time received and gives a
                ' KeyNotFoundException here; the real API throws a ServiceObjectPropertyException.
                Return Date.Parse(Props("Received"), Nothing, Globalization.DateTimeStyles.RoundtripKind)
            End Get
        End Property

        Public Shared Function Bind(ByVal Service As ExchangeService, ByVal Id As ItemId, ByVal PropertySet As PropertySet) As Item
            Return Load(New Item(Service), Id)
        End Function

        Friend Shared Function Load(Of T As Item)(ByVal Item As T, ByVal Id As ItemId) As T
            Item.Service.MailboxDir()
            If Not File.Exists(Id.Path) Then Throw New InvalidOperationException("The specified object was not found in the store.")
            Item._Id = Id
            Item.MimeContent = New MimeContent("UTF-8", File.ReadAllBytes(Id.Path))
            Item.Subject = MailStore.Header(Item.MimeContent.Content, "Subject")
            Item.Props = MailStore.ReadProps(Id.Path)
            Return Item
        End Function

        Public Sub SetExtendedProperty(ByVal PropertyDefinition As ExtendedPropertyDefinition, ByVal Value As Object)
            ' The value is kept only as its string form, while the real item keeps the value with
            ' its type.
            Props("0x" & PropertyDefinition.Tag.ToString("X4")) = CStr(Value)
        End Sub

        ''' <summary>
        ''' Writes the changed properties of a stored item; an item never saved is refused.
        ''' </summary>
        Public Sub Update(ByVal ConflictResolutionMode As ConflictResolutionMode)
            If _Id Is Nothing Then Throw New InvalidOperationException("This operation can't be performed because this service object doesn't have an Id.")
            MailStore.WriteProps(_Id.Path, Props)
        End Sub

        Public Sub Save(ByVal ParentFolderId As FolderId)
            _Id = New ItemId(MailStore.SaveItem(Service.FolderDir(ParentFolderId), Mime(), Props))
        End Sub

        ''' <summary>
        ''' Moves the item into its mailbox's Deleted Items.
        ''' </summary>
        Public Sub Delete(ByVal DeleteMode As DeleteMode)
            ' The delete mode is ignored and the item is always moved, while the real Delete can
            ' also remove an item for good (SoftDelete, HardDelete).
            Service.MailboxDir()
            If _Id Is Nothing OrElse Not File.Exists(_Id.Path) Then Throw New InvalidOperationException("The specified object was not found in the store.")
            Dim mailbox As String = Path.GetDirectoryName(_Id.Path)
            Do Until File.Exists(Path.Combine(Path.GetDirectoryName(mailbox), "accounts.txt"))
                mailbox = Path.GetDirectoryName(mailbox)
            Loop
            Dim target As String = Path.Combine(mailbox, "Deleted Items", Path.GetFileName(_Id.Path))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Move(Path.ChangeExtension(_Id.Path, ".props"), Path.ChangeExtension(target, ".props"))
            File.Move(_Id.Path, target)
            _Id = New ItemId(target)
        End Sub

        Protected Overridable Function AddressHeaders() As List(Of String)
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' The item's MIME content, or MIME written from its fields: the body as text or HTML, and
        ''' the attached files in a multipart/mixed message.
        ''' </summary>
        Friend Function Mime() As Byte()
            If MimeContent IsNot Nothing Then Return MimeContent.Content
            Dim sb As New StringBuilder
            For Each h As String In AddressHeaders()
                sb.Append(h & vbCrLf)
            Next
            Dim subjectText As String = If(Subject.All(Function(ch) AscW(ch) < 128), Subject, "=?utf-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(Subject)) & "?=")
            sb.Append("Subject: " & subjectText & vbCrLf & "Date: " & Date.UtcNow.ToString("r") & vbCrLf & "MIME-Version: 1.0" & vbCrLf)
            Dim kind As String = If(Body IsNot Nothing AndAlso Body.BodyType = BodyType.HTML, "text/html", "text/plain")
            Dim bodyPart As String = "Content-Type: " & kind & "; charset=utf-8" & vbCrLf & Base64Part(Encoding.UTF8.GetBytes(If(Body Is Nothing, "", Body.Text)))
            If Attachments.Files.Count = 0 Then
                sb.Append(bodyPart)
            Else
                Dim boundary As String = "----=_Part_" & Guid.NewGuid.ToString("N")
                sb.Append("Content-Type: multipart/mixed; boundary=""" & boundary & """" & vbCrLf & vbCrLf & "--" & boundary & vbCrLf & bodyPart)
                For Each f As String In Attachments.Files
                    Dim name As String = Path.GetFileName(f)
                    sb.Append("--" & boundary & vbCrLf & "Content-Type: application/octet-stream; name=""" & name & """" & vbCrLf & "Content-Disposition: attachment; filename=""" & name & """" & vbCrLf & Base64Part(File.ReadAllBytes(f)))
                Next
                sb.Append("--" & boundary & "--" & vbCrLf)
            End If
            Return Encoding.UTF8.GetBytes(sb.ToString)
        End Function

        Private Shared Function Base64Part(ByVal Data() As Byte) As String
            Return "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Convert.ToBase64String(Data, Base64FormattingOptions.InsertLineBreaks) & vbCrLf
        End Function
    End Class

    Public Class EmailMessage
        Inherits Item
        Public Property From As EmailAddress
        Public ReadOnly ToRecipients As New EmailAddressCollection
        Public ReadOnly CcRecipients As New EmailAddressCollection
        Public ReadOnly BccRecipients As New EmailAddressCollection

        Public Sub New(ByVal Service As ExchangeService)
            MyBase.New(Service)
        End Sub

        Public Property IsRead As Boolean
            Get
                Return CBool(Props("IsRead"))
            End Get
            Set(ByVal value As Boolean)
                Props("IsRead") = value.ToString
            End Set
        End Property

        Public Shared Shadows Function Bind(ByVal Service As ExchangeService, ByVal Id As ItemId, ByVal PropertySet As PropertySet) As EmailMessage
            Return Load(New EmailMessage(Service), Id)
        End Function

        Protected Overrides Function AddressHeaders() As List(Of String)
            Dim ret As New List(Of String)
            If From IsNot Nothing Then ret.Add("From: " & From.Address)
            If ToRecipients.Count > 0 Then ret.Add("To: " & String.Join(", ", ToRecipients.Select(Function(a) a.Address)))
            If CcRecipients.Count > 0 Then ret.Add("Cc: " & String.Join(", ", CcRecipients.Select(Function(a) a.Address)))
            Return ret
        End Function

        ''' <summary>
        ''' Delivers the message to the Inbox of each recipient that the store holds (the recipients
        ''' given, or else the To, Cc and X-Receiver headers of its MIME content) and keeps a copy in
        ''' the sender's Sent Items.
        ''' </summary>
        Public Sub SendAndSaveCopy()
            Dim senderBox As String = Service.MailboxDir()
            If From Is Nothing Then From = New EmailAddress(Path.GetFileName(senderBox))
            Dim content() As Byte = Mime()
            Dim recipients As List(Of String) = ToRecipients.Concat(CcRecipients).Concat(BccRecipients).Select(Function(a) a.Address).ToList
            If recipients.Count = 0 Then recipients = MailStore.Addresses(String.Join(",", {"To", "Cc", "X-Receiver"}.Select(Function(h) MailStore.Header(content, h))))
            If recipients.Count = 0 Then Throw New InvalidOperationException("At least one recipient is required.")
            For Each r As String In recipients.Distinct(StringComparer.OrdinalIgnoreCase)
                Dim box As String = MailStore.MailboxDir(r)
                If box <> "" Then MailStore.SaveItem(Path.Combine(box, "Inbox"), content, New Dictionary(Of String, String) From {{"ItemClass", ItemClass}, {"IsRead", "False"}})
            Next
            IsRead = True
            MailStore.SaveItem(Path.Combine(senderBox, "Sent Items"), content, Props)
        End Sub
    End Class

    Public Class PostItem
        Inherits Item

        Public Sub New(ByVal Service As ExchangeService)
            MyBase.New(Service)
        End Sub

        Public Shared Shadows Function Bind(ByVal Service As ExchangeService, ByVal Id As ItemId, ByVal PropertySet As PropertySet) As PostItem
            Return Load(New PostItem(Service), Id)
        End Function
    End Class
End Namespace

' Stand-in for the EWS managed API (Microsoft.Exchange.WebServices), which is not served here: the
' types and members that BelneVo.vb and the EWS class call, no others. What an Exchange server would
' do, they do on the mailbox store on disk (MailStore.vb).

Namespace Data
    Public Enum ExchangeVersion
        Exchange2007_SP1
    End Enum

    Public Enum WellKnownFolderName
        MsgFolderRoot
        Inbox
        SentItems
        DeletedItems
    End Enum

    Public Enum ConnectingIdType
        SmtpAddress
    End Enum

    Public Enum BasePropertySet
        IdOnly
    End Enum

    Public Enum FolderTraversal
        Shallow
    End Enum

    Public Enum MapiPropertyType
        [Integer]
    End Enum

    Public Enum ConflictResolutionMode
        AlwaysOverwrite
    End Enum

    Public Enum DeleteMode
        MoveToDeletedItems
    End Enum

    Public Enum BodyType
        HTML
        Text
    End Enum

    ''' <summary>
    ''' The connection to a server: its Url, the credentials and the impersonated user. Each call
    ''' checks them against the store as a server would and throws when it would refuse.
    ''' </summary>
    Public Class ExchangeService
        Private Shared ReadOnly IgnoreCase As StringComparison = StringComparison.OrdinalIgnoreCase
        Public Property Credentials As Net.NetworkCredential
        Public Property Url As Uri
        Public Property ImpersonatedUserId As ImpersonatedUserId
        Private _ServerInfo As ExchangeServerInfo

        ''' <summary>
        ''' The requested version is ignored here; the real ExchangeService keeps it as
        ''' RequestedServerVersion and sends it with each request.
        ''' </summary>
        Public Sub New(ByVal RequestedServerVersion As ExchangeVersion)
        End Sub

        ''' <summary>
        ''' Known after the first call that the server answered.
        ''' </summary>
        Public ReadOnly Property ServerInfo As ExchangeServerInfo
            Get
                Return _ServerInfo
            End Get
        End Property

        ''' <summary>
        ''' Finds the server whose accounts hold the address and points Url at it.
        ''' </summary>
        Public Sub AutodiscoverUrl(ByVal EmailAddress As String)
            Dim host As String = MailStore.FindServer(EmailAddress)
            If host = "" Then Throw New Autodiscover.AutodiscoverLocalException("The Autodiscover service couldn't be located for " & EmailAddress & ".")
            Url = New Uri("https://" & host & "/EWS/Exchange.asmx")
        End Sub

        ''' <summary>
        ''' The folder of the mailbox a call acts on (the one given, else the impersonated user's,
        ''' else the signed-in account's), after checking the server and the credentials.
        ''' </summary>
        Friend Function MailboxDir(Optional ByVal Mailbox As Mailbox = Nothing) As String
            If Url Is Nothing Then Throw New InvalidOperationException("The Url property on the ExchangeService object must be set.")
            Dim server As String = Path.Combine(MailStore.Root(), Url.Host)
            If Not File.Exists(Path.Combine(server, "accounts.txt")) Then Throw New Net.WebException("The remote name could not be resolved: '" & Url.Host & "'")
            Dim accounts As List(Of String()) = MailStore.Accounts(server)
            Dim c As Net.NetworkCredential = Credentials
            Dim account As String() = accounts.FirstOrDefault(Function(a) c IsNot Nothing AndAlso a(0).Equals(c.UserName, IgnoreCase) AndAlso a(1).Equals(c.Domain, IgnoreCase) AndAlso a(2) = c.Password)
            ' Wrong credentials give an UnauthorizedAccessException in this stub, where the real
            ' API throws a ServiceRequestException for the HTTP 401 answer.
            If account Is Nothing Then Throw New UnauthorizedAccessException("The request failed with HTTP status 401: Unauthorized.")
            Dim address As String = account(3)
            If ImpersonatedUserId IsNot Nothing Then address = ImpersonatedUserId.Id
            If Mailbox IsNot Nothing Then address = Mailbox.Address
            If Not accounts.Any(Function(a) a(3).Equals(address, IgnoreCase)) Then Throw New InvalidOperationException("The SMTP address " & address & " has no mailbox associated with it.")
            ' MajorBuildNumber is taken from this assembly's own version, not from an answer of
            ' the server as in the real API.
            _ServerInfo = New ExchangeServerInfo(GetType(ExchangeService).Assembly.GetName().Version.Major)
            Dim dir As String = Path.Combine(server, address.ToLowerInvariant)
            Directory.CreateDirectory(dir)
            Return dir
        End Function

        Friend Function FolderDir(ByVal Id As FolderId) As String
            Return Path.Combine(MailboxDir(Id.Mailbox), Id.RelPath)
        End Function

        ''' <summary>
        ''' The newest items of the folder, as many as the view's page size.
        ''' </summary>
        Public Function FindItems(ByVal ParentFolderId As FolderId, ByVal View As ItemView) As FindItemsResults(Of Item)
            Dim dir As String = FolderDir(ParentFolderId)
            If Not Directory.Exists(dir) Then Throw New InvalidOperationException("The specified folder could not be found in the store.")
            Dim ret As New FindItemsResults(Of Item)
            ' Each found item is loaded in full, MIME content included, unlike the real FindItems,
            ' which cannot return MimeContent.
            For Each eml As String In Directory.GetFiles(dir, "*.eml").OrderByDescending(Function(f) MailStore.ReadProps(f)("Received")).Take(View.PageSize)
                ret.Items.Add(Item.Load(New Item(Me), New ItemId(eml)))
            Next
            Return ret
        End Function
    End Class

    Public Class ExchangeServerInfo
        Public ReadOnly MajorBuildNumber As Integer

        Friend Sub New(ByVal MajorBuildNumber As Integer)
            Me.MajorBuildNumber = MajorBuildNumber
        End Sub
    End Class

    Public Class ImpersonatedUserId
        Public ReadOnly IdType As ConnectingIdType
        Public ReadOnly Id As String

        Public Sub New(ByVal IdType As ConnectingIdType, ByVal Id As String)
            Me.IdType = IdType
            Me.Id = Id
        End Sub
    End Class

    Public Class Mailbox
        Public ReadOnly Address As String

        Public Sub New(ByVal SmtpAddress As String)
            Address = SmtpAddress
        End Sub
    End Class

    ''' <summary>
    ''' A folder by its path below a mailbox's message root; a well-known name converts to one.
    ''' </summary>
    Public Class FolderId
        Friend ReadOnly RelPath As String
        Friend ReadOnly Mailbox As Mailbox

        Public Sub New(ByVal FolderName As WellKnownFolderName, ByVal Mailbox As Mailbox)
            Me.New({"", "Inbox", "Sent Items", "Deleted Items"}(FolderName), Mailbox)
        End Sub

        Friend Sub New(ByVal RelPath As String, ByVal Mailbox As Mailbox)
            Me.RelPath = RelPath
            Me.Mailbox = Mailbox
        End Sub

        Public Shared Widening Operator CType(ByVal FolderName As WellKnownFolderName) As FolderId
            Return New FolderId(FolderName, Nothing)
        End Operator
    End Class

    Public Class Folder
        Private ReadOnly Service As ExchangeService
        Private _Id As FolderId
        Private _ChildFolderCount As Integer
        Public Property DisplayName As String

        Public Sub New(ByVal Service As ExchangeService)
            Me.Service = Service
        End Sub

        Public ReadOnly Property Id As FolderId
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property ChildFolderCount As Integer
            Get
                Return _ChildFolderCount
            End Get
        End Property

        Public Shared Function Bind(ByVal Service As ExchangeService, ByVal Id As FolderId) As Folder
            Dim dir As String = Service.FolderDir(Id)
            If Not Directory.Exists(dir) Then Throw New InvalidOperationException("The specified folder could not be found in the store.")
            Dim ret As New Folder(Service)
            ret.DisplayName = If(Id.RelPath = "", "Top of Information Store", Path.GetFileName(Id.RelPath))
            ret._Id = Id
            ret._ChildFolderCount = Directory.GetDirectories(dir).Length
            Return ret
        End Function

        Public Function FindFolders(ByVal View As FolderView) As FindFoldersResults
            Dim ret As New FindFoldersResults
            For Each d As String In Directory.GetDirectories(Service.FolderDir(Id)).OrderBy(Function(n) n).Take(View.PageSize)
                ret.Folders.Add(Bind(Service, New FolderId(Path.Combine(Id.RelPath, Path.GetFileName(d)), Id.Mailbox)))
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Makes the folder below the parent; a folder of that name there already is refused.
        ''' </summary>
        Public Sub Save(ByVal ParentFolderId As FolderId)
            Dim dir As String = Path.Combine(Service.FolderDir(ParentFolderId), DisplayName)
            ' A duplicate name gives an InvalidOperationException here; the real API throws a
            ' ServiceResponseException with the error code ErrorFolderExists.
            If Directory.Exists(dir) Then Throw New InvalidOperationException("A folder with the specified name already exists.")
            Directory.CreateDirectory(dir)
            _Id = New FolderId(Path.Combine(ParentFolderId.RelPath, DisplayName), ParentFolderId.Mailbox)
        End Sub
    End Class

    Public Class FindFoldersResults
        Implements IEnumerable(Of Folder)
        Public ReadOnly Folders As New List(Of Folder)

        Public Function GetEnumerator() As IEnumerator(Of Folder) Implements IEnumerable(Of Folder).GetEnumerator
            Return Folders.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Folders.GetEnumerator()
        End Function
    End Class

    Public Class FindItemsResults(Of TItem As Item)
        Public ReadOnly Items As New List(Of TItem)
    End Class

    Public Class FolderView
        Public ReadOnly PageSize As Integer
        Public Property PropertySet As PropertySet
        Public Property Traversal As FolderTraversal

        Public Sub New(ByVal PageSize As Integer)
            Me.PageSize = PageSize
        End Sub
    End Class

    Public Class ItemView
        Public ReadOnly PageSize As Integer

        Public Sub New(ByVal PageSize As Integer)
            Me.PageSize = PageSize
        End Sub
    End Class

    ''' <summary>
    ''' Which properties a call loads; the store always loads them all.
    ''' </summary>
    Public Class PropertySet
        Private ReadOnly Properties As New List(Of PropertyDefinitionBase)

        Public Sub New(ByVal BasePropertySet As BasePropertySet)
        End Sub

        Public Sub New(ByVal ParamArray AdditionalProperties() As PropertyDefinitionBase)
            Properties.AddRange(AdditionalProperties)
        End Sub

        Public Sub Add(ByVal PropertyDefinition As PropertyDefinitionBase)
            Properties.Add(PropertyDefinition)
        End Sub
    End Class

    Public Class PropertyDefinitionBase
    End Class

    Public Class FolderSchema
        Public Shared ReadOnly DisplayName As New PropertyDefinitionBase
    End Class

    Public Class ItemSchema
        Public Shared ReadOnly MimeContent As New PropertyDefinitionBase
    End Class

    Public Class ExtendedPropertyDefinition
        Inherits PropertyDefinitionBase
        Public ReadOnly Tag As Integer

        ''' <summary>
        ''' The MAPI type is not kept, unlike the real definition, which exposes it as MapiType.
        ''' </summary>
        Public Sub New(ByVal Tag As Integer, ByVal MapiType As MapiPropertyType)
            Me.Tag = Tag
        End Sub
    End Class

    Public Class MimeContent
        Public ReadOnly CharacterSet As String
        Private ReadOnly _Content As Byte()

        Public Sub New(ByVal CharacterSet As String, ByVal Content() As Byte)
            Me.CharacterSet = CharacterSet
            _Content = Content
        End Sub

        Public ReadOnly Property Content As Byte()
            Get
                Return _Content
            End Get
        End Property
    End Class

    Public Class MessageBody
        Public ReadOnly BodyType As BodyType
        Public ReadOnly Text As String

        Public Sub New(ByVal BodyType As BodyType, ByVal Text As String)
            Me.BodyType = BodyType
            Me.Text = Text
        End Sub
    End Class

    Public Class EmailAddress
        Public ReadOnly Address As String

        Public Sub New(ByVal SmtpAddress As String)
            Address = SmtpAddress
        End Sub
    End Class

    Public Class EmailAddressCollection
        Inherits List(Of EmailAddress)

        Public Overloads Sub Add(ByVal SmtpAddress As String)
            Add(New EmailAddress(SmtpAddress))
        End Sub
    End Class

    Public Class AttachmentCollection
        Friend ReadOnly Files As New List(Of String)

        Public Sub AddFileAttachment(ByVal FileName As String)
            Files.Add(FileName)
        End Sub
    End Class

    Public Class ItemId
        Friend ReadOnly Path As String

        Friend Sub New(ByVal Path As String)
            Me.Path = Path
        End Sub
    End Class
End Namespace

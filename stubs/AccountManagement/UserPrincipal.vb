' Stand-in for Active Directory (System.DirectoryServices.AccountManagement, which Mono lacks): only
' UserPrincipal.Current with the properties that BelneVo's EWS class reads. It answers for the
' logged-in user (Environment.UserName) from a directory file that a run fills in, named by the
' environment variable AD_DIRECTORY_FILE, a line per user: user;mail address;user principal name.

Public Class UserPrincipal
    Public ReadOnly EmailAddress As String
    Public ReadOnly UserPrincipalName As String

    Private Sub New(ByVal Entry() As String)
        EmailAddress = Entry(1)
        UserPrincipalName = Entry(2)
    End Sub

    ''' <summary>
    ''' The directory's entry of the logged-in user; no directory or no entry throws, as a domain
    ''' that can't be reached would.
    ''' </summary>
    Public Shared ReadOnly Property Current As UserPrincipal
        Get
            Dim file As String = Global.System.Environment.GetEnvironmentVariable("AD_DIRECTORY_FILE")
            If String.IsNullOrEmpty(file) OrElse Not Global.System.IO.File.Exists(file) Then Throw New Global.System.InvalidOperationException("The server could not be contacted.")
            For Each line As String In Global.System.IO.File.ReadAllLines(file)
                Dim entry() As String = line.Split(";"c)
                If entry.Length >= 3 AndAlso String.Equals(entry(0).Trim, Global.System.Environment.UserName, Global.System.StringComparison.OrdinalIgnoreCase) Then Return New UserPrincipal(entry.Select(Function(p) p.Trim).ToArray)
            Next
            Throw New Global.System.InvalidOperationException("No principal matching the current user was found.")
        End Get
    End Property
End Class

' Stand-in for CDO (CDO.Message) and ADODB (ADODB.Stream), which do not exist here: the members that
' BelneVo's EWS class calls to turn MIME text or an .eml file into a message object and back. The
' message really holds the MIME text it is given and reads its headers.

''' <summary>
''' ADODB.Stream as a text stream: written with WriteText or loaded from a file, read with ReadText.
''' </summary>
<ProgId("ADODB.Stream")>
Public Class Stream
    Private _Text As New Text.StringBuilder

    Public Sub Open()
        _Text.Clear()
    End Sub

    Public Sub WriteText(ByVal Data As String)
        _Text.Append(Data)
    End Sub

    Public Sub LoadFromFile(ByVal FileName As String)
        _Text = New Text.StringBuilder(IO.File.ReadAllText(FileName))
    End Sub

    Public Function ReadText() As String
        Return _Text.ToString
    End Function

    Public Sub Flush()
    End Sub

    Public Sub Close()
    End Sub
End Class

''' <summary>
''' CDO.Message: DataSource.OpenObject(stream, "_Stream") loads the MIME text, GetStream gives it
''' back, and the header properties read it.
''' </summary>
<ProgId("CDO.Message")>
Public Class Message
    Private _Mime As String = ""

    Public ReadOnly Property DataSource As Message
        Get
            Return Me
        End Get
    End Property

    Public Sub OpenObject(ByVal Source As Stream, ByVal InterfaceName As String)
        _Mime = Source.ReadText()
    End Sub

    Public Function GetStream() As Stream
        Dim ret As New Stream
        ret.WriteText(_Mime)
        Return ret
    End Function

    Public ReadOnly Property Subject As String
        Get
            Return Header("Subject")
        End Get
    End Property

    Public ReadOnly Property From As String
        Get
            Return Header("From")
        End Get
    End Property

    Public ReadOnly Property [To] As String
        Get
            Return Header("To")
        End Get
    End Property

    ''' <summary>
    ''' The value of a header of the message, folded lines joined; "" when it has none.
    ''' </summary>
    Private Function Header(ByVal Name As String) As String
        Dim head As String = _Mime.Replace(vbCrLf, vbLf).Split({vbLf & vbLf}, 2, StringSplitOptions.None)(0)
        For Each l As String In Text.RegularExpressions.Regex.Replace(head, "\n[ \t]+", " ").Split(CChar(vbLf))
            If l.StartsWith(Name & ":", StringComparison.OrdinalIgnoreCase) Then Return l.Substring(Name.Length + 1).Trim
        Next
        Return ""
    End Function
End Class

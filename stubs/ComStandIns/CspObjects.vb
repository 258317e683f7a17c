' Stand-in for the COM objects of the Selravio cryptographic service provider, which is not
' installed here: "aloahacsp.selravio_csp" (makeTSA posts a hash to a time-stamp server through it)
' and "aloahacsp.hash" (CMS_Signature checks that it is there), with only the members they call.

''' <summary>
''' The provider's main object: POSTURL posts the data to the URL over HTTP and returns the answer.
''' </summary>
<ProgId("aloahacsp.selravio_csp")>
Public Class SelravioCsp
    Public forcetimestamp As Boolean

    Public Function info() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Posts Data (ASCII) to URL, with Extra as content type when given, and returns the answer's
    ''' bytes as a string of one character a byte.
    ''' </summary>
    Public Function POSTURL(ByVal URL As String, ByVal Data As String, ByVal Extra As String) As String
        Using Client As New Net.WebClient
            If Extra <> "" Then Client.Headers(Net.HttpRequestHeader.ContentType) = Extra
            Return Text.Encoding.GetEncoding(28591).GetString(Client.UploadData(URL, "POST", Text.Encoding.ASCII.GetBytes(Data)))
        End Using
    End Function
End Class

''' <summary>
''' The provider's hash object; CMS_Signature only asks whether it answers.
''' </summary>
<ProgId("aloahacsp.hash")>
Public Class CspHash
    Public Function info() As Integer
        Return 1
    End Function
End Class

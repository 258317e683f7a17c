' Stand-in for the Autodiscover part of the EWS managed API: the error that
' ExchangeService.AutodiscoverUrl throws when no server of the mailbox store holds the address.

Namespace Autodiscover
    Public Class AutodiscoverLocalException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Namespace

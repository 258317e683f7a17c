''' <summary>
''' Signs a hash with the first certificate of the My store that has a private key and verifies it,
''' as a COM client would: SelravioCrypto made by CreateObject and called late-bound.
''' </summary>
Module Program
    Sub Main()
        Dim crypto As Object = CreateObject("GarleRio.SelravioCrypto")
        Dim serial As String = crypto.SerialNumberFirstCert()
        Dim hash() As Byte = crypto.Hash("Hello from GarleRio", 2)
        Dim signature() As Byte = crypto.SignHashBA(serial, "", hash)
        Console.WriteLine("Serial:    " & serial)
        Console.WriteLine("Signature: " & BitConverter.ToString(signature).Replace("-", ""))
        Console.WriteLine("Verifies:  " & crypto.SignedHashBA_Valid(serial, "", hash, signature))
    End Sub
End Module

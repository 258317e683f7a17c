Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes the tests' certificates once a run with openssl and puts them, with their keys, into
''' Mono's My store of CurrentUser (Machine's into LocalMachine's) through certmgr, after removing
''' those of an earlier run.
''' </summary>
Public Module TestCerts
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "SelravioTestCerts")
    Public Signer As X509Certificate2
    Public TSA As X509Certificate2
    Public Machine As X509Certificate2
    Private Made As Boolean

    Public Sub Ensure()
        If Made Then Return
        Directory.CreateDirectory(Folder)
        For Each Location As StoreLocation In {StoreLocation.CurrentUser, StoreLocation.LocalMachine}
            Dim st As New X509Store(StoreName.My, Location)
            st.Open(OpenFlags.ReadWrite)
            For Each c As X509Certificate2 In st.Certificates.Cast(Of X509Certificate2).ToArray()
                If c.Subject.Contains("Selravio Test") Then st.Remove(c)
            Next
            st.Close()
        Next
        Signer = Make("signer", StoreLocation.CurrentUser, "req -x509 -newkey rsa:2048 -nodes -days 365 -subj ""/CN=Selravio Test Signer"" -keyout signer.key -out signer.pem")
        TSA = Make("tsa", StoreLocation.CurrentUser, "req -new -newkey rsa:2048 -nodes -subj ""/CN=Selravio Test TSA"" -keyout tsa.key -out tsa.csr", "x509 -req -in tsa.csr -signkey tsa.key -days 365 -out tsa.pem")
        Machine = Make("machine", StoreLocation.LocalMachine, "req -x509 -newkey rsa:2048 -nodes -days 365 -subj ""/CN=Selravio Test Machine"" -keyout machine.key -out machine.pem")
        Made = True
    End Sub

    ''' <summary>
    ''' Mono's X509Store leaves the key off the certificates of some keys that certmgr did import; such a
    ''' certificate is removed and made anew, with a new key, by running the openssl commands again.
    ''' </summary>
    Private Function Make(ByVal Name As String, ByVal Location As StoreLocation, ByVal ParamArray OpensslArgs() As String) As X509Certificate2
        Dim Flag As String = If(Location = StoreLocation.LocalMachine, "-c -m", "-c")
        For i As Integer = 1 To 20
            For Each Args As String In OpensslArgs
                Run("openssl", Args)
            Next
            Run("openssl", "pkcs12 -export -in " & Name & ".pem -inkey " & Name & ".key -out " & Name & ".pfx -passout pass:pw -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
            Run("openssl", "x509 -in " & Name & ".pem -outform DER -out " & Name & ".cer")
            Run("certmgr", "-importKey " & Flag & " -p pw My " & Name & ".pfx")
            Run("certmgr", "-add " & Flag & " My " & Name & ".cer")
            Dim made As New X509Certificate2(Path.Combine(Folder, Name & ".cer"))
            Dim st As New X509Store(StoreName.My, Location)
            st.Open(OpenFlags.ReadWrite)
            Dim stored As X509Certificate2 = st.Certificates.Find(X509FindType.FindByThumbprint, made.Thumbprint, False)(0)
            If stored.HasPrivateKey Then Return made
            st.Remove(stored)
            st.Close()
        Next
        Throw New Exception("Mono's store keeps no key for " & Name)
    End Function

    Public Sub Run(ByVal Program As String, ByVal Args As String)
        Dim p As Process = Process.Start(New ProcessStartInfo(Program, Args) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception(Program & " " & Args & ": " & p.StandardError.ReadToEnd())
    End Sub
End Module

Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Helpers shared by both parts: log file, registry, hex and byte conversions, a cache kept for
''' the process and the event log. Every member runs under On Error Resume Next, so failures give
''' an empty result instead of an exception.
''' </summary>
Public Module PlainHelper
    ''' <summary>
    ''' The file Logge writes to: a bare file name lands in the temp folder, a path is used as it is.
    ''' </summary>
    Public LogFileName As String = "Selravio.log"
    Private _PermCache As New Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub Logge(ByVal Text As String, Optional ByVal Overwrite As Boolean = False, Optional ByVal FileName As String = "")
        On Error Resume Next
        If Trim(FileName) = "" Then FileName = LogFileName
        If InStr(FileName, "\") = 0 And InStr(FileName, "/") = 0 Then FileName = Path.GetTempPath() & FileName
        Dim Line As String = Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Text & vbCrLf
        If Overwrite Then
            File.WriteAllText(FileName, Line)
        Else
            File.AppendAllText(FileName, Line)
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reads a value of the key from HKLM and, when it is empty there, from HKCU (the other way
    ''' round with HKCUFirst). Returns "" when neither holds it.
    ''' </summary>
    Public Function RegistryValueHKLM_and_HKCU(ByVal Key As String, ByVal ValueName As String, Optional ByVal HKCUFirst As Boolean = False) As String
        On Error Resume Next
        Dim Hives() As RegistryKey = {Registry.LocalMachine, Registry.CurrentUser}
        If HKCUFirst Then Hives = {Registry.CurrentUser, Registry.LocalMachine}
        Dim ret As String = ""
        For Each Hive As RegistryKey In Hives
            Err.Clear()
            ret = CStr(Hive.OpenSubKey(Key, False).GetValue(ValueName, ""))
            If Err.Number <> 0 Then ret = ""
            If ret <> "" Then Exit For
        Next
        Err.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' Upper-case hex of the bytes, two digits a byte, separated by a space when Spaced is True.
    ''' </summary>
    Public Function Bytes2hex(ByVal Bytes() As Byte, Optional ByVal Spaced As Boolean = False) As String
        On Error Resume Next
        Dim sb As New StringBuilder
        For Each b As Byte In Bytes
            If Spaced And sb.Length > 0 Then sb.Append(" ")
            sb.Append(b.ToString("X2"))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The bytes of a text as UTF-8.
    ''' </summary>
    Public Function TextStringToByteArray(ByVal Text As String) As Byte()
        On Error Resume Next
        Return Encoding.UTF8.GetBytes(Text)
    End Function

    ''' <summary>
    ''' One byte a character (ISO-8859-1), so a string that carries binary data gives its bytes back.
    ''' </summary>
    Public Function StrToByteArray(ByVal Str As String) As Byte()
        On Error Resume Next
        Return Encoding.GetEncoding(28591).GetBytes(Str)
    End Function

    ''' <summary>
    ''' A value kept under a key for the life of the process; "" for a key never set.
    ''' </summary>
    Public Property PermCache(ByVal Key As String) As String
        Get
            On Error Resume Next
            Dim ret As String = ""
            If Not _PermCache.TryGetValue(Key, ret) Then ret = ""
            Return ret
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            _PermCache(Key) = value
        End Set
    End Property

    ''' <summary>
    ''' Writes an entry to the Application event log under the source, creating the source first.
    ''' </summary>
    Public Sub WriteEventLog(ByVal Text As String, Optional ByVal Source As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        On Error Resume Next
        If Not EventLog.SourceExists(Source) Then EventLog.CreateEventSource(Source, "Application")
        Err.Clear()
        EventLog.WriteEntry(Source, Text, EType, EventID)
        Err.Clear()
    End Sub
End Module

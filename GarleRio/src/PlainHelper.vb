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

    ''' <summary>
    ''' The folders that BelneVo installs its resources into: 0 the folder of this assembly, 1 the
    ''' runtime folder that clsRegisterDll records as RegASMPath, 2 and 3 their 32-bit counterparts
    ''' (Program Files (x86), Framework instead of Framework64). "" where a folder doesn't apply.
    ''' </summary>
    Public Function AssemblyPath(ByVal Index As Integer, Optional ByVal AddBackslash As Boolean = False) As String
        On Error Resume Next
        Dim ret As String = ""
        Dim Own As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim RegASM As String = RegistryValueHKLM_and_HKCU("Software\Selravio", "RegASMPath", False)
        Select Case Index
            Case 0
                ret = Own
            Case 1
                ret = RegASM
            Case 2
                ret = Replace(Own, "\Program Files\", "\Program Files (x86)\", , , CompareMethod.Text)
                If ret = Own Then ret = ""
            Case 3
                ret = Replace(RegASM, "\Framework64\", "\Framework\", , , CompareMethod.Text)
                If ret = RegASM Then ret = ""
        End Select
        If AddBackslash And ret <> "" And Right(ret, 1) <> "\" Then ret = ret & "\"
        Return ret
    End Function

    ''' <summary>
    ''' The install folder (InstallPath under HKLM or HKCU\Software\Selravio, else the folder of
    ''' this assembly), ending in a backslash.
    ''' </summary>
    Public Function GetInstallPath() As String
        On Error Resume Next
        Dim ret As String = RegistryValueHKLM_and_HKCU("Software\Selravio", "InstallPath", False)
        If ret = "" Then ret = AssemblyPath(0, False)
        If Right(ret, 1) <> "\" Then ret = ret & "\"
        Return ret
    End Function

    ''' <summary>
    ''' The temp folder of the user.
    ''' </summary>
    Public ReadOnly Property TempFolder As String
        Get
            Return Path.GetTempPath()
        End Get
    End Property

    Public Function GenerateMD5_HEX(ByVal Text As String) As String
        On Error Resume Next
        Return Bytes2hex(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(Text)), False)
    End Function

    ''' <summary>
    ''' The date and time to the second as yyyyMMddHHmmss.
    ''' </summary>
    Public Function Get_Date_SecondsSTR(ByVal Value As Date) As String
        Return Format(Value, "yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' The minutes since midnight.
    ''' </summary>
    Public Function Get_Minutes(ByVal Value As Date) As String
        Return CStr(Value.Hour * 60 + Value.Minute)
    End Function

    ''' <summary>
    ''' The value named by a path such as "HKLM\Software\Selravio\SMTP\Name" (the hive, the key, the
    ''' value's name) in the 64-bit or the 32-bit view; "" when it is missing. With CreateKey a missing
    ''' key is made first.
    ''' </summary>
    Public Property RegistryRW_STR(ByVal ValuePath As String, ByVal Use64Bit As Boolean, ByVal CreateKey As Boolean) As String
        Get
            On Error Resume Next
            Dim ret As String = ""
            ret = CStr(RegistryKeyOf(ValuePath, Use64Bit, CreateKey).GetValue(Mid(ValuePath, InStrRev(ValuePath, "\") + 1), ""))
            Err.Clear()
            Return ret
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            RegistryKeyOf(ValuePath, Use64Bit, CreateKey, True).SetValue(Mid(ValuePath, InStrRev(ValuePath, "\") + 1), Value)
            Err.Clear()
        End Set
    End Property

    Private Function RegistryKeyOf(ByVal ValuePath As String, ByVal Use64Bit As Boolean, ByVal CreateKey As Boolean, Optional ByVal Writable As Boolean = False) As RegistryKey
        Dim Parts() As String = Split(ValuePath, "\")
        Dim Hive As RegistryHive = RegistryHive.LocalMachine
        Select Case UCase(Parts(0))
            Case "HKCU", "HKEY_CURRENT_USER"
                Hive = RegistryHive.CurrentUser
            Case "HKCR", "HKEY_CLASSES_ROOT"
                Hive = RegistryHive.ClassesRoot
            Case "HKU", "HKEY_USERS"
                Hive = RegistryHive.Users
        End Select
        Dim Key As String = Join(Parts.Skip(1).Take(Parts.Length - 2).ToArray, "\")
        Dim BaseKey As RegistryKey = RegistryKey.OpenBaseKey(Hive, If(Use64Bit, RegistryView.Registry64, RegistryView.Registry32))
        If CreateKey Then Return BaseKey.CreateSubKey(Key)
        Return BaseKey.OpenSubKey(Key, Writable)
    End Function
End Module

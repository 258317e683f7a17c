''' <summary>
''' Stores named string settings as registry values under an HKLM settings key, using the
''' lower-cased name mapped from the aSetting enum, and for TempPath falls back to TempFolder when
''' the stored value is blank.
''' </summary>
<Serializable()>
Friend Module SelravioSettings
    Public Enum aSetting
        TempPath
    End Enum
    ''' <summary>
    ''' Enum members without a name in the Select leave VarName empty, so the getter skips the
    ''' registry read and the setter writes nothing.
    ''' </summary>
    Public Property Settings(ByVal Setting As aSetting) As String
        Get
            On Error Resume Next
            Dim vret As String = ""
            Dim VarName As String = ""
            Select Case Setting
                Case SelravioSettings.aSetting.TempPath
                    VarName = "temppath"
            End Select
            If LCase(Trim(VarName)) <> "" Then
                vret = RegistryRW_STR("HKLM\Software\Selravio\Settings\" & LCase(Trim(VarName)), True, False)
            End If
            ' The fallback creates the folder if it is missing. Example: TempFolder "C:\Temp" is
            ' created, becomes "C:\Temp\" and is written back, so later reads come from the
            ' registry. A value already ending in "\" is returned but never stored, so this branch
            ' repeats on each read.
            If Trim(vret) = "" Then
                If Setting = SelravioSettings.aSetting.TempPath Then
                    vret = TempFolder
                    If Trim(vret) <> "" Then
                        ' A value without a backslash is returned as is, without being created or
                        ' stored.
                        If InStr(vret, "\") > 0 Then
                            If Not System.IO.Directory.Exists(vret) Then
                                System.IO.Directory.CreateDirectory(vret)
                            End If
                            If Not vret.EndsWith("\") Then
                                vret = vret & "\"
                                RegistryRW_STR("HKLM\Software\Selravio\Settings\" & LCase(Trim(VarName)), True, False) = vret
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
            Return vret
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim VarName As String = ""
            Select Case Setting
                Case SelravioSettings.aSetting.TempPath
                    VarName = "temppath"
            End Select
            If LCase(Trim(VarName)) <> "" Then
                RegistryRW_STR("HKLM\Software\Selravio\Settings\" & LCase(Trim(VarName)), True, False) = value
            End If
            Err.Clear()
        End Set
    End Property

End Module

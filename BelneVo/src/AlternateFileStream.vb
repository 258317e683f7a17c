''' <summary>
''' Named side streams of files (NTFS alternate data streams, file:stream).
''' </summary>
Friend Module AlternateFileStream
    Public Sub WriteStringToFile(ByVal FileName As String, ByVal StreamName As String, ByVal Text As String)
        IO.File.WriteAllText(FileName & ":" & StreamName, Text)
    End Sub
End Module

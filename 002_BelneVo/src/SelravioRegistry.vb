''' <summary>
''' The registry value that SelravioSettings reads and writes, by PlainHelper's accessors.
''' </summary>
Friend Module SelravioRegistry
    Public Property RegistryRW_STR(ByVal ValuePath As String, ByVal Use64Bit As Boolean, ByVal CreateKey As Boolean) As String
        Get
            Return PlainHelper.get_RegistryRW_STR(ValuePath, Use64Bit, CreateKey)
        End Get
        Set(ByVal value As String)
            PlainHelper.set_RegistryRW_STR(ValuePath, Use64Bit, CreateKey, value)
        End Set
    End Property
End Module

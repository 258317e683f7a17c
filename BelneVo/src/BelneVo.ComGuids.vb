Partial Public Class BelneVo
    Implements iBelneVo

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6B032299-533A-4533-9465-343B0DBB640C"
    Public Const InterfaceId As String = "27EAA866-90C5-40ff-AC5C-54CB39DA159B"
    Public Const EventsId As String = "44906DEC-4F1C-4f04-B8F0-B1DB78EBD1FF"

    ' A creatable COM class must have a Public Sub New() 
    ' without parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

#End Region


End Class

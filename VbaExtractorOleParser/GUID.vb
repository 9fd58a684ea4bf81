''' <summary>
''' Holds a GUID as one 32-bit, two 16-bit and eight byte fields.
''' </summary>
Public Class GUID
    Public Data1 As Integer
    Public Data2 As Int16
    Public Data3 As Int16
    Public Data4(7) As Byte
End Class

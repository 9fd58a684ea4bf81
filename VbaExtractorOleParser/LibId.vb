''' <summary>
''' Holds a library identifier's parts, with version, locale and path kept as strings.
''' </summary>
Public Structure LibId
    Dim Type As LibIdType
    Dim Kind As LibIdKind
    Dim GUIDString As String
    Dim MajorVersion As String
    Dim MinorVersion As String
    Dim Lcid As String
    Dim Path As String
    Dim RegName As String
End Structure

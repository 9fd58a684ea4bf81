''' <summary>
''' Describes one module: its kind, names, flags, help context and an integer offset.
''' </summary>
Public Structure ProjectModules
    Dim Type As ModuleType
    Dim Name As String

    Dim [ReadOnly] As Boolean
    Dim [Private] As Boolean

    Dim StreamName As String
    Dim Description As String
    Dim Offset As Integer

    Dim HelpContext As Integer
End Structure

''' <summary>
''' Names code pages by number; only Windows-1252 (1252) is defined.
''' </summary>
Public Enum Codepage
    Windows_1252 = 1252
End Enum

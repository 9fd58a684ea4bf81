''' <summary>
''' Each kind's value is the character code of its letter, so 'A' gives 65.
''' </summary>
Public Enum LibIdKind As Integer
    StandaloneWindowsFilePath = AscW("A"c)
    StandaloneMacFilePath = AscW("B"c)
    EmbeddedWindowsFilePath = AscW("C"c)
    EmbeddedMacFilePath = AscW("D"c)
    WindowsFilePath = AscW("G"c)
    MacFilePath = AscW("H"c)
End Enum

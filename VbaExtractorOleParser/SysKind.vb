''' <summary>
''' Platform kinds numbered from 0 in order, so 64-bit Windows is 3.
''' </summary>
Public Enum SysKind
    SysKind_16bitWindows
    SysKind_32bitWindows
    SysKind_Macintosh
    SysKind_64bitWindows
End Enum

''' <summary>
''' Members number from 0 in declaration order, so reordering them changes their values.
''' </summary>
Public Enum SysKind
    SysKind_16bitWindows 'eg Winderz
    SysKind_32bitWindows 'eg Winderz
    SysKind_Macintosh  'eg Nyaphonics
    SysKind_64bitWindows 'eg Winderz
End Enum

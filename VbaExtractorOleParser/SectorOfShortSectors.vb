' Groups eight 64-byte short sectors, 512 bytes in all, as marshalled fields.
Imports System.Runtime.InteropServices
Public Structure SectorOfShortSectors
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Dim ShortSector As ShortSector()
End Structure

Imports System.Runtime.InteropServices
''' <summary>
''' Untyped 512-byte sector; SizeConst fixes its length when marshalled.
''' </summary>
Public Structure NonSpecificSector
    '512 bytes in a sector
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)> _
    Dim SectorByte As Byte()
End Structure

Imports System.Runtime.InteropServices
''' <summary>
''' SizeConst fixes the marshalled length at exactly 64 bytes.
''' </summary>
Public Structure ShortSector
    ''' <remarks>8 of these in a short sector sector; 512/64 </remarks>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Dim SSByte As Byte()
End Structure

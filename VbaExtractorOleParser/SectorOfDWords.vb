Imports System.Runtime.InteropServices
''' <summary>
''' 128 four-byte integers fill one sector: 128 × 4 = 512 bytes.
''' </summary>
Public Structure SectorOfDWords
    ''' <remarks>there are generally 128 of these in a sector</remarks>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)> Dim DWord As Integer()
End Structure

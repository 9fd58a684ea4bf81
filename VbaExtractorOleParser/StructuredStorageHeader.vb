' Mirrors the compound-file header so raw header bytes can be marshalled into it. It gives the
' sector sizes as shifts, the directory, mini FAT and DIF locations, and the first 109 FAT sector
' numbers.
Imports System.Runtime.InteropServices

''' <summary>
''' Pack 1 prevents padding, so each field sits at its exact byte offset.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)> _
Public Structure StructuredStorageHeader
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
    Dim abSig() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> _
    Dim clid() As Byte
    Dim uMinorVersion As Short
    Dim uDllVersion As Short
    Dim uByteOrder As Short
    Dim uSectorShift As Short
    Dim uMiniSectorShift As Short
    Dim usReserved As Short
    Dim ulReserved1 As Integer
    Dim ulReserved2 As Integer
    Dim csectFAT As Integer
    Dim sectDirStart As Integer
    Dim ulDFsignature As Integer
    Dim ulMiniSectorCutoff As Integer
    Dim sectMiniFatStart As Integer
    Dim csectMiniFat As Integer
    Dim sectDifStart As Integer
    Dim csectDif As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=109)> _
    Dim sectFat() As Integer
End Structure

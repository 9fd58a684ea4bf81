Imports System.Runtime.InteropServices

''' <summary>
''' Packed with no padding so the field offsets match the on-disk directory entry byte for byte.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Unicode)> _
Public Structure DirectoryEntry   ' 128
    ''' <summary>
    ''' Under the Unicode charset, 32 characters span the full 64-byte name field.
    ''' </summary>
    ''' <remarks>This array is 64 bytes, but we only need the first 32</remarks>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim ab As String
    Dim cb As Short
    Dim mse As Byte
    Dim bflags As Byte
    Dim sidLeftSib As Integer
    Dim sidRightSib As Integer
    Dim sidChild As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim clsid() As Byte
    Dim dwUserFlags As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Dim time() As TimeElement
    Dim sectStart As Integer
    Dim ulSize As Integer
    Dim dptPropType As Integer
End Structure

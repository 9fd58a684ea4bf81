Imports System.Runtime.InteropServices

''' <summary>
''' Marshals a fixed array of four entries; a different count needs SizeConst changed.
''' </summary>
Public Structure DirectorySector
    ''' <remarks>there are generally four of these in a sector</remarks>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Dim DirectoryEntry As DirectoryEntry()
End Structure

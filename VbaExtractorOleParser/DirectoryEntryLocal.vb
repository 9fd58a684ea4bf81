' Holds one directory entry's decoded values in plain fields. Unlike DirectoryEntry, it has no
' marshalling layout matching raw bytes.
Namespace SectorTypes
    Public Structure DirectoryEntryLocal
        Dim EntryName As String
        Dim EntryType As Directory_EntryType
        Dim RedOrBlack As Byte
        Dim LeftSibling As Integer
        Dim RightSibling As Integer
        Dim RootChild As Integer
        Dim FirstSector As Integer
        Dim StreamLength As Integer
    End Structure
End Namespace

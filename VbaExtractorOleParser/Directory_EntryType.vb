Namespace SectorTypes
    ''' <summary>
    ''' Values are explicit because they match the stored entry type byte. A byte outside 0–5 converts
    ''' to an unnamed enum value rather than raising an error.
    ''' </summary>
    Public Enum Directory_EntryType
        ''' <summary>
        ''' This directory entry object is invalid
        ''' </summary>
        STGTY_Invalid = 0
        ''' <summary>
        ''' This directory entry is an embedded IStorage object
        ''' </summary>
        STGTY_Storage = 1
        ''' <summary>
        ''' This directory entry is an embedded IStream object
        ''' </summary>
        STGTY_Stream = 2
        ''' <summary>
        ''' This directory entry is a lockbytes object
        ''' </summary>
        STGTY_Lockbytes = 3
        ''' <summary>
        ''' This directory entry is a property object
        ''' </summary>
        STGTY_Property = 4
        ''' <summary>
        ''' This directory entry is the root storage object
        ''' </summary>
        STGTY_Root = 5
    End Enum
End Namespace

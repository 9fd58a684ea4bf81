Namespace SectorTypes
    ''' <summary>
    ''' Implicitly numbered 0 to 3. The record Id ranges exist only in the doc comments below, and no
    ''' code enforces them.
    ''' </summary>
    Public Enum RecordSeries
        ''' <summary>
        ''' The range of record types with Ids 0x0001 to 0x0010 inclusive
        ''' that comprise PROJECTINFORMATION Record per [MS-OVBA] section 2.3.4.1
        ''' </summary>
        RecordSeries_PROJECTINFORMATION

        ''' <summary>
        ''' The range of record types with Ids 0x000D to 0x0010 inclusive
        ''' that comprise the PROJECTREFERENCES Record per [MS-OVBA] section 2.3.4.2
        ''' </summary>
        RecordSeries_PROJECTREFERENCES

        ''' <summary>
        ''' The range of record types with Ids 0x000F to 0x0013 inclusive
        ''' that comprise the PROJECTMODULES Record per [MS-OVBA] section 2.3.4.3
        ''' </summary>
        RecordSeries_PROJECTMODULES

        ''' <summary>
        ''' The TERMINATOR record per [MS-OVBA] section 2.3.4.4
        ''' </summary>
        RecordSeries_TERMINATOR
    End Enum
End Namespace

''' <summary>
''' Holds any number of short sectors in an unsized, unmarshalled array.
''' </summary>
Public Structure StreamOfShortSectors
    Dim ShortSector As ShortSector()
End Structure

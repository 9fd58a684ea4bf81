''' <summary>
''' Names locale IDs by number; only US English (1033) is defined.
''' </summary>
Public Enum Lcid
    Lcid_US_English = 1033
End Enum

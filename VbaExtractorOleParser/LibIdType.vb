''' <summary>
''' Lists library identifier forms, numbered from 0 in declaration order.
''' </summary>
Public Enum LibIdType
    LibidTypeOrdinary
    LibidTypeTwiddled
    LibidTypeExtended
    LibidTypeProjectAbsolute
    LibidTypeProjectRelative
End Enum

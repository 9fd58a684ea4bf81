''' <summary>
''' Reduced library identifier that holds only type, kind and path.
''' </summary>
Public Structure ProjectLibId
    ''' <summary>
    ''' Absolute or Relative
    ''' </summary>
    Dim Type As LibIdType

    ''' <remarks>Standalone, Embedded, or Registered</remarks>
    Dim Kind As LibIdKind

    ''' <summary>
    ''' Win/Mac
    ''' </summary>
    Dim Path As String
End Structure

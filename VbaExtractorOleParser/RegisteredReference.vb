''' <summary>
''' Wraps a single LibId that describes a referenced registered library.
''' </summary>
Public Structure RegisteredReference

#Region "Members"
    Dim LibId As LibId

#End Region

End Structure

''' <summary>
''' Holds reference records: ProjectReferences pairs a record type and name with registered, project
''' and control parts.
''' </summary>
Public Class ProjectReference
    Public ProjectLibId(1) As ProjectLibId
    Public MajorVersion As Integer
    Public MinorVersion As Short
End Class

Public Class ControlReference
    ''' <summary>
    ''' Upper bound 2 gives three slots, unlike ProjectLibId's two.
    ''' </summary>
    Public LibId(2) As LibId
    Public ExtendedName As String
    Public OriginalTypeLib As New GUID
    Public OriginalTypeLibString As String
    Public Cookie As Integer

End Class

Public Class ProjectReferences
    Public Type As RecordType
    Public Name As String
    Public Registered As RegisteredReference
    Public Project As ProjectReference
    Public Control As New ControlReference
End Class

Namespace Global.VbaExtractor.Types
    ''' <summary>
    ''' A type library the project references; every part is kept as text, the Guid with its braces.
    ''' </summary>
    Public Class ActiveXReference
        Public Name As String
        Public Guid As String
        Public MajorVersion As String
        Public MinorVersion As String
        Public Lcid As String
        Public HintPath As String
    End Class
End Namespace

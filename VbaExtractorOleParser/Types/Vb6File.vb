Namespace Global.VbaExtractor.Types
    ''' <summary>
    ''' One output file of a VB6 project, written as FileName + FileExtension with the text Code.
    ''' </summary>
    Public MustInherit Class Vb6File
        Public Name As String
        Public FileName As String

        ''' <remarks>Includes the leading dot, for example ".bas".</remarks>
        Public MustOverride ReadOnly Property FileExtension As String
        Public MustOverride ReadOnly Property Code As String
    End Class
End Namespace

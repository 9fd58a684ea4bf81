Namespace Global.VbaExtractor.Types
    ''' <summary>
    ''' A module of the project, made from its extracted source text.
    ''' </summary>
    Public MustInherit Class SourceFile
        Inherits Vb6File

        Private ReadOnly source As String

        Public Sub New(ByVal code As String)
            source = code
        End Sub

        Public Overrides ReadOnly Property Code As String
            Get
                Return source
            End Get
        End Property
    End Class
End Namespace

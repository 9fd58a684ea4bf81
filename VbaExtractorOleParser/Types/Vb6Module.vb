Namespace Global.VbaExtractor.Types
    ''' <summary>
    ''' A standard module; its code is the source as extracted.
    ''' </summary>
    Public Class Vb6Module
        Inherits SourceFile

        Public Sub New(ByVal code As String)
            MyBase.New(code)
        End Sub

        Public Overrides ReadOnly Property FileExtension As String
            Get
                Return ".bas"
            End Get
        End Property
    End Class
End Namespace

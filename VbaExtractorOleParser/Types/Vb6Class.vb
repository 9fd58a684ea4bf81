Namespace Global.VbaExtractor.Types
    ''' <summary>
    ''' A class module; the given code starts with its Attribute lines and follows the class file header.
    ''' </summary>
    Public Class Vb6Class
        Inherits SourceFile

        Public Sub New(ByVal code As String)
            MyBase.New(code)
        End Sub

        Public Overrides ReadOnly Property FileExtension As String
            Get
                Return ".cls"
            End Get
        End Property

        Public Overrides ReadOnly Property Code As String
            Get
                Return "VERSION 1.0 CLASS" & vbCrLf & _
                       "BEGIN" & vbCrLf & _
                       "  MultiUse = -1  'True" & vbCrLf & _
                       "END" & vbCrLf & _
                       MyBase.Code
            End Get
        End Property
    End Class
End Namespace

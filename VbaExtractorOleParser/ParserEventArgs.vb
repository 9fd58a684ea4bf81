''' <summary>
''' Event data carrying one message string, fixed when the object is constructed.
''' </summary>
Public Class ParserEventArgs
    Inherits EventArgs

    Public ReadOnly Message As String

    Public Sub New(ByVal Message As String)
        Me.Message = Message
    End Sub
End Class

' Exposes two marshaled bytes as an indexable value.
Imports System.Runtime.InteropServices

Public Structure TimeElement
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
    Private items() As Byte
    ''' <summary>
    ''' Default property, so element(i) reads byte i.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Integer) As Byte
        Get
            Return items(Index)
        End Get
    End Property
End Structure

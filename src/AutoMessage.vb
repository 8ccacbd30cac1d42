''' <summary>
''' Collection type that carries a single Message string beside CollectionBase's item list.
''' </summary>
Public Class AutoMessage
    Inherits System.Collections.CollectionBase

    Private _Msg As String

    Public Property Message() As String
        Get
            Return _Msg
        End Get
        Set(ByVal Value As String)
            _Msg = Value
        End Set
    End Property


End Class

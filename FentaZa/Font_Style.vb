' Holds one font's settings as plain read-write properties; nothing is validated or computed.
Option Compare Text

Public Class Font_Style
    Private _size As Single
    Public Property name As String
    ''' <summary>
    ''' Any Single is stored unchanged, including zero or negative values.
    ''' </summary>
    Property size As Single
        Get
            Return _size
        End Get
        Set(ByVal value As Single)
            _size = value
        End Set
    End Property
    Public Property weight As Integer
    Public Property italic As Boolean
    Public Property underline As Boolean
End Class

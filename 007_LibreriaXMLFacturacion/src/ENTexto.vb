''' <summary>
''' Provides fifteen independent string slots, Texto1 through Texto15, with no logic tying any slot
''' to a meaning. They are declared out of numeric order, starting at Texto5.
''' </summary>
Public Class ENTexto

    Public Property Texto5 As String
    Public Property Texto4 As String
    Public Property Texto3 As String
    Public Property Texto2 As String
    Public Property Texto1 As String
    Public Property Texto6 As String
    Public Property Texto7 As String
    Public Property Texto8 As String
    Public Property Texto9 As String
    Public Property Texto10 As String
    Public Property Texto11 As String
    Public Property Texto12 As String
    Public Property Texto13 As String
    Public Property Texto14 As String
    Public Property Texto15 As String

End Class

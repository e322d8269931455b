''' <summary>
''' Holds a single Double total, which stays zero until a caller sets it.
''' </summary>
Public Class ENExonerado
    Public Property Total As Double
End Class

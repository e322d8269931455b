''' <summary>
''' Holds one Double total, the same shape as ENExonerado but a distinct type.
''' </summary>
Public Class ENInafecto
    Public Property Total As Double
End Class

''' <summary>
''' Pairs a lowercase-named valor string with a Descripcion string; neither is checked.
''' </summary>
Public Class ENComprobanteGrilla
    Public Property valor As String
    Public Property Descripcion As String

End Class

''' <summary>
''' Carries a single Codigo string, with no behaviour beyond the property itself.
''' </summary>
Public Class ENAutenticacionCorreo

    Public Property Codigo As String

End Class

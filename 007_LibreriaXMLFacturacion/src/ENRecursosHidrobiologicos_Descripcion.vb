''' <summary>
''' Pairs a string code with a free-text description string, with no validation.
''' </summary>
Public Class ENRecursosHidrobiologicos_Descripcion

    Public Property Codigo As String
    Public Property Descripcion As String

End Class

''' <summary>
''' Pairs a string code with a name string, and adds a separate Matricula string.
''' </summary>
Public Class ENRecursosHidrobiologicos_Nombre

    Public Property Codigo As String
    Public Property Nombre As String

    Public Property Matricula As String

End Class

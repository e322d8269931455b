''' <summary>
''' Pairs a string code with a place given as a string.
''' </summary>
Public Class ENRecursosHidrobiologicos_LugarDescarga

    Public Property Codigo As String
    Public Property LugarDescarga As String

End Class

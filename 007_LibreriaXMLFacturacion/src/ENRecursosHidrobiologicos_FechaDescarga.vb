''' <summary>
''' Pairs a string code with a Date, which defaults to Date.MinValue when unset.
''' </summary>
Public Class ENRecursosHidrobiologicos_FechaDescarga

    Public Property Codigo As String
    Public Property FechaDescarga As Date

End Class

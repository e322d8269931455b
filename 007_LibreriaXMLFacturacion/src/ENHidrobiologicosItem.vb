''' <summary>
''' Recursos hidrobiológicos del item (embarcación, especie y descarga)
''' </summary>
Public Class ENHidrobiologicosItem
    Public Property MatriculaEmbarcacion As String
    Public Property NombreEmbarcacion As String
    Public Property DescripcionEspecie As String
    Public Property LugarDescarga As String
    Public Property FechaDescarga As String
    Public Property CantidadEspecie As Decimal
    Public Property UnidadMedida As String
End Class

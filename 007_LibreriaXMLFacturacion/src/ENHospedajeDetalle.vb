''' <summary>
''' Datos del hospedaje en el item (códigos 4000 a 4009 del catálogo 55)
''' </summary>
Public Class ENHospedajeDetalle
    Public Property CodigoPaisPasaporte As String
    Public Property CodigoPaisResidencia As String
    Public Property FechaIngresoPais As String
    Public Property FechaIngreso As String
    Public Property FechaSalida As String
    Public Property DiasPermanencia As String
    Public Property FechaConsumo As String
    Public Property RazonSocial As String
    Public Property CodigoTipoDocumento As String
    Public Property NumeroDocumento As String
End Class

' Plain data holder with auto-implemented properties and no logic of its own. It carries a
' generated XML file as bytes with its name, the response file and ticket as bytes, and string
' status and response codes. It also carries search and paging values such as series, number, date
' range, page number and record count.
#Region "Librerías"
#End Region

Public Class ENComprobanteSeguimiento
    Public Property IdSeguimiento() As Integer
    Public Property IdComprobante() As Integer
    Public Property ArchivoXML() As Byte()
    Public Property NombreArchivoXML() As String
    Public Property FechaGeneracion() As Date
    Public Property IdTransaccion() As Integer
    Public Property IdTransaccionDetalle() As Integer
    Public Property Enviado() As String
    Public Property Fecha As Date
    Public Property Respuesta() As String
    Public Property ArchivoRespuesta() As Byte()
    Public Property Ticket() As Byte()
    Public Property TipoRespuesta() As String
    Public Property CodigoTipoComprobante() As String
    Public Property Serie() As String
    Public Property Numero() As String
    Public Property TipoFecha() As String
    Public Property TipoComprobante() As String
    ''' <summary>
    ''' FechaDesde and FechaHasta are strings, unlike the Date properties, so no parsing or format
    ''' check happens here.
    ''' </summary>
    Public Property FechaDesde() As String
    Public Property FechaHasta() As String
    Public Property IdEmpresa As Integer
    ''' <summary>
    ''' As Integer auto-properties, NumeroPagina and CantidadRegistros start at zero, and no range
    ''' is enforced.
    ''' </summary>
    Public Property NumeroPagina As Integer
    Public Property CantidadRegistros As Integer
    Public Property OpcionBuscar As String
    Public Property codigoRespuestaSunat() As String
    Public Property CodigoRespuesta() As String
    Public Property DescripcionRespuesta() As String

#Region "Constructores"

#End Region
End Class

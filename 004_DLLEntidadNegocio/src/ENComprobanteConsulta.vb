''' <summary>
''' Request of ConsultarComprobanteIndividual. TipoConsulta 1 looks up NComprobante, 2
''' NResumenDiario and 3 NComunicacionBaja.
''' </summary>
Public Class ENComprobanteConsulta
    Inherits ENSeguridad

    ''' <summary>
    ''' The company RUC that scopes the lookup, kept as text.
    ''' </summary>
    Public Property RucEmpresa As String
    Public Property TipoConsulta As Integer
    Public Property NComprobante As ENNComprobante
    Public Property NResumenDiario As ENNResumenDiario
    Public Property NComunicacionBaja As ENNComunicacionBaja
    ''' <summary>
    ''' Typed from the Libreria.XML.Facturacion namespace, not from this project's entities.
    ''' </summary>
    Public Property PuntoVentaConfiguracion As Libreria.XML.Facturacion.ENPuntoVentaConfiguracion

End Class

''' <summary>
''' Keys of one document: type, series, number and the client's own integer id.
''' </summary>
Public Class ENNComprobante

    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property IdComprobanteCliente As Integer

End Class

''' <summary>
''' A daily summary is found by issue date and the client's consolidated id, with no series or
''' number.
''' </summary>
Public Class ENNResumenDiario

    Public Property FechaEmision As Date
    Public Property IdConsolidadoCliente As Integer

End Class

''' <summary>
''' Keyed like ENNResumenDiario, by issue date plus a client id, here IdResumenCliente.
''' </summary>
Public Class ENNComunicacionBaja

    Public Property FechaEmision As Date
    Public Property IdResumenCliente As Integer

End Class

' Groups a guide's data as settable properties: arrival and departure point objects, carrier,
' licence and vehicle strings, a gross weight with its unit, and a list of secondary entries.
Imports System.Collections.Generic
''' <summary>
''' Descripción breve de ENInformacionGuia
''' </summary>
Public Class ENInformacionGuia
    Public Property PuntoLlegada() As ENPuntoLlegada
    Public Property PuntoPartida() As ENPuntoPartida
    Public Property TransportistaCodigo() As String
    Public Property TransportistaRuc() As String
    Public Property Transportista() As String
    Public Property NroLicencia() As String
    Public Property VehiculoMarca() As String
    Public Property VehiculoConstanciaInscripcion() As String
    Public Property VehiculoPlaca() As String
    Public Property ModalidadTransporte() As String
    Public Property TransportistaDireccion() As String
    Public Property TotalPesoBruto() As Double
    Public Property UnidadPesoBruto() As String
    Public Property CodigoMotivoTraslado() As String
    ''' <summary>
    ''' Kept as a String rather than a date, so whoever sets it decides the format.
    ''' </summary>
    Public Property FechaInicio() As String
    Public Property RegistroMTC() As String
    Public Property SubContratacion() As Integer
    ''' <summary>
    ''' Created inline, so a new instance never holds Nothing here and callers can Add straight
    ''' away.
    ''' </summary>
    Public Property Secundarios() As New List(Of ENSecundarios)
    Public Property NumeroDocumento() As String
    Public Property CodigoTipoDocumento() As String


End Class

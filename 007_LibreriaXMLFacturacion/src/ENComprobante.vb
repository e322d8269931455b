' Holds the data for one document record as plain auto-implemented properties, with no methods or
' logic of its own. Many child collections appear twice, once as a typed List and once as a
' DataTable. Every property with an initializer starts as its own empty instance for each new
' object. Properties without an initializer start as Nothing, zero, False or the default Date.
' Callers fill whichever form they use and read it back elsewhere, so nothing here keeps the two
' forms in step.
Imports ProyPruebaFirma_v1.Entidades


''' <summary>
''' The class has no constructor, so the initializers below are what set up a new instance. Each
''' runs once per object, which means two ENComprobante objects never share a List or DataTable
''' unless a caller assigns one to both.
''' </summary>
Public Class ENComprobante
    Public Property CodigoLogo As String
    Public Property ComprobanteAlias As String
    Public Property CodigoCliente As String

    Public Property NroOrdenCompra As String
    Public Property nombrepd As String
    ''' <summary>
    ''' The empty parentheses after the name are an empty parameter list, not an array marker, so
    ''' the type is Byte(). It has no initializer and is Nothing until a caller assigns bytes. The
    ''' same holds for nrodocumento(), Anticipo(), TipoPago() and the other names written with ().
    ''' </summary>
    Public Property archivopdf() As Byte()
    Public Property TipoSubida As String

    ''' <summary>
    ''' Unlike most DataTable properties here, this one has no initializer, so code that reads Rows
    ''' or Columns before assigning it gets a NullReferenceException.
    ''' </summary>
    Public Property dtAdicionales As DataTable
    ''' <summary>
    ''' A Date cannot be Nothing, so an unset value reads as the default Date and cannot be told
    ''' apart from a deliberately stored default. FechaPedido below is declared Nullable for the
    ''' cases where absence has to be visible.
    ''' </summary>
    Public Property FechaObtencion As Date

    Public Property nrodocumento() As String
    Public Property campoAImagenCode128 As String

    Public Property TipoPlantilla As String

    ''' <summary>
    ''' Starts as an empty DataTable with no columns, so a caller must add columns before adding
    ''' rows. The typed Vendedor list further down is a separate object and is not filled from this
    ''' table.
    ''' </summary>
    Public Property dtvendedor As DataTable = New DataTable

    ''' <summary>
    ''' Initialized lists let callers call Add on a new instance without allocating first.
    ''' Reassigning the property to Nothing removes that guarantee.
    ''' </summary>
    Public Property Vehiculo As List(Of ENVehiculo) = New List(Of ENVehiculo)

    ''' <summary>
    ''' Integer and Long identifiers default to 0, so a value of 0 is indistinguishable from one
    ''' that was never set.
    ''' </summary>
    Public Property IdComprobante As Integer
    Public Property IdEmpresa As Integer
    Public Property IdUsuario As Integer
    Public Property IdSeguimiento As Integer
    Public Property Ruc As String
    Public Property RazonSocial As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property NumeroDesde As String
    Public Property EstadoCE As String
    Public Property EstadoSunat As String
    Public Property NumeroHasta As String
    Public Property FechaEmision As Date
    Public Property IdTransaccion As Integer
    ''' <summary>
    ''' DescuentoGlobal, TotalCargo, ImporteTotal and TotalImporteIncImpuesto are Decimal, while
    ''' later amounts such as MontoIGV and TotalPrepago are Double. Arithmetic across the two groups
    ''' therefore needs an explicit conversion between decimal and binary floating point.
    ''' </summary>
    Public Property DescuentoGlobal As Decimal
    Public Property TotalCargo As Decimal
    Public Property ImporteTotal As Decimal
    Public Property Estado As String
    Public Property TipoComprobante As String
    Public Property Glosa As String
    Public Property TipoDocumentoIdentidad As String
    Public Property Moneda As String
    Public Property ClienteDireccion As String
    Public Property OpcionBuscar As String
    Public Property TotalImporteIncImpuesto As Decimal
    ''' <summary>
    ''' Date ranges are kept twice, as strings here and as Date values in FechaEmisionDesde and
    ''' FechaEmisionHasta. Nothing here parses one into the other, so the pair can disagree.
    ''' </summary>
    Public Property FecEmisionDesde As String
    Public Property FecEmisionHasta As String
    Public Property FechaEmisionDesde As Date
    Public Property FechaEmisionHasta As Date
    Public Property Fecha As Date
    ''' <summary>
    ''' Defaults to False on every new instance.
    ''' </summary>
    Public Property FiltroFechas As Boolean
    Public Property TipoDocumentoReferenciaGuia As String
    Public Property CodigoDocumentoReferenciaGuia As String

    Public Property TipoDocumentoReferenciaOtroDocumento As String
    Public Property CodigoDocumentoReferenciaOtroDocumento As String

    Public Property ConceptoDetraccion As String

    Public Property ComprobanteGuia As List(Of ENComprobanteGuia) = New List(Of ENComprobanteGuia)
    Public Property Detraccion As List(Of ENDetraccion) = New List(Of ENDetraccion)

    Public Property ComprobanteImpuestos As List(Of ENComprobanteImpuestos) = New List(Of ENComprobanteImpuestos)
    Public Property ComprobanteDetalle As List(Of ENComprobanteDetalle) = New List(Of ENComprobanteDetalle)
    Public Property DescuentoCargoCabecera As List(Of ENDescuentoCargoCabecera) = New List(Of ENDescuentoCargoCabecera)
    Public Property ComprobanteNotaCreditoDocRef As List(Of ENComprobanteNotaDocRef) = New List(Of ENComprobanteNotaDocRef)
    Public Property ComprobanteOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos) = New List(Of ENComprobantesOtrosDocumentos)

    Public Property ComprobanteMotivosDocumentos As List(Of ENComprobanteMotivoDocumento) = New List(Of ENComprobanteMotivoDocumento)
    Public Property Comprobante_MontosAdicionalesGeneral As List(Of ENComprobanteMontosAdicionales) = New List(Of ENComprobanteMontosAdicionales)
    Public Property ComprobantePropiedadesAdicionales As List(Of ENComprobantePropiedadesAdicionales) = New List(Of ENComprobantePropiedadesAdicionales)

    Public Property ComprobanteMontosAdicionalesObligatorios As List(Of ENComprobanteMontosAdicionalesObligatorios) = New List(Of ENComprobanteMontosAdicionalesObligatorios)
    Public Property ComprobanteMontosAdicionalesOtros As List(Of ENComprobanteMontosAdicionalesOtros) = New List(Of ENComprobanteMontosAdicionalesOtros)
    Public Property ComprobanteMontosAdicionalesPercepcion As List(Of ENComprobanteMontosAdicionalesPercepcion) = New List(Of ENComprobanteMontosAdicionalesPercepcion)
    Public Property ComprobantePropiedadesAdicionalesInvoice As List(Of ENComprobantePropiedadesAdicionalesInvoice) = New List(Of ENComprobantePropiedadesAdicionalesInvoice)

    ''' <summary>
    ''' These DataTables, like every other initialized one here, start with no columns and no rows.
    ''' A consumer that expects a schema must build it or replace the table.
    ''' </summary>
    Public Property dtvehiculos As DataTable = New DataTable
    Public Property dtComprobante As DataTable = New DataTable
    Public Property dtComprobanteDetalle As DataTable = New DataTable

    Public Property dtComprobanteMotivoDocumento As DataTable = New DataTable
    Public Property dtComprobanteMotivoDocumentoSustento As DataTable = New DataTable
    Public Property dtComprobanteDescuentoCargo As DataTable = New DataTable
    Public Property dtComprobanteGuia As DataTable = New DataTable
    Public Property dtComprobanteOtrosDocumentos As DataTable = New DataTable
    Public Property dtComprobanteImpuestos As DataTable = New DataTable

    Public Property dtComprobanteDetalleDescuentoCargo As DataTable = New DataTable
    Public Property dtComprobanteDetalleImpuesto As DataTable = New DataTable

    Public Property dtComprobanteNotaCreditoDocRef As DataTable = New DataTable
    Public Property dtComprobanteNotaCreditoDocRefDetalle As DataTable = New DataTable
    Public Property dtComprobanteNotaCreditoDocRefDetalleDescuentoCargo As DataTable = New DataTable

    Public Property dtComprobanteNotaCreditoDetalleDocRef As DataTable = New DataTable
    Public Property dtComprobanteNotaCreditoDetalleDocRefDetalle As DataTable = New DataTable
    Public Property dtComprobanteNotaCreditoDetalleDocRefDetalleDescuentoCargo As DataTable = New DataTable

    Public Property dtComprobanteDescuentoCargoCabecera As DataTable = New DataTable
    Public Property dtComprobanteDescuentoCargoDetalle As DataTable = New DataTable
    Public Property dtComprobanteMontosAdicionales As DataTable = New DataTable
    Public Property dtComprobantePropiedadesAdicionales As DataTable = New DataTable


    Public Property dtComprobantePropiedadesAdicionalesInvoice As DataTable = New DataTable


    Public Property dtComprobanteHospedaje As DataTable = New DataTable

    Public Property dtComprobanteDetraccion As DataTable = New DataTable


    ''' <summary>
    ''' Both XML byte arrays start as Nothing. Check them before reading Length.
    ''' </summary>
    Public Property ArchivoXML As Byte()
    Public Property ArchivoXML_No_encriptado As Byte()

    Public Property CodigodeBarras As String
    Public Property ValorHash As String

    Public Property NombreArchivoXML As String

    ''' <summary>
    ''' Both values default to 0 until a caller sets them.
    ''' </summary>
    Public Property NumeroPagina As Integer
    Public Property CantidadRegistros As Integer
    Public Property CodMediosPago As String
    Public Property CorreoElectronico As String
    ''' <summary>
    ''' Hospedaje has no initializer and is Nothing by default, while dtComprobanteHospedaje above
    ''' always starts as an empty table. A Nothing check applies to this property but not to the
    ''' table.
    ''' </summary>
    Public Property Hospedaje As ENHospedaje


    Public Property Anticipo() As List(Of ENAnticipo) = New List(Of ENAnticipo)
    ''' <summary>
    ''' Holds String entries directly, so each item is a separate line of text rather than an entity
    ''' object.
    ''' </summary>
    Public Property Multiglosa() As List(Of String) = New List(Of String)

    Public Property Sucursal() As List(Of ENSucursal) = New List(Of ENSucursal)
    Public Property Prepago() As List(Of ENPrepago) = New List(Of ENPrepago)

    Public Property FondoGarantia() As List(Of ENFondoGarantia) = New List(Of ENFondoGarantia)

    Public Property Texto() As List(Of ENTexto) = New List(Of ENTexto)

    ''' <summary>
    ''' Has no initializer, unlike the lists around it, so ComprobanteRefActivos.Add fails with a
    ''' NullReferenceException until a List is assigned.
    ''' </summary>
    Public Property ComprobanteRefActivos() As List(Of ENComprobanteNotaDocRefActivos)

    Public Property DireccionEntregaBienServicio As List(Of ENDireccionEntregaBienServicio) = New List(Of ENDireccionEntregaBienServicio)

    Public Property TipoPago() As String

    Public Property ComercioExterior As List(Of ENComercioExterior) = New List(Of ENComercioExterior)
    Public Property dtComercioExterior As DataTable = New DataTable
    Public Property dtComercioExteriorDetalle As DataTable = New DataTable
    Public Property Receptor As List(Of ENReceptor) = New List(Of ENReceptor)
    Public Property dtReceptor As DataTable = New DataTable
    Public Property Notificacion As List(Of ENNotificacion) = New List(Of ENNotificacion)
    Public Property dtNotificacion As DataTable = New DataTable
    Public Property AgenteCarga As List(Of ENAgenteCarga) = New List(Of ENAgenteCarga)
    Public Property dtAgenteCarga As DataTable = New DataTable
    Public Property FormaPago As List(Of ENFormaPago) = New List(Of ENFormaPago)
    Public Property dtFormaPago As DataTable = New DataTable
    Public Property dtTerminosFormaPago As DataTable = New DataTable
    Public Property redondeo As List(Of ENRedondeo) = New List(Of ENRedondeo)

    ''' <summary>
    ''' Declared Double, while ImporteTotal and the other header totals above are Decimal.
    ''' </summary>
    Public Property TotalPrepago As Double

    Public Property flagAdjunto As Integer

    Public Property InformacionGuia As ENInformacionGuia
    ''' <summary>
    ''' Proveedor and Comercializacion have no initializers, so they stay Nothing until assigned.
    ''' The same applies to TablaAdjuntos and Fise further down.
    ''' </summary>
    Public Property Proveedor As List(Of ENProveedor)
    Public Property Comercializacion As List(Of ENComercializacion)
    Public Property TipoOperacion As String
    Public Property Integracion As ENIntegracion
    ''' <summary>
    ''' These identifiers are Long, whereas IdComprobante and IdEmpresa above are Integer. Copying a
    ''' Long value into those Integer properties overflows for values above Integer.MaxValue.
    ''' </summary>
    Public Property IdCorreoRecepcion As Long
    Public Property IdComprobanteCabecera As Long
    Public Property IdComp As Long
    Public Property IdTipoOrigen As Long
    Public Property TablaAdjuntos As DataTable

    Public Property TipoCambio As List(Of ENTipoCambio) = New List(Of ENTipoCambio)

    Public Property Vendedor As List(Of ENVendedor) = New List(Of ENVendedor)
    Public Property Consignatario As List(Of ENConsignatario) = New List(Of ENConsignatario)
    Public Property Remitente As List(Of ENRemitente) = New List(Of ENRemitente)
    Public Property IdPuntoVenta As Integer

    ''' <summary>
    ''' These totals are Double, so values such as 0.1 are stored as binary approximations. Summing
    ''' several of them may differ in the last digits from the same sum done in Decimal.
    ''' </summary>
    Public Property MontoIGV As Double
    Public Property MontoISC As Double
    Public Property MontoGratuito As Double
    Public Property MontoExonerado As Double
    Public Property MontoInafecto As Double
    Public Property Grabadas As Double
    Public Property Network As String

    Public Property CorreoTerceros As List(Of ENCorreoTerceros) = New List(Of ENCorreoTerceros)
    Public Property CorreoJsonTercero As String
    Public Property TipoPlantillaCorreo As String
    Public Property CorreoEmisorMascara As String
    Public Property SucursalEmision As String
    Public Property SistemaEmision As String

    Public Property ComprobanteGrilla As List(Of ENComprobanteGrilla) = New List(Of ENComprobanteGrilla)
    ''' <summary>
    ''' Single nested objects like Salud, CamposComerciales and Educacion are not created by this
    ''' class and read as Nothing until assigned.
    ''' </summary>
    Public Property Salud As ENSalud
    Public Property CamposComerciales As ENCamposComerciales
    Public Property ComprobanteGrillaCuenta As List(Of ENComprobanteGrillaCuenta) = New List(Of ENComprobanteGrillaCuenta)
    Public Property Idioma As String

    Public Property GlosaDescuentos As List(Of String) = New List(Of String)

    Public Property Educacion As ENEducacion

    Public Property MontoLetrasAdicional As String

    Public Property NrodePedido As String
    Public Property HoraEmision As String
    ''' <summary>
    ''' Nullable(Of DateTime), so HasValue is False when no date was provided, unlike the plain Date
    ''' properties above.
    ''' </summary>
    Public Property FechaPedido As Nullable(Of DateTime)
    Public Property Supervisor As ENSupervisor
    Public Property OtroConceptoPago As Double
    Public Property EstadoTransmision As String
    Public Property IdcomprobanteCliente As String

    Public Property CasoNegocio As EnCasoNegocio
    Public Property GlosaAgenteRetencion As String
    Public Property AutenticacionCorreo As ENAutenticacionCorreo
    Public Property TotalImpuesto As Double
    Public Property TotalValorVenta As Double
    Public Property TotalPrecioVenta As Double
    Public Property VersionUbl As String
    Public Property DescuentoNoAfecto As Double
    Public Property CargoNoAfecto As Double
    ''' <summary>
    ''' Has no initializer and is Nothing by default, so callers must assign a List before adding
    ''' items.
    ''' </summary>
    Public Property Fise As List(Of ENFise)
    Public Property AgenteVenta As ENAgenteVenta
    Public Property MontosTotales As ENMontosTotales

    ''' <summary>
    ''' These nested objects all start as Nothing, so each one needs a Nothing check or an
    ''' assignment before its members are read.
    ''' </summary>
    Public Property Comprador As ENComprador
    Public Property InformacionAdicional As ENInformacionAdicional
    Public Property Autenticacion As ENAutenticacion
    Public Property OtroInvolucrado As ENOtroInvolucrado
    Public Property Incoterm As ENIncoterm
    Public Property FormaPagoFerroviario As ENFormaPagoFerroviario
End Class

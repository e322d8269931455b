''' <summary>
''' Holds the data of one detail line of a comprobante as plain get/set properties over private
''' fields, with no validation, defaults or arithmetic of its own, so any consistency between
''' amounts, taxes and totals depends on the code that fills it. The five list properties start as
''' empty lists, so callers can Add without a null check, but their getters hand out the live list
''' and their setters accept Nothing. Every other reference-typed property starts as Nothing.
''' Amounts mix Decimal and Double fields, so combining them converts between the two types, and
''' unset Date fields hold Date's default value.
''' </summary>
Public Class ENComprobanteDetalle
#Region "Atributos"
    Private _BultoUnidad As String
    Public Property BultoUnidad() As String
        Get
            Return _BultoUnidad
        End Get
        Set(value As String)
            _BultoUnidad = value
        End Set
    End Property
    Private _Bulto As Double
    Public Property Bulto() As Double
        Get
            Return _Bulto
        End Get
        Set(value As Double)
            _Bulto = value
        End Set
    End Property
    Private _CodigoAlmacenItem As String
    Public Property CodigoAlmacenItem() As String
        Get
            Return _CodigoAlmacenItem
        End Get
        Set(value As String)
            _CodigoAlmacenItem = value
        End Set
    End Property
    Private _GuiaRemision As String
    Public Property GuiaRemision() As String
        Get
            Return _GuiaRemision
        End Get
        Set(value As String)
            _GuiaRemision = value
        End Set
    End Property
    Private _OrdenProduccion As String
    Public Property OrdenProduccion() As String
        Get
            Return _OrdenProduccion
        End Get
        Set(value As String)
            _OrdenProduccion = value
        End Set
    End Property
    Private _Estilo As String
    Public Property Estilo() As String
        Get
            Return _Estilo
        End Get
        Set(value As String)
            _Estilo = value
        End Set
    End Property
    Private _Color As String
    Public Property Color() As String
        Get
            Return _Color
        End Get
        Set(value As String)
            _Color = value
        End Set
    End Property
    Private _Modelo As String
    Public Property Modelo() As String
        Get
            Return _Modelo
        End Get
        Set(value As String)
            _Modelo = value
        End Set
    End Property
    Private _Marca As String
    Public Property Marca() As String
        Get
            Return _Marca
        End Get
        Set(value As String)
            _Marca = value
        End Set
    End Property
    Private _Codigo As String
    Public Property Codigo() As String
        Get
            Return _Codigo
        End Get
        Set(value As String)
            _Codigo = value
        End Set
    End Property
    Private _IdComprobanteDetalle As Integer
    Public Property IdComprobanteDetalle() As Integer
        Get
            Return _IdComprobanteDetalle
        End Get
        Set(value As Integer)
            _IdComprobanteDetalle = value
        End Set
    End Property
    Private _IdComprobante As Integer
    Public Property IdComprobante() As Integer
        Get
            Return _IdComprobante
        End Get
        Set(value As Integer)
            _IdComprobante = value
        End Set
    End Property
    Private _Item As Integer
    Public Property Item() As Integer
        Get
            Return _Item
        End Get
        Set(ByVal value As Integer)
            _Item = value
        End Set
    End Property
    Private _Cantidad As Decimal
    Public Property Cantidad() As Decimal
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Decimal)
            _Cantidad = value
        End Set
    End Property

    Private _Total As Decimal
    Public Property Total() As Decimal
        Get
            Return _Total
        End Get
        Set(ByVal value As Decimal)
            _Total = value
        End Set
    End Property
    Private _MultiDescripcion As List(Of String) = New List(Of String)
    Public Property MultiDescripcion() As List(Of String)
        Get
            Return _MultiDescripcion
        End Get
        Set(value As List(Of String))
            _MultiDescripcion = value
        End Set
    End Property
    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Private _ValorVentaUnitario As Decimal
    Public Property ValorVentaUnitario() As Decimal
        Get
            Return _ValorVentaUnitario
        End Get
        Set(ByVal value As Decimal)
            _ValorVentaUnitario = value
        End Set
    End Property
    Private _UnidadComercial As String
    Public Property UnidadComercial() As String
        Get
            Return _UnidadComercial
        End Get
        Set(ByVal value As String)
            _UnidadComercial = value
        End Set
    End Property
    Private _ValorVentaUnitarioIncIgv As Decimal
    Public Property ValorVentaUnitarioIncIgv() As Decimal
        Get
            Return _ValorVentaUnitarioIncIgv
        End Get
        Set(ByVal value As Decimal)
            _ValorVentaUnitarioIncIgv = value
        End Set
    End Property
    Private _CodigoTipoPrecio As String
    Public Property CodigoTipoPrecio() As String
        Get
            Return _CodigoTipoPrecio
        End Get
        Set(ByVal value As String)
            _CodigoTipoPrecio = value
        End Set
    End Property


    Private _Determinante As String
    Public Property Determinante() As String
        Get
            Return _Determinante
        End Get
        Set(ByVal value As String)
            _Determinante = value
        End Set
    End Property

    Private _ComprobanteDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos) = New List(Of ENComprobanteDetalleImpuestos)
    Public Property ComprobanteDetalleImpuestos() As List(Of ENComprobanteDetalleImpuestos)
        Get
            Return _ComprobanteDetalleImpuestos
        End Get
        Set(ByVal value As List(Of ENComprobanteDetalleImpuestos))
            _ComprobanteDetalleImpuestos = value
        End Set
    End Property

    Private _DescuentoCargoDetalle As List(Of ENDescuentoCargoDetalle) = New List(Of ENDescuentoCargoDetalle)
    Public Property DescuentoCargoDetalle() As List(Of ENDescuentoCargoDetalle)
        Get
            Return _DescuentoCargoDetalle
        End Get
        Set(ByVal value As List(Of ENDescuentoCargoDetalle))
            _DescuentoCargoDetalle = value
        End Set
    End Property

    Private _ComprobanteComercioExteriorDetalle As List(Of ENComercioExteriorDetalle) = New List(Of ENComercioExteriorDetalle)
    Public Property ComprobanteComercioExteriorDetalle() As List(Of ENComercioExteriorDetalle)
        Get
            Return _ComprobanteComercioExteriorDetalle
        End Get
        Set(ByVal value As List(Of ENComercioExteriorDetalle))
            _ComprobanteComercioExteriorDetalle = value
        End Set
    End Property
    Private _Nota As String
    Public Property Nota() As String
        Get
            Return _Nota
        End Get
        Set(ByVal value As String)
            _Nota = value
        End Set
    End Property
    Private _DescuentoIncIgv As Double
    Public Property DescuentoIncIgv() As Double
        Get
            Return _DescuentoIncIgv
        End Get
        Set(ByVal value As Double)
            _DescuentoIncIgv = value
        End Set
    End Property

    Private _PrecioVentaItem As Double
    Public Property PrecioVentaItem() As Double
        Get
            Return _PrecioVentaItem
        End Get
        Set(ByVal value As Double)
            _PrecioVentaItem = value
        End Set
    End Property
    Private _PorcentajeDescuento As Double
    Public Property PorcentajeDescuento() As Double
        Get
            Return _PorcentajeDescuento
        End Get
        Set(ByVal value As Double)
            _PorcentajeDescuento = value
        End Set
    End Property
    Private _PesoNeto As Decimal
    Public Property PesoNeto() As Decimal
        Get
            Return _PesoNeto
        End Get
        Set(ByVal value As Decimal)
            _PesoNeto = value
        End Set
    End Property
    Private _ImporteBrutoItem As Decimal
    Public Property ImporteBrutoItem() As Decimal
        Get
            Return _ImporteBrutoItem
        End Get
        Set(ByVal value As Decimal)
            _ImporteBrutoItem = value
        End Set
    End Property

    Private _NumeroDeterminado As String
    Public Property NumeroDeterminado() As String
        Get
            Return _NumeroDeterminado
        End Get
        Set(ByVal value As String)
            _NumeroDeterminado = value
        End Set
    End Property
    Private _NumReferencia As String
    Public Property NumReferencia() As String
        Get
            Return _NumReferencia
        End Get
        Set(ByVal value As String)
            _NumReferencia = value
        End Set
    End Property
    Private _OrdenFabricacion As String
    Public Property OrdenFabricacion() As String
        Get
            Return _OrdenFabricacion
        End Get
        Set(ByVal value As String)
            _OrdenFabricacion = value
        End Set
    End Property
    Private _OrdenCompraCliente As String
    Public Property OrdenCompraCliente() As String
        Get
            Return _OrdenCompraCliente
        End Get
        Set(ByVal value As String)
            _OrdenCompraCliente = value
        End Set
    End Property
    Private _Lote As String
    Public Property Lote() As String
        Get
            Return _Lote
        End Get
        Set(ByVal value As String)
            _Lote = value
        End Set
    End Property
    Private _DescuentoCargoDetalleIGV As List(Of ENDescuentoCargoDetalleIGV) = New List(Of ENDescuentoCargoDetalleIGV)
    Public Property DescuentoCargoDetalleIGV() As List(Of ENDescuentoCargoDetalleIGV)
        Get
            Return _DescuentoCargoDetalleIGV
        End Get
        Set(value As List(Of ENDescuentoCargoDetalleIGV))
            _DescuentoCargoDetalleIGV = value
        End Set
    End Property

    Private _BaseComision As Decimal
    Public Property BaseComision() As Decimal
        Get
            Return _BaseComision
        End Get
        Set(ByVal value As Decimal)
            _BaseComision = value
        End Set
    End Property

    Private _Costo As Decimal
    Public Property Costo() As Decimal
        Get
            Return _Costo
        End Get
        Set(ByVal value As Decimal)
            _Costo = value
        End Set
    End Property

    Private _Comision As Decimal
    Public Property Comision() As Decimal
        Get
            Return _Comision
        End Get
        Set(ByVal value As Decimal)
            _Comision = value
        End Set
    End Property
    Private _Poliza As String
    Public Property Poliza() As String
        Get
            Return _Poliza
        End Get
        Set(value As String)
            _Poliza = value
        End Set
    End Property
    Private _OrigenDestino As String
    Public Property OrigenDestino() As String
        Get
            Return _OrigenDestino
        End Get
        Set(value As String)
            _OrigenDestino = value
        End Set
    End Property
    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property
    Private _UnidadMedidaEmisor As String
    Public Property UnidadMedidaEmisor() As String
        Get
            Return _UnidadMedidaEmisor
        End Get
        Set(value As String)
            _UnidadMedidaEmisor = value
        End Set
    End Property
    Private _InformacionAdicional As String
    Public Property InformacionAdicional() As String
        Get
            Return _InformacionAdicional
        End Get
        Set(value As String)
            _InformacionAdicional = value
        End Set
    End Property
    Private _FechaCaducidad As Date
    Public Property FechaCaducidad() As Date
        Get
            Return _FechaCaducidad
        End Get
        Set(value As Date)
            _FechaCaducidad = value
        End Set
    End Property
    Private _Sku As String
    Public Property Sku() As String
        Get
            Return _Sku
        End Get
        Set(value As String)
            _Sku = value
        End Set
    End Property
    Private _GlosaLibreDescripcion As String
    Public Property GlosaLibreDescripcion() As String
        Get
            Return _GlosaLibreDescripcion
        End Get
        Set(value As String)
            _GlosaLibreDescripcion = value
        End Set
    End Property
    Private _CodigoProductoSunat As String
    Public Property CodigoProductoSunat() As String
        Get
            Return _CodigoProductoSunat
        End Get
        Set(ByVal value As String)
            _CodigoProductoSunat = value
        End Set
    End Property
    Private _CodigoProductoGS1 As String
    Public Property CodigoProductoGS1() As String
        Get
            Return _CodigoProductoGS1
        End Get
        Set(ByVal value As String)
            _CodigoProductoGS1 = value
        End Set
    End Property
    Private _ImpuestoTotal As Double
    Public Property ImpuestoTotal() As Double
        Get
            Return _ImpuestoTotal
        End Get
        Set(ByVal value As Double)
            _ImpuestoTotal = value
        End Set
    End Property


#End Region

    Private _TransportePasajero As ENTransportePasajero
    Public Property TransportePasajero() As ENTransportePasajero
        Get
            Return _TransportePasajero
        End Get
        Set(ByVal value As ENTransportePasajero)
            _TransportePasajero = value
        End Set
    End Property

    Private _InformacionAdicionalDetalle As ENInformacionAdicionalDetalle
    Public Property InformacionAdicionalDetalle() As ENInformacionAdicionalDetalle
        Get
            Return _InformacionAdicionalDetalle
        End Get
        Set(ByVal value As ENInformacionAdicionalDetalle)
            _InformacionAdicionalDetalle = value
        End Set
    End Property

    Private _HidrobiologicoItem As ENHidrobiologicosItem
    Public Property HidrobiologicoItem() As ENHidrobiologicosItem
        Get
            Return _HidrobiologicoItem
        End Get
        Set(ByVal value As ENHidrobiologicosItem)
            _HidrobiologicoItem = value
        End Set
    End Property
    Private _DetraccionCarga As ENDetraccionCarga
    Public Property DetraccionCarga() As ENDetraccionCarga
        Get
            Return _DetraccionCarga
        End Get
        Set(value As ENDetraccionCarga)
            _DetraccionCarga = value
        End Set
    End Property
    Private _DetraccionTramos As ENDetraccionTramos
    Public Property DetraccionTramos() As ENDetraccionTramos
        Get
            Return _DetraccionTramos
        End Get
        Set(value As ENDetraccionTramos)
            _DetraccionTramos = value
        End Set
    End Property
    Private _DetraccionVehiculo As ENDetraccionVehiculo
    Public Property DetraccionVehiculo() As ENDetraccionVehiculo
        Get
            Return _DetraccionVehiculo
        End Get
        Set(value As ENDetraccionVehiculo)
            _DetraccionVehiculo = value
        End Set
    End Property
    Private _HospedajeDetalle As ENHospedajeDetalle
    Public Property HospedajeDetalle() As ENHospedajeDetalle
        Get
            Return _HospedajeDetalle
        End Get
        Set(value As ENHospedajeDetalle)
            _HospedajeDetalle = value
        End Set
    End Property
    Private _Turismo As ENTurismo
    Public Property Turismo() As ENTurismo
        Get
            Return _Turismo
        End Get
        Set(value As ENTurismo)
            _Turismo = value
        End Set
    End Property
    Private _VentasSectorPublico As ENVentasSectorPublico
    Public Property VentasSectorPublico() As ENVentasSectorPublico
        Get
            Return _VentasSectorPublico
        End Get
        Set(value As ENVentasSectorPublico)
            _VentasSectorPublico = value
        End Set
    End Property
    Private _GastosHipotecario As ENGastosHipotecario
    Public Property GastosHipotecario() As ENGastosHipotecario
        Get
            Return _GastosHipotecario
        End Get
        Set(value As ENGastosHipotecario)
            _GastosHipotecario = value
        End Set
    End Property
    Private _CartaPorteAereoItem As ENCartaPorteAereoItem
    Public Property CartaPorteAereoItem() As ENCartaPorteAereoItem
        Get
            Return _CartaPorteAereoItem
        End Get
        Set(value As ENCartaPorteAereoItem)
            _CartaPorteAereoItem = value
        End Set
    End Property
    Private _PasajeroItem As ENPasajeroItem
    Public Property PasajeroItem() As ENPasajeroItem
        Get
            Return _PasajeroItem
        End Get
        Set(value As ENPasajeroItem)
            _PasajeroItem = value
        End Set
    End Property
    Private _RegaliaPetrolera As ENRegaliaPetrolera
    Public Property RegaliaPetrolera() As ENRegaliaPetrolera
        Get
            Return _RegaliaPetrolera
        End Get
        Set(value As ENRegaliaPetrolera)
            _RegaliaPetrolera = value
        End Set
    End Property

    Private _EstructuraGTIN As String
    Public Property EstructuraGTIN As String
        Get
            Return _EstructuraGTIN
        End Get
        Set(value As String)
            _EstructuraGTIN = value
        End Set
    End Property

    Private _DetraccioDetalle As ENDetraccioDetalle
    Public Property DetraccioDetalle As ENDetraccioDetalle
        Get
            Return _DetraccioDetalle
        End Get
        Set(value As ENDetraccioDetalle)
            _DetraccioDetalle = value
        End Set
    End Property
    Private _VehiculoItem As ENVehiculoItem
    Public Property VehiculoItem As ENVehiculoItem
        Get
            Return _VehiculoItem
        End Get
        Set(value As ENVehiculoItem)
            _VehiculoItem = value
        End Set
    End Property
End Class

''' <summary>
''' Holds shipping, customs and freight data for a foreign-trade record as public auto-implemented
''' properties, with no validation, computed values or behaviour. Callers fill the properties in any
''' order and read them back unchanged. Only the two list properties get an initial value; every
''' other property starts at its type's default.
''' </summary>
Public Class ENComercioExterior

    Public Property Linea As String
    Public Property Viaje As String
    Public Property Consignatario As String
    Public Property Volumen As Double
    Public Property VolumenUnidad As String
    Public Property RepresentanteAgente As String
    Public Property AgenciaAduana As String
    Public Property AgAduana As String
    Public Property TipoCarga As String
    Public Property Dias As String
    Public Property Manifiesto As String
    Public Property Sunad As String
    Public Property Poliza As String
    Public Property CodigoGuia As String
    ''' <summary>
    ''' An unassigned Date property holds Date.MinValue (midnight on 1 January of year 1), so code
    ''' that needs to know whether a date was set has to compare against that value.
    ''' </summary>
    Public Property Fecha As Date
    Public Property Lote As String
    Public Property Aerolinea As String
    Public Property IncotermBase As String

    ''' <summary>
    ''' Initialised inline, so a new instance starts with an empty list rather than Nothing; the
    ''' public setter still lets a caller replace it, including with Nothing.
    ''' </summary>
    Public Property DescripcionMercaderia As List(Of String) = New List(Of String)


    Public Property FechaExportacion As Date


    Public Property IncotermDetalle As String
    Public Property CondicionCartaFianza As String
    Public Property NumeroCartaFianza As String
    Public Property TipoEmbarque As String
    Public Property CantidadUnidad As String
    ''' <summary>
    ''' Sizes and volume are Double while the weights are Decimal; VB widens Decimal to Double, so
    ''' arithmetic mixing them yields a Double.
    ''' </summary>
    Public Property TamanhoMercaderia As Double
    Public Property TamanhoMercaderiaUnidad As String
    Public Property PackingList As String
    Public Property ManejoCarga As Double
    ''' <summary>
    ''' Integer counts default to 0, which cannot be told apart from an explicit zero.
    ''' </summary>
    Public Property paleta As Integer
    Public Property bobina As Integer
    Public Property cantidad As Double
    Public Property Proforma As String
    Public Property Operador As String
    Public Property Incoterm As String
    Public Property BancoIntermediador As String
    Public Property CondicionVenta As String
    Public Property Asegurador As String
    Public Property PuertoDesembarque As String
    Public Property PuertoEmbarque As String
    Public Property Embarcacion As String
    Public Property IdComercioExterior As Integer

    Public Property PesoBrutoUnidad As String
    ''' <summary>
    ''' The unit is kept as free text in PesoBrutoUnidad, and nothing checks that it matches this
    ''' amount.
    ''' </summary>
    Public Property PesoBruto As Decimal
    Public Property NumeroConfirmacion As String
    Public Property Marcas As String

    Public Property Flete As Decimal
    Public Property Seguro As Decimal
    Public Property ReferenciaExportacion As String

    Public Property CodigoPuertoEmbarque As String
    Public Property CodigoPuertoDesembarque As String
    Public Property PesoNetoUnidad As String
    Public Property PesoNeto As Decimal
    Public Property Indicador As String
    Public Property Carrier As String
    Public Property NumeroBL As String
    Public Property FechaEmbarque As Date
    Public Property Operacion As String
    Public Property Partida As Date
    Public Property Llegada As Date
    Public Property Eslora As Double
    Public Property InicioEmbarque As Date
    Public Property TerminoDesembarqueNave As Date
    ''' <summary>
    ''' Declared as String, so any text is accepted here.
    ''' </summary>
    Public Property ToneladaRegistroBruto As String
    Public Property CodigoViaje As String
    Public Property EstimadoTiempoArribo As Date
    Public Property BKNG As String

    ''' <summary>
    ''' Same inline initialisation as the string list; items keep the order in which they are added.
    ''' </summary>
    Public Property Concepto As List(Of ENConcepto) = New List(Of ENConcepto)

    Public Property GastosDespacho As Double
    Public Property GastosDestino As Double
    Public Property GuiaMAWB As String
    Public Property GuiaHAWB As String
    Public Property FacturaComercial As String
    Public Property Nave As String
    ''' <summary>
    ''' FOB and CIF are Double while Flete and Seguro are Decimal.
    ''' </summary>
    Public Property FOB As Double
    Public Property CIF As Double
    Public Property NumeroOrdenAduana As String

    Public Property MawbMbl As String
    Public Property HawbHbl As String

    Public Property FechaServicio As Date
    Public Property LineaAerolinea As String
    Public Property NumeroBooking As String
    Public Property Contenedor As String
    Public Property ValorReferencial As String

    Public Property DUA As String

    Public Property Bultos As String

    Public Property Regimen As String

End Class

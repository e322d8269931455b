' Holds data-only classes that carry requests and answers for receipt (comprobante) operations:
' confirming receipts, confirming summary responses, requesting a receipt's hash and barcode, and
' querying receipt state. Most groups pair a request class with a response class. The request
' class inherits ENSeguridad and adds an issuer RUC plus a list or a count. The response class
' carries a result code, a description and a list of per-item records. Apart from the
' String-to-Integer conversions behind some Numero properties, the only logic is in constructors
' that pre-create nested state objects. Serie, número and tipo de comprobante identify a receipt
' throughout, though número is Integer in some classes and String in others.
#Region "Metodo de confirmacion de comprobante"
''' <summary>
''' One receipt entry in a confirmation request, identified by type, series and number. Otorgado,
''' Leido and Rechazo are three independent Boolean flags, and nothing here stops more than one of
''' them being True at once.
''' </summary>
Public Class ENListaConfirmacionComprobante
    Private _TipoComprobante As String
    Private _Serie As String
    ''' <summary>
    ''' _Numero is a String even though the Numero property is Integer. Each set turns the Integer
    ''' into decimal text, so 42 is stored as "42", and each get parses it back. Before any set the
    ''' field is Nothing, which converts to 0.
    ''' </summary>
    Private _Numero As String
    ''' <summary>
    ''' This id is a Long, while ENListaEstadoComprobante.IdComprobanteEmisor is an Integer.
    ''' Converting a value above 2,147,483,647 from this field into that property throws
    ''' OverflowException.
    ''' </summary>
    Private _IdComprobanteEmisor As Long
    Private _Otorgado As Boolean
    Private _Leido As Boolean
    Private _Rechazo As Boolean

    Public Property TipoComprobante() As String
        Get
            Return Me._TipoComprobante
        End Get

        Set(value As String)
            Me._TipoComprobante = value
        End Set
    End Property

    Public Property Serie() As String
        Get
            Return Me._Serie
        End Get

        Set(value As String)
            Me._Serie = value
        End Set
    End Property

    Public Property Numero() As Integer
        Get
            Return Me._Numero
        End Get

        Set(value As Integer)
            Me._Numero = value
        End Set
    End Property

    Public Property IdComprobanteEmisor() As Long
        Get
            Return Me._IdComprobanteEmisor
        End Get

        Set(value As Long)
            Me._IdComprobanteEmisor = value
        End Set
    End Property

    Public Property Otorgado() As Boolean
        Get
            Return Me._Otorgado
        End Get

        Set(value As Boolean)
            Me._Otorgado = value
        End Set
    End Property

    Public Property Leido() As Boolean
        Get
            Return Me._Leido
        End Get

        Set(value As Boolean)
            Me._Leido = value
        End Set
    End Property

    Public Property Rechazo() As Boolean
        Get
            Return Me._Rechazo
        End Get

        Set(value As Boolean)
            Me._Rechazo = value
        End Set
    End Property
End Class

''' <summary>
''' Request for confirming receipts: it inherits ENSeguridad's members and adds the company RUC and
''' the entries to confirm. ListaConfirmacionComprobante starts as Nothing, so a caller must assign
''' a list before adding entries.
''' </summary>
Public Class ENPeticionConfirmacion
    Inherits ENSeguridad

#Region "Atributos"
    Public Property RucEmpresa As String
    Public Property ListaConfirmacionComprobante As List(Of ENListaConfirmacionComprobante)
#End Region
End Class

''' <summary>
''' Answer to a confirmation request. Respuesta is a single Boolean for the whole batch and
''' Descripcion is free text. Unlike the result classes in the namespaces below, it has no per-item
''' error list.
''' </summary>
Public Class ENRespuestaConfirmacion
    Private _Respuesta As Boolean
    Private _Descripcion As String

    Public Property Respuesta() As Boolean
        Get
            Return Me._Respuesta
        End Get
        Set(value As Boolean)
            Me._Respuesta = value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(value As String)
            Me._Descripcion = value
        End Set
    End Property
End Class
#End Region

Namespace ConfirmarRespuestaComprobante

    ''' <summary>
    ''' Identifies one receipt inside ENSConfirmarRespuestaComprobante.DetalleComprobante. Here
    ''' Numero is backed by a real Integer field, so no text conversion takes place.
    ''' </summary>
    Public Class ENDetalleComprobante
        Private _serie As String
        Private _numero As Integer
        Private _tipoComprobante As String

        Public Property Serie() As String
            Get
                Return Me._serie
            End Get
            Set(ByVal value As String)
                Me._serie = value
            End Set
        End Property

        Public Property Numero() As Integer
            Get
                Return Me._numero

            End Get
            Set(ByVal value As Integer)
                Me._numero = value
            End Set
        End Property

        Public Property TipoComprobante() As String
            Get
                Return Me._tipoComprobante
            End Get
            Set(ByVal value As String)
                Me._tipoComprobante = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Repeats the three identifying values of ENDetalleComprobante and adds DescripcionError. A
    ''' caller can therefore pair each error entry with the receipt it sent by comparing Serie,
    ''' Numero and TipoComprobante.
    ''' </summary>
    Public Class ENDetalleComprobanteError
        Private _serie As String
        Private _numero As Integer
        Private _tipoComprobante As String
        Private _descripcionError As String

        Public Property Serie() As String
            Get
                Return Me._serie
            End Get
            Set(ByVal value As String)
                Me._serie = value
            End Set
        End Property

        Public Property Numero() As Integer
            Get
                Return Me._numero

            End Get
            Set(ByVal value As Integer)
                Me._numero = value
            End Set
        End Property

        Public Property TipoComprobante() As String
            Get
                Return Me._tipoComprobante
            End Get
            Set(ByVal value As String)
                Me._tipoComprobante = value
            End Set
        End Property

        Public Property DescripcionError() As String
            Get
                Return Me._descripcionError
            End Get
            Set(ByVal value As String)
                Me._descripcionError = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Result of a receipt confirmation: CodigoResultado and Descripcion describe the whole call.
    ''' DetalleRespuestaError holds ENDetalleComprobanteError entries and is Nothing until assigned,
    ''' so readers must check it before iterating.
    ''' </summary>
    Public Class ENRConfirmarRespuestaComprobante
        Private _codigoResultado As Integer
        Private _descripcion As String
        Private _detalleRespuestaError As List(Of ENDetalleComprobanteError)

        Public Property CodigoResultado() As Integer
            Get
                Return Me._codigoResultado
            End Get
            Set(ByVal value As Integer)
                Me._codigoResultado = value
            End Set
        End Property

        Public Property Descripcion() As String
            Get
                Return Me._descripcion
            End Get
            Set(ByVal value As String)
                Me._descripcion = value
            End Set
        End Property

        Public Property DetalleRespuestaError() As List(Of ENDetalleComprobanteError)
            Get
                Return Me._detalleRespuestaError
            End Get
            Set(ByVal value As List(Of ENDetalleComprobanteError))
                Me._detalleRespuestaError = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Request for confirming receipt responses. RucEmisor and the DetalleComprobante list both
    ''' start as Nothing, and the list must be created before items are added.
    ''' </summary>
    Public Class ENSConfirmarRespuestaComprobante
        Inherits ENSeguridad

#Region "Atributos"
        Public Property RucEmisor As String
        Public Property DetalleComprobante As List(Of ENDetalleComprobante)
#End Region
    End Class
End Namespace

Namespace ConfirmarRespuestaResumen

    ''' <summary>
    ''' Identifies one summary by NombreResumen, TipoResumen and IdResumenCliente;
    ''' ENSConfirmarRespuestaResumen.DetalleResumen holds these entries.
    ''' </summary>
    Public Class ENDetalleResumen
        Private _nombreResumen As String
        Private _tipoResumen As String
        Private _idResumenCliente As Integer

        Public Property NombreResumen() As String
            Get
                Return Me._nombreResumen
            End Get
            Set(ByVal value As String)
                Me._nombreResumen = value
            End Set
        End Property
        Public Property TipoResumen() As String
            Get
                Return Me._tipoResumen
            End Get
            Set(ByVal value As String)
                Me._tipoResumen = value
            End Set
        End Property
        Public Property IdResumenCliente() As Integer
            Get
                Return Me._idResumenCliente
            End Get
            Set(ByVal value As Integer)
                Me._idResumenCliente = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries the same three identifying values as ENDetalleResumen plus DescripcionError, so each
    ''' error entry can be paired with the summary it refers to by comparing those values.
    ''' </summary>
    Public Class ENDetalleResumenError
        Private _nombreResumen As String
        Private _idResumenCliente As Integer
        Private _tipoResumen As String
        Private _descripcionError As String

        Public Property NombreResumen() As String
            Get
                Return Me._nombreResumen
            End Get
            Set(ByVal value As String)
                Me._nombreResumen = value
            End Set
        End Property
        Public Property IdResumenCliente() As Integer
            Get
                Return Me._idResumenCliente
            End Get
            Set(ByVal value As Integer)
                Me._idResumenCliente = value
            End Set
        End Property
        Public Property TipoResumen() As String
            Get
                Return Me._tipoResumen
            End Get
            Set(ByVal value As String)
                Me._tipoResumen = value
            End Set
        End Property
        Public Property DescripcionError() As String
            Get
                Return Me._descripcionError
            End Get
            Set(ByVal value As String)
                Me._descripcionError = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Result of a summary confirmation, laid out like ENRConfirmarRespuestaComprobante but holding
    ''' ENDetalleResumenError items. DetalleRespuestaError is Nothing until set.
    ''' </summary>
    Public Class ENRConfirmarRespuestaResumen
        Private _codigoResultado As Integer
        Private _descripcion As String
        Private _detalleRespuestaError As List(Of ENDetalleResumenError)

        Public Property CodigoResultado() As Integer
            Get
                Return Me._codigoResultado
            End Get
            Set(ByVal value As Integer)
                Me._codigoResultado = value
            End Set
        End Property
        Public Property Descripcion() As String
            Get
                Return Me._descripcion
            End Get
            Set(ByVal value As String)
                Me._descripcion = value
            End Set
        End Property
        Public Property DetalleRespuestaError() As List(Of ENDetalleResumenError)
            Get
                Return Me._detalleRespuestaError
            End Get
            Set(ByVal value As List(Of ENDetalleResumenError))
                Me._detalleRespuestaError = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Request for confirming summary responses. It inherits ENSeguridad and adds RucEmisor and the
    ''' DetalleResumen list, which starts as Nothing.
    ''' </summary>
    Public Class ENSConfirmarRespuestaResumen
        Inherits ENSeguridad

#Region "Atributos"
        Public Property RucEmisor As String
        Public Property DetalleResumen As List(Of ENDetalleResumen)
#End Region
    End Class
End Namespace

#Region "Clases para el envio del protocolo de Respuesta (Servicio que se cancelo)"
''' <summary>
''' Request for a receipt's codes. Here CodigoBarra and CodigoHash are Boolean flags, while
''' ENRespuestaCodigos carries the actual values under the same names as Byte() and String. The
''' receipt is identified by RucEmisor, TipoComprobante, serie and numero, all as text.
''' </summary>
Public Class ENPeticionInformacionComprobante
    Inherits ENSeguridad
    Public Property CodigoBarra As Boolean
    Public Property CodigoHash As Boolean
    ''' <summary>
    ''' VB name lookup ignores case, so lower-case numero and serie work the same as in other
    ''' classes. Serializers that use member names will still emit them exactly as written here.
    ''' </summary>
    Public Property numero As String
    Public Property serie As String
    Public Property TipoComprobante As String
    Public Property RucEmisor As String
End Class

''' <summary>
''' Pairs one hash string with one barcode held as raw bytes.
''' </summary>
Public Class ENRespuestaCodigos
    Private _CodigoHash As String
    Private _CodigoBarra As Byte()

    ''' <summary>
    ''' The getter returns the stored array itself and the setter keeps the caller's array. Changing
    ''' that array's bytes afterwards therefore changes what this object holds.
    ''' </summary>
    Public Property Codigobarra As Byte()
        Get
            Return Me._CodigoBarra
        End Get
        Set(value As Byte())
            Me._CodigoBarra = value
        End Set
    End Property
    Public Property CodigoHash() As String
        Get
            Return Me._CodigoHash
        End Get
        Set(value As String)
            Me._CodigoHash = value
        End Set
    End Property
End Class

''' <summary>
''' Result of the code request. codigorespuesta and descripcionrespuesta are stored in _codigo_error
''' and _descripcion_error. The code is a String, unlike the Integer codes elsewhere, so comparisons
''' are textual: "0" and "00" are not equal. The respuesta list starts as Nothing.
''' </summary>
Public Class ENRespuestaInformacionComprobante
    Private _codigo_error As String
    Private _descripcion_error As String
    Private _respuesta As List(Of ENRespuestaCodigos)

    ''' <summary>
    ''' Codigo del resultado de la petición.  0(cero) para pet. correctas. Caso contrario una breve descripción del problema
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property codigorespuesta() As String
        Get
            Return Me._codigo_error
        End Get
        Set(value As String)
            Me._codigo_error = value
        End Set
    End Property

    ''' <summary>
    ''' Opcional, al menos que cod_resultado sea != 0
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>Opcional, al menos que cod_resultado sea != 0</remarks>
    Public Property descripcionrespuesta() As String
        Get
            Return Me._descripcion_error
        End Get
        Set(value As String)
            Me._descripcion_error = value
        End Set
    End Property

    ''' <summary>
    ''' Lista de códigos (hash y código de barra) del comprobante
    ''' </summary>
    ''' <value>List(Of ENRespuestaCodigos)</value>
    ''' <returns>List(Of ENRespuestaCodigos)</returns>
    Public Property respuesta() As List(Of ENRespuestaCodigos)
        Get
            Return Me._respuesta
        End Get
        Set(value As List(Of ENRespuestaCodigos))
            Me._respuesta = value
        End Set
    End Property
End Class
#End Region

#Region "Consultar Estado"
''' <summary>
''' Query for one receipt's state. All four identifying fields are strings, so nothing is converted
''' when the request is built.
''' </summary>
Public Class ENConsultaComprobante
    Inherits ENSeguridad
    Public Property Ruc As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String

End Class

''' <summary>
''' Full state answer for one receipt. It groups the receipt's own state (EstadoCE), a SUNAT state
''' and a transmission state under one Codigo and Mensaje.
''' </summary>
Public Class ENRespuestaDetalleEstadoComprobante

    Public Property Codigo() As Integer

    Public Property Mensaje() As String

    Public Property EstadoCE() As ENEstadoCE

    Public Property EstadoSUNAT As ENEstadoSUNAT

    Public Property EstadoTransmision As ENEstadoTransmision

    ''' <summary>
    ''' Pre-creates the three nested objects so a caller can set, for example,
    ''' EstadoCE.Otorgado.Activo without null checks. ENEstadoCE's own constructor in turn creates
    ''' its ENOtorgado, ENLeido and ENRechazo.
    ''' </summary>
    Public Sub New()
        EstadoCE = New ENEstadoCE()
        EstadoSUNAT = New ENEstadoSUNAT()
        EstadoTransmision = New ENEstadoTransmision()
    End Sub

    ''' <summary>
    ''' This code-and-message constructor does not call the parameterless one. EstadoCE, EstadoSUNAT
    ''' and EstadoTransmision therefore stay Nothing, and reading through them throws
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New(codigo As Integer, mensaje As String)
        Me.Codigo = codigo
        Me.Mensaje = mensaje
    End Sub
End Class

''' <summary>
''' Holds the otorgado, leído and rechazo states as objects, each with an Activo flag and a nullable
''' date; ENRechazo also has a reason. ENListaConfirmacionComprobante keeps the same three as plain
''' Booleans.
''' </summary>
Public Class ENEstadoCE
    Public Property Otorgado() As ENOtorgado

    Public Property Leido() As ENLeido

    Public Property Rechazo() As ENRechazo

    Public Sub New()
        Otorgado = New ENOtorgado()
        Leido = New ENLeido()
        Rechazo = New ENRechazo()
    End Sub
End Class

Public Class ENEstadoSUNAT
    Public Property EstadoSUNAT() As String
    ''' <summary>
    ''' FechaEstado is Date?, so an unset date reports HasValue False rather than holding
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property FechaEstado() As Date?
    Public Property MensajeEstado() As String
End Class

''' <summary>
''' Describes the transmission side. CodigoComunicado and MotivoBaja are plain strings that are
''' Nothing unless assigned, and FechaEstado is nullable as in ENEstadoSUNAT.
''' </summary>
Public Class ENEstadoTransmision
    Public Property EstadoTransmision() As String
    Public Property FechaEstado() As Date?
    Public Property CodigoComunicado() As String
    Public Property MotivoBaja() As String
End Class

''' <summary>
''' Wraps a DataTable of ids. The table is kept by reference, so rows added through Ids after
''' assignment are seen by every holder of the same table.
''' </summary>
Public Class ENIds
    Private _Ids As DataTable

    Public Property Ids() As DataTable
        Get
            Return Me._Ids
        End Get
        Set(value As DataTable)
            Me._Ids = value
        End Set
    End Property
End Class

''' <summary>
''' The explicit empty constructor behaves like the implicit one: Activo starts False and FechaLeido
''' starts with no value.
''' </summary>
Public Class ENLeido
    Public Property Activo() As Boolean
    Public Property FechaLeido() As Date?
    Public Sub New()

    End Sub
End Class

''' <summary>
''' Lista serie numeros y respuestas de comprobantes
''' </summary>
''' <remarks>Lista serie numeros y respuestas de comprobantes</remarks>
Public Class ENListaEstadoComprobante

    ''' <summary>
    ''' One per-receipt entry in a state response. Unlike ENListaConfirmacionComprobante, its
    ''' Otorgado, Leido and Rechazo are objects that this class never creates, so they are Nothing
    ''' until a caller assigns them.
    ''' </summary>
    Private _TipoComprobante As String

    Public Property TipoComprobante() As String
        Get
            Return Me._TipoComprobante
        End Get
        Set(value As String)
            Me._TipoComprobante = value
        End Set
    End Property

    Private _Serie As String

    Public Property Serie() As String
        Get
            Return Me._Serie
        End Get
        Set(value As String)
            Me._Serie = value
        End Set
    End Property

    ''' <summary>
    ''' As in ENListaConfirmacionComprobante, the number is kept as text behind an Integer property.
    ''' Setting 7 stores "7", reading converts it back, and an unset field reads as 0.
    ''' </summary>
    Private _Numero As String

    Public Property Numero() As Integer
        Get
            Return Me._Numero
        End Get
        Set(value As Integer)
            Me._Numero = value
        End Set
    End Property

    Private _IdComprobanteEmisor As Integer

    ''' <summary>
    ''' Identificado unico del comprobante electrónico EMISOR
    ''' </summary>
    ''' <value>int</value>
    ''' <returns>int</returns>
    ''' <remarks>Como referencia este valor puede ser usado para la consulta de otros servicios</remarks>
    Public Property IdComprobanteEmisor() As Integer
        Get
            Return Me._IdComprobanteEmisor
        End Get
        Set(value As Integer)
            Me._IdComprobanteEmisor = value
        End Set
    End Property

    Private _Otorgado As ENOtorgado

    Public Property Otorgado() As ENOtorgado
        Get
            Return Me._Otorgado
        End Get
        Set(value As ENOtorgado)
            Me._Otorgado = value
        End Set
    End Property

    Private _Leido As ENLeido

    Public Property Leido() As ENLeido
        Get
            Return Me._Leido
        End Get
        Set(value As ENLeido)
            Me._Leido = value
        End Set
    End Property

    Private _Rechazo As ENRechazo

    Public Property Rechazo() As ENRechazo
        Get
            Return Me._Rechazo
        End Get
        Set(value As ENRechazo)
            Me._Rechazo = value
        End Set
    End Property
End Class

''' <summary>
''' Entidad de Otorgado
''' </summary>
Public Class ENOtorgado
    ''' <summary>
    ''' There is no constructor, so Activo stays False and FechaOtorgado has no value until set.
    ''' </summary>
    Public Property Activo() As Boolean

    Public Property FechaOtorgado() As Date?
End Class

''' <summary>
''' Request for receipt states. Instead of listing receipts, it sends RucEmpresa and a count;
''' CantidadComprobantes is 0 if never set.
''' </summary>
Public Class ENPeticionEstadoComprobante
    Inherits ENSeguridad

#Region "Atributos"
    Public Property RucEmpresa As String
    Public Property CantidadComprobantes As Integer
#End Region
End Class
''' <summary>
''' Besides Activo and a nullable FechaRechazo, it keeps MotivoRechazo as text. All three keep their
''' defaults (False, no value, Nothing) until set.
''' </summary>
Public Class ENRechazo
    Private _Activo As Boolean

    Public Property Activo() As Boolean
        Get
            Return Me._Activo
        End Get
        Set(value As Boolean)
            Me._Activo = value
        End Set
    End Property

    Private _FechaRechazo As Date?

    Public Property FechaRechazo() As Date?
        Get
            Return Me._FechaRechazo
        End Get
        Set(value As Date?)
            Me._FechaRechazo = value
        End Set
    End Property

    Private _MotivoRechazo As String

    Public Property MotivoRechazo() As String
        Get
            Return Me._MotivoRechazo
        End Get
        Set(value As String)
            Me._MotivoRechazo = value
        End Set
    End Property
End Class

''' <summary>
''' Batch state response. Respuesta is an Integer code, unlike the Boolean Respuesta in
''' ENRespuestaConfirmacion, so it must be compared as a number. ListaEstadoComprobante is Nothing
''' until assigned.
''' </summary>
Public Class ENRespuestaEstadoComprobante
    Private _Respuesta As Integer

    ''' <summary>
    '''     Codigo del resultado de la petición.  0(cero) para pet. correctas.
    ''' </summary>
    ''' <value>int</value>
    ''' <returns>int</returns>
    ''' <remarks>Codigo del resultado de la petición.  0(cero) para pet. correctas.</remarks>
    Public Property Respuesta() As Integer
        Get
            Return Me._Respuesta
        End Get
        Set(value As Integer)
            Me._Respuesta = value
        End Set
    End Property

    Private _Descripcion As String

    ''' <summary>
    '''     Opcional, al menos que cod_resultado sea != 0
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>Opcional, al menos que cod_resultado sea != 0</remarks>
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(value As String)
            Me._Descripcion = value
        End Set
    End Property

    Private _ListaEstadoComprobante As List(Of ENListaEstadoComprobante)

    ''' <summary>
    '''     Lista de serie, número, id, respuesta y descripción del comprobante
    ''' </summary>
    ''' <value>List(Of ENListaEstadoComprobante)</value>
    ''' <returns>List(Of ENListaEstadoComprobante)</returns>
    ''' <remarks>Lista de serie, número, id, respuesta y descripción del comprobante</remarks>
    Public Property ListaEstadoComprobante() As List(Of ENListaEstadoComprobante)
        Get
            Return Me._ListaEstadoComprobante
        End Get
        Set(value As List(Of ENListaEstadoComprobante))
            Me._ListaEstadoComprobante = value
        End Set
    End Property
End Class
#End Region

Namespace ConsultarRespuestaComprobante
    ''' <summary>
    ''' One receipt's answer in a consulted-responses result. Numero and IdComprobanteCliente are
    ''' text, and DetalleRespuesta is a list of strings that starts as Nothing.
    ''' </summary>
    Public Class ENComprobanteRespuesta
        Private _tipoComprobante As String
        Private _serie As String
        Private _numero As String
        Private _idComprobanteCliente As String
        Private _codigoRespuesta As Integer
        Private _descripcionRespuesta As String
        Private _fechaRespuesta As DateTime
        Private _detalleRespuesta As List(Of String)

        Public Property TipoComprobante() As String
            Get
                Return Me._tipoComprobante
            End Get
            Set(ByVal value As String)
                Me._tipoComprobante = value
            End Set
        End Property

        Public Property Serie() As String
            Get
                Return Me._serie
            End Get
            Set(ByVal value As String)
                Me._serie = value
            End Set
        End Property
        ''' <summary>
        ''' String here, while ENDetalleComprobante.Numero is Integer. Converting "00015" to Integer
        ''' gives 15, and converting 15 back gives "15", so leading zeros are lost in a round trip.
        ''' </summary>
        Public Property Numero() As String
            Get
                Return Me._numero
            End Get
            Set(ByVal value As String)
                Me._numero = value
            End Set
        End Property

        Public Property IdComprobanteCliente() As String
            Get
                Return Me._idComprobanteCliente
            End Get
            Set(ByVal value As String)
                Me._idComprobanteCliente = value
            End Set
        End Property

        Public Property CodigoRespuesta() As Integer
            Get
                Return Me._codigoRespuesta
            End Get
            Set(ByVal value As Integer)
                Me._codigoRespuesta = value
            End Set
        End Property

        Public Property DescripcionRespuesta() As String
            Get
                Return Me._descripcionRespuesta
            End Get
            Set(ByVal value As String)
                Me._descripcionRespuesta = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the Date? fields elsewhere, this cannot hold "no date". An unset value reads as
        ''' DateTime.MinValue, so callers that need to detect absence must compare against it.
        ''' </summary>
        Public Property FechaRespuesta() As DateTime
            Get
                Return Me._fechaRespuesta
            End Get
            Set(ByVal value As DateTime)
                Me._fechaRespuesta = value
            End Set
        End Property

        Public Property DetalleRespuesta() As List(Of String)
            Get
                Return Me._detalleRespuesta
            End Get
            Set(ByVal value As List(Of String))
                Me._detalleRespuesta = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Result of consulting receipt responses. CodigoResultado and Descripcion cover the whole
    ''' call, and ComprobanteRespuesta is Nothing until a list is assigned.
    ''' </summary>
    Public Class ENRConsultarRespuestaComprobante
        Private _codigoResultado As Integer
        Private _descripcion As String
        Private _comprobanteRespuesta As List(Of ENComprobanteRespuesta)
        Public Property CodigoResultado() As Integer
            Get
                Return Me._codigoResultado
            End Get
            Set(ByVal value As Integer)
                Me._codigoResultado = value
            End Set
        End Property

        Public Property Descripcion() As String
            Get
                Return Me._descripcion
            End Get
            Set(ByVal value As String)
                Me._descripcion = value
            End Set
        End Property
        Public Property ComprobanteRespuesta() As List(Of ENComprobanteRespuesta)
            Get
                Return Me._comprobanteRespuesta
            End Get
            Set(ByVal value As List(Of ENComprobanteRespuesta))
                Me._comprobanteRespuesta = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Request that names the issuer by RucEmisor and asks with CantidadComprobante, an Integer
    ''' count that is 0 unless set.
    ''' </summary>
    Public Class ENSConsultarRespuestaComprobante
        Inherits ENSeguridad

#Region "Atributos"
        Public Property RucEmisor As String
        Public Property CantidadComprobante As Integer
#End Region
    End Class
End Namespace

Namespace ConsultarRespuestaResumen
    ''' <summary>
    ''' Result of consulting summary responses, laid out like ENRConsultarRespuestaComprobante but
    ''' with a ResumenRespuesta list in place of the receipt list. That list is Nothing until
    ''' assigned.
    ''' </summary>
    Public Class ENRConsultarRespuestaResumen
        Private _codigoResultado As Integer
        Private _descripcion As String
        Private _resumenRespuesta As List(Of ENResumenRespuesta)

        Public Property CodigoResultado() As Integer
            Get
                Return Me._codigoResultado
            End Get
            Set(ByVal value As Integer)
                Me._codigoResultado = value
            End Set
        End Property

        Public Property Descripcion() As String
            Get
                Return Me._descripcion
            End Get
            Set(ByVal value As String)
                Me._descripcion = value
            End Set
        End Property
        Public Property ResumenRespuesta() As List(Of ENResumenRespuesta)
            Get
                Return Me._resumenRespuesta
            End Get
            Set(ByVal value As List(Of ENResumenRespuesta))
                Me._resumenRespuesta = value
            End Set
        End Property
    End Class
End Namespace

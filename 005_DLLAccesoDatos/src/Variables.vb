''' <summary>
''' Holds the service's settings in one ENxmlFACT object and makes that object available to the rest
''' of the data layer. ENxmlFACT is a set of plain String properties grouped by purpose: folder and
''' file paths, a certificate value, one SQL Server login, a second server login whose names end in
''' Sat, a directory, an Access database path, and XML-related paths and values. Calling code fills
''' an ENxmlFACT and then passes it to ADxmlFACT.ObtenerConfiguracion, which places it in
''' ADVariables.oENXML for other code to read. That slot holds one object at a time, so the most
''' recent call decides which settings every reader sees.
''' </summary>
Public Class ADxmlFACT
    ''' <summary>
    ''' Stores the reference itself, not a copy. Later changes to the passed object are seen by
    ''' everything that reads ADVariables.oENXML.
    ''' </summary>
    Public Function ObtenerConfiguracion(ByVal ONconfigXml As ENxmlFACT) As Boolean
        ' Overwrites whatever object the slot held before, and nothing merges old and new
        ' settings. A property left unset on the new object reads as Nothing through the slot,
        ' even if an earlier object had a value for it.
        ADVariables.oENXML = ONconfigXml
    End Function
End Class
''' <summary>
''' Settings holder for the service. All values are strings, and no property checks or converts what
''' it is given.
''' </summary>
Public Class ENxmlFACT
#Region "Propiedades"
    Private _RutaBandejaSalida As String
    Private _RutaAdjuntos As String
    Private _RutaSat As String
    Private _Certificado As String
    ''' <summary>
    ''' Neither a constructor nor a field initializer gives any property here a starting value. Each
    ''' one reads as Nothing until its setter has run, so readers must allow for Nothing on any
    ''' setting that was never assigned.
    ''' </summary>
    Public Property Certificado() As String
        Get
            Return _Certificado
        End Get
        Set(ByVal Value As String)
            _Certificado = Value
        End Set
    End Property
    Private _RutaRepositorio As String
    Public Property RutaRepositorio() As String
        Get
            Return _RutaRepositorio
        End Get
        Set(ByVal Value As String)
            _RutaRepositorio = Value
        End Set
    End Property
    Private _RutaMailbox As String
    Private _RutaProcesaOk As String
    Public Property RutaProcesaOk() As String
        Get
            Return _RutaProcesaOk
        End Get
        Set(ByVal Value As String)
            _RutaProcesaOk = Value
        End Set
    End Property
    Private _RutaLog As String
    Private _RutaOutputXML As String
    Public Property RutaOutputXML() As String
        Get
            Return _RutaOutputXML
        End Get
        Set(ByVal Value As String)
            _RutaOutputXML = Value
        End Set
    End Property
    Private _RutaRptaProcesado As String
    Public Property RutaRptaProcesado() As String
        Get
            Return _RutaRptaProcesado
        End Get
        Set(ByVal Value As String)
            _RutaRptaProcesado = Value
        End Set
    End Property
    Private _CasillaOrigen As String
    Public Property CasillaOrigen() As String
        Get
            Return _CasillaOrigen
        End Get
        Set(ByVal Value As String)
            _CasillaOrigen = Value
        End Set
    End Property
    Private _CasillaDestino As String
    Public Property CasillaDestino() As String
        Get
            Return _CasillaDestino
        End Get
        Set(ByVal Value As String)
            _CasillaDestino = Value
        End Set
    End Property
    Private _ArchivoXSD As String
    Public Property ArchivoXSD() As String
        Get
            Return _ArchivoXSD
        End Get
        Set(ByVal Value As String)
            _ArchivoXSD = Value
        End Set
    End Property

#End Region

#Region "BASE DE DATOS SQL SERVER"
    ''' <summary>
    ''' fstrConexion reads only Servidor, BaseDatos, Usuario and Contrasenia. The "Sat" group below
    ''' is not part of that connection string.
    ''' </summary>
    Private _Servidor As String
    Public Property Servidor() As String
        Get
            Return _Servidor
        End Get
        Set(ByVal Value As String)
            _Servidor = Value
        End Set
    End Property
    Private _BaseDatos As String
    Public Property BaseDatos() As String
        Get
            Return _BaseDatos
        End Get
        Set(ByVal Value As String)
            _BaseDatos = Value
        End Set
    End Property
    Private _Usuario As String
    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As String)
            _Usuario = Value
        End Set
    End Property
    Private _Contrasenia As String
    Public Property Contrasenia() As String
        Get
            Return _Contrasenia
        End Get
        Set(ByVal Value As String)
            _Contrasenia = Value
        End Set
    End Property
#End Region

#Region "RUTA DE UN DIRECTORIO PASADO"
    Private _Directorio As String
    Public Property Directorio() As String
        Get
            Return _Directorio
        End Get
        Set(ByVal Value As String)
            _Directorio = Value
        End Set
    End Property
#End Region

#Region "RUTA DE BASE DE DATOS ACCESS"
    Private _RutaBDAccess As String
    Public Property RutaBDAccess() As String
        Get
            Return _RutaBDAccess
        End Get
        Set(ByVal Value As String)
            _RutaBDAccess = Value
        End Set
    End Property
#End Region

#Region "Base de Datos SQL SERVER 2"
    Private _ServidorRes As String
    Private _BaseDatosRes As String
    Private _UsuarioRes As String
    Private _ContraseniaRes As String
#End Region

#Region "Base de Datos SQL SERVER 3"
    ''' <summary>
    ''' Second set of server credentials, kept apart from the connection built by fstrConexion.
    ''' </summary>
    Private _ServidorSat As String
    Public Property ServidorSat() As String
        Get
            Return _ServidorSat
        End Get
        Set(ByVal Value As String)
            _ServidorSat = Value
        End Set
    End Property
    Private _BaseDatosSat As String
    Public Property BaseDatosSat() As String
        Get
            Return _BaseDatosSat
        End Get
        Set(ByVal Value As String)
            _BaseDatosSat = Value
        End Set
    End Property
    Private _UsuarioSat As String
    Public Property UsuarioSat() As String
        Get
            Return _UsuarioSat
        End Get
        Set(ByVal Value As String)
            _UsuarioSat = Value
        End Set
    End Property
    Private _ClaveSat As String
    Public Property ClaveSat() As String
        Get
            Return _ClaveSat
        End Get
        Set(ByVal Value As String)
            _ClaveSat = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' RutaXml, RutaOutputXML and RutaSoapXml each have their own storage. Setting one leaves the
    ''' other two unchanged.
    ''' </summary>
    Private _RutaXml As String
    Public Property RutaXml() As String
        Get
            Return _RutaXml
        End Get
        Set(ByVal Value As String)
            _RutaXml = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text like the rest. Any numeric or boolean meaning has to be parsed by whoever
    ''' reads it.
    ''' </summary>
    Public Property RutaSoapXml As String
    ''' <summary>
    ''' For an auto-property the compiler creates a hidden backing field named with a leading
    ''' underscore, here _ValidadorXML. Adding a private field with that name to this class would
    ''' not compile.
    ''' </summary>
    Public Property ValidadorXML As String
    Public Property WSValidadorXML As String
    Public Property ReintentoComunicadoBaja As String
#Region "FIN DE CLASE"
End Class
#End Region

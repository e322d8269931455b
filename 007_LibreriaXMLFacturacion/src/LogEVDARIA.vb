' Wraps a log4net logger so that each instance writes to a dated log file and, when not built for
' a service, also sends Error and Fatal events to a SQL Server stored procedure. The constructor
' builds the appenders once. Every logging method first calls ActualizarPropiedades, which copies
' the caller's class and method and the stored company and document data into log4net
' thread-context properties, and then writes the event. The file layout and the database
' parameters read those same property names. Iniciar records the process start time in the shared
' entidadLog, and Terminar reports the elapsed time from it, so Iniciar should run first.
Imports log4net
Imports log4net.Appender
Imports log4net.Layout.PatternLayout
Imports log4net.Repository.Hierarchy
Imports System.Reflection
Imports log4net.Core
Imports System.Diagnostics
Imports log4net.Layout
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Holds one named log4net logger plus an EntidadLog whose values carry over between calls on the
''' same instance.
''' </summary>
Public Class LogEVDARIA
    Dim _objetoLog As log4net.ILog = Nothing
    Dim _esServicio As Boolean
    ''' <summary>
    ''' Reused by every logging call. Values set by an Error overload stay here and are written
    ''' again as context by later Info or Debug calls, until the next Error call replaces them.
    ''' </summary>
    Dim entidadLog As New EntidadLog 'LOG V 3.0

    ''' <summary>
    ''' The concrete Logger behind _objetoLog. ILog has no AddAppender or RemoveAllAppenders, so the
    ''' constructor casts to ILoggerWrapper to reach it.
    ''' </summary>
    Dim logger As log4net.Repository.Hierarchy.Logger

    ''' <summary>
    ''' Removes the file appender and any database appender from the named logger. The root console
    ''' appender added by BasicConfigurator is not touched.
    ''' </summary>
    Public Sub Cerrar()
        logger.RemoveAllAppenders()
    End Sub

    Public Sub New(ByVal solucion As String, ByVal esServicio As Boolean)
        ' While log4net is not configured yet, this also attaches a console appender to the root
        ' logger. Events from this logger reach it through additivity.
        If Not log4net.LogManager.GetRepository().Configured Then
            log4net.Config.BasicConfigurator.Configure()
        End If


        'LOG v3.0
        Dim appSQLServer As EntidadLog = ConfigLog.CargarConfiguracion(False)
        ' GetLogger returns the same logger for the same name. A second instance with the same
        ' solucion replaces the appenders on it, and Cerrar on either instance removes
        ' them for both.
        _objetoLog = log4net.LogManager.GetLogger(solucion)
        _esServicio = esServicio

        ' Zero-pads the month and day to two characters, so month 3 becomes "03". A four-digit
        ' year keeps only its last two digits.
        Dim mes = Right("0" & Month(Now()), 2)
        Dim dia = Right("0" & Day(Now()), 2)
        Dim ano = Right(Year(Now()), 2)

        ' The date is fixed when the object is built. An instance that lives past midnight keeps
        ' writing to the file named for its construction day.
        Dim log4Path2 = "EVDARIA_LOG_" & solucion & "_" & Trim(Now.ToString("yyyyMMdd"))

        ' Service logs are grouped by year and month. Other logs get one more folder level per
        ' day, for example RutaCarpetaLog\yy\03\05\EVDARIA_LOG_name_yyyyMMdd.log.
        Dim log4Path = ""
        If _esServicio Then
            log4Path = String.Format("{0}\{1}\{2}\{3}{4}", RutaCarpetaLog, ano, mes, log4Path2, ".log")
        Else
            log4Path = String.Format("{0}\{1}\{2}\{3}\{4}{5}", RutaCarpetaLog, ano, mes, dia, log4Path2, ".log")
        End If

        ' Casting is valid because LogManager.GetLogger returns a LogImpl, which implements
        ' ILoggerWrapper.
        logger = DirectCast(_objetoLog, log4net.Core.ILoggerWrapper).Logger


        Dim fl As FileAppender = New FileAppender()
        Dim layoutArchivo As New log4net.Layout.PatternLayout()
        'LOG v3.0 
        Dim adoNetAppender As New AdoNetAppender()

        ' The appender name reuses the file base name. MinimalLock opens and closes the file for
        ' each write, so several processes or instances can append to the same dated file.
        With fl
            .Name = log4Path2

            .File = log4Path

            .AppendToFile = True

            .LockingModel = New FileAppender.MinimalLock()
        End With

        ' The %property entries are filled by ActualizarPropiedades just before each write. An
        ' unset property prints as log4net's null text instead of failing.
        layoutArchivo.ConversionPattern = "%date{dd-MM-yyyy HH:mm:ss,fff} %6level %t %property{Solucion} %property{Clase} %property{Metodo} %message %exception %newline"
        ' log4net layouts and appenders take effect only after ActivateOptions, so this call must
        ' follow the ConversionPattern assignment.
        layoutArchivo.ActivateOptions()


        fl.Layout = layoutArchivo
        fl.ActivateOptions()
        ' "all" lets every level into the file, while the database appender below is limited to
        ' errors.
        fl.Threshold = logger.Hierarchy.LevelMap.Item("all")

        ' Clearing first stops appenders from piling up when a logger with this name is configured
        ' more than once.
        logger.RemoveAllAppenders()
        logger.AddAppender(fl)

        ' Only non-service instances write to the database. Service instances log to the file
        ' alone.
        If Not esServicio Then
            'SQL Server Execution of methods 

            With adoNetAppender
                ' A buffer of one makes log4net run the stored procedure for each qualifying event
                ' instead of batching them.
                .BufferSize = 1 'LOG V 3.0

                .CommandText = "Facturacion.usp_Error_ins"
                .CommandType = CommandType.StoredProcedure
                ' log4net loads the connection class from this type name string.
                .ConnectionType = New System.Data.SqlClient.SqlConnection().GetType().ToString()

                ' The connection string comes from the configuration loaded by
                ' ConfigLog.CargarConfiguracion at the start of the constructor.
                .ConnectionString = ConfigLog.ObtenerConnectionString(appSQLServer)

                ' Only Error and Fatal events reach the stored procedure. Debug, Info and Warn go
                ' to the file only.
                .Threshold = logger.Hierarchy.LevelMap.Item("error")

                Dim paramIdEmpresa As New log4net.Appender.AdoNetAppenderParameter
                With paramIdEmpresa
                    .ParameterName = "@IdEmpresa"
                    .DbType = Data.DbType.Int32
                    ' Each parameter value is rendered from a thread-context property through a
                    ' pattern layout wrapped as a raw layout, so the names here must match the
                    ' keys set in ActualizarPropiedades.
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%property{IdEmpresa}"))
                End With
                .AddParameter(paramIdEmpresa)

                Dim paramProyecto As New log4net.Appender.AdoNetAppenderParameter
                With paramProyecto
                    .ParameterName = "@Proyecto"
                    .DbType = Data.DbType.String
                    .Size = 200
                    ' Solucion holds the entry assembly name and version set in
                    ' ActualizarPropiedades, not the solucion argument passed to this constructor.
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%property{Solucion}"))
                End With
                .AddParameter(paramProyecto)


                Dim paramClase As New log4net.Appender.AdoNetAppenderParameter
                With paramClase
                    .ParameterName = "@Clase"
                    .DbType = Data.DbType.String
                    .Size = 200
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%property{Clase}"))
                End With
                .AddParameter(paramClase)

                Dim paramMetodo As New log4net.Appender.AdoNetAppenderParameter
                With paramMetodo
                    .ParameterName = "@Metodo"
                    .DbType = Data.DbType.String
                    .Size = 200
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%property{Metodo}"))
                End With
                .AddParameter(paramMetodo)

                Dim paramDescripcion As New log4net.Appender.AdoNetAppenderParameter
                With paramDescripcion
                    .ParameterName = "@Descripcion"
                    .DbType = Data.DbType.String
                    .Size = 200
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%message"))
                End With
                .AddParameter(paramDescripcion)

                Dim paramDescripcionDetalle As New log4net.Appender.AdoNetAppenderParameter
                With paramDescripcionDetalle
                    .ParameterName = "@DescripcionDetalle"
                    .DbType = Data.DbType.String
                    .Size = 200
                    ' Both description parameters are filled from the same message text.
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%message"))
                End With
                .AddParameter(paramDescripcionDetalle)

                Dim paramTipo As New log4net.Appender.AdoNetAppenderParameter
                With paramTipo
                    .ParameterName = "@Tipo"
                    .DbType = Data.DbType.String
                    .Size = 200
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%property{Tipo}"))
                End With
                .AddParameter(paramTipo)

                Dim paramSerie As New log4net.Appender.AdoNetAppenderParameter
                With paramSerie
                    .ParameterName = "@Serie"
                    .DbType = Data.DbType.String
                    .Size = 200
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%property{Serie}"))
                End With
                .AddParameter(paramSerie)

                Dim paramNumero As New log4net.Appender.AdoNetAppenderParameter
                With paramNumero
                    .ParameterName = "@Numero"
                    .DbType = Data.DbType.String
                    .Size = 200
                    .Layout = New log4net.Layout.Layout2RawLayoutAdapter(New log4net.Layout.PatternLayout("%property{Numero}"))
                End With
                adoNetAppender.AddParameter(paramNumero)

                ' Activation has to come after every parameter is added, because that is when
                ' log4net prepares the command from the current settings.
                .ActivateOptions()
                logger.AddAppender(adoNetAppender)
            End With

        End If

    End Sub

    ''' <summary>
    ''' The parameter shadows the field of the same name. When no entity is passed, a new empty one
    ''' is used, so document data comes out as empty strings.
    ''' </summary>
    Protected Sub ActualizarPropiedades(Optional ByVal entidadLog As EntidadLog = Nothing)
        If entidadLog Is Nothing Then entidadLog = New EntidadLog


        ' GetEntryAssembly can return Nothing when the entry point is not a managed executable.
        ' The resulting exception is caught and Solucion is left empty.
        Try
            entidadLog.Solucion = System.Reflection.Assembly.GetEntryAssembly().GetName().Name & "_" & System.Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString()
        Catch ex As Exception
            entidadLog.Solucion = ""
        End Try

        ' Frame 0 is this method and frame 1 is the public logging method, so frame 2 is the code
        ' that called Debug, Error, Iniciar and the rest. Calling this from one level deeper would
        ' record the wrong caller.
        entidadLog.Metodo = New System.Diagnostics.StackTrace().GetFrame(2).GetMethod.Name
        entidadLog.Clase = New System.Diagnostics.StackTrace().GetFrame(2).GetMethod.DeclaringType.Name

        ' ThreadContext properties belong to the current thread, so each logging method sets them
        ' right before it writes, and concurrent threads do not mix their values.
        log4net.ThreadContext.Properties.Item("IdEmpresa") = EsVacio(entidadLog.IdEmpresa)
        log4net.ThreadContext.Properties.Item("Solucion") = EsVacio(entidadLog.Solucion)
        log4net.ThreadContext.Properties.Item("Clase") = EsVacio(entidadLog.Clase)
        log4net.ThreadContext.Properties.Item("Metodo") = EsVacio(entidadLog.Metodo)

        log4net.ThreadContext.Properties.Item("Tipo") = EsVacio(entidadLog.TipoComprobante) ' nuevo
        log4net.ThreadContext.Properties.Item("Serie") = EsVacio(entidadLog.Serie) ' nuevo
        log4net.ThreadContext.Properties.Item("Numero") = EsVacio(entidadLog.Numero) ' nuevo

        ' FechaProceso is formatted as a time of day with milliseconds, for example 03:25:07.123
        ' becomes "032507123".
        log4net.ThreadContext.Properties.Item("CodProceso") = entidadLog.FechaProceso.ToString("hhmmssfff")
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string and anything else into its ToString text, so log text and
    ''' parameters never receive Nothing.
    ''' </summary>
    Protected Shared Function EsVacio(ByVal param As Object) As String
        If IsNothing(param) Then
            Return ""
        Else
            Return param.ToString()
        End If
    End Function

    Public Sub Debug(ByVal mensaje As String)

        ActualizarPropiedades(entidadLog)
        _objetoLog.Debug(mensaje)

    End Sub

    Public Sub Info(ByVal mensaje As String)

        ActualizarPropiedades(entidadLog)
        _objetoLog.Info(mensaje)

    End Sub

    Public Sub Warn(ByVal mensaje As String)

        ActualizarPropiedades(entidadLog)
        _objetoLog.Warn(mensaje)
    End Sub

    Public Sub Fatal(ByVal mensaje As String)

        ActualizarPropiedades(entidadLog)
        _objetoLog.Fatal(mensaje)
    End Sub

    ''' <summary>
    ''' The document fields are stored on the shared entidadLog, so defaults such as idEmpresa 0
    ''' overwrite whatever an earlier call left there.
    ''' </summary>
    Public Sub [Error](ByVal mensaje As String, Optional ByVal idEmpresa As Integer = 0, Optional ByVal tipoComprobante As String = "", Optional ByVal serie As String = "", Optional ByVal numero As String = "", Optional excepcion As Exception = Nothing)

        entidadLog.IdEmpresa = idEmpresa
        entidadLog.Serie = serie
        entidadLog.Numero = numero
        entidadLog.TipoComprobante = tipoComprobante

        ActualizarPropiedades(entidadLog)

        ' The exception overload lets the layout's %exception print the stack trace in the file.
        If excepcion IsNot Nothing Then
            _objetoLog.Error(mensaje, excepcion)
        Else
            _objetoLog.Error(mensaje)
        End If

    End Sub

    ''' <summary>
    ''' Requires entidadLog.FechaProceso to have been set by an Iniciar overload. For a non-service
    ''' instance, the no-argument Iniciar resets it each time.
    ''' </summary>
    Public Sub Terminar(Optional ByVal ValorMostrarLog As String = "")
        Dim resta As TimeSpan = DateTime.Now.Subtract(entidadLog.FechaProceso)
        Dim tiempoTomado As Long
        ' Assigning the Double to a Long rounds to the nearest whole number, so 1234.6 ms is
        ' reported as 1235.
        tiempoTomado = resta.TotalMilliseconds

        ActualizarPropiedades(entidadLog)

        ' A blank or whitespace-only label gives the short message. Otherwise the label is placed
        ' between "Finalizado" and the elapsed time.
        If ValorMostrarLog.Trim.Length = 0 Then
            _objetoLog.Info("Proceso Finalizado, Tiempo Tomado: " & tiempoTomado.ToString() & " Milisegundos")
        Else
            _objetoLog.Info("Proceso Finalizado " & ValorMostrarLog & " , Tiempo Tomado: " & tiempoTomado.ToString() & " Milisegundos")
        End If

    End Sub

    Public Sub IniciarServicio()
        ActualizarPropiedades(entidadLog)
        _objetoLog.Info("Servicio encendido")
    End Sub

    Public Sub ApagarServicio()
        ActualizarPropiedades(entidadLog)
        _objetoLog.Info("Servicio apagado")
    End Sub

    ''' <summary>
    ''' Sets the start time used by Terminar without writing any log event. Services use this, since
    ''' the other Iniciar overload leaves the time alone when _esServicio is True.
    ''' </summary>
    Public Sub Iniciar(fechaProceso As DateTime)

        entidadLog.FechaProceso = fechaProceso

        ActualizarPropiedades(entidadLog)

    End Sub

    ''' <summary>
    ''' Reads the company and document from oGeneral. oGeneral, its oENEmpresa and its
    ''' oENComprobante must all be non-null here, unlike in Iniciar, which checks each of them.
    ''' </summary>
    Public Sub [Error](ByVal mensaje As String, ByVal oGeneral As General, Optional ByVal excepcion As Exception = Nothing)
        entidadLog.IdEmpresa = oGeneral.oENEmpresa.IdEmpresa
        entidadLog.Serie = oGeneral.oENComprobante.Serie
        entidadLog.Numero = oGeneral.oENComprobante.Numero
        entidadLog.TipoComprobante = oGeneral.oENComprobante.TipoComprobante
        ActualizarPropiedades(entidadLog)
        If excepcion IsNot Nothing Then
            _objetoLog.Error(mensaje, excepcion)
        Else
            _objetoLog.Error(mensaje)
        End If
    End Sub

    Public Sub Iniciar(Optional ByVal oENEnvioTipoCambio As Object = Nothing, Optional ByVal oENPeticion As Object = Nothing, Optional ByVal oENResumen As Object = Nothing,
                               Optional ByVal oENPeticionRespuestaResumen As Object = Nothing, Optional ByVal oENPeticionRpta As Object = Nothing,
                               Optional ByVal oENPeticionEstadoComprobante As Object = Nothing, Optional ByVal oENPeticionConfirmacion As Object = Nothing,
                               Optional ByVal oENComprobante As ENComprobante = Nothing, Optional ByVal oENComprobanteConsulta As Object = Nothing,
                               Optional ByVal oENSRegistrarAdjunto As Object = Nothing, Optional ByVal oENPeticionComprobanteAdjunto As Object = Nothing,
                               Optional ByVal oENPeticionAdjunto As Object = Nothing, Optional ByVal oENPeticionOtorgamiento As Object = Nothing,
                               Optional ByVal oENPeticionInformacionComprobante As Object = Nothing, Optional ByVal oGeneral As General = Nothing,
                               Optional ByVal oENConsultaUltimoResumen As Object = Nothing, Optional ByVal oENConsultaIndividualEstado As Object = Nothing,
                               Optional ByVal oENENSConsultarRespuestaComprobante As Object = Nothing, Optional ByVal ENSConsultarRespuestaResumen As Object = Nothing)
        ' For non-service instances each call restarts the timer that Terminar measures. Service
        ' instances keep the time given to Iniciar(fechaProceso).
        Dim fechaProceso As DateTime = Now

        If Not _esServicio Then
            entidadLog.FechaProceso = fechaProceso
        End If
        ActualizarPropiedades(entidadLog)

        ' The Object arguments are read with late binding, so a property missing at run time
        ' raises an exception. Each non-null argument replaces parametros, so when several are
        ' passed the last matching block wins.
        Dim parametros As String = ""


        If oENEnvioTipoCambio IsNot Nothing Then
            Dim p = oENEnvioTipoCambio
            parametros = "Ruc: " & EsVacio(p.Ruc) & "| CodigoMoneda: " & EsVacio(p.CodigoMoneda) & "| TipoCambio: " & EsVacio(p.TipoCambio) & "| FechaTipoCambio: " & EsVacio(p.FechaTipoCambio)
        End If

        If oENENSConsultarRespuestaComprobante IsNot Nothing Then

            Dim p = oENENSConsultarRespuestaComprobante
            parametros = "RucEmisor: " & EsVacio(p.RucEmisor) & "| Cantidad: " & EsVacio(p.CantidadComprobante)
        End If

        If ENSConsultarRespuestaResumen IsNot Nothing Then
            Dim p = ENSConsultarRespuestaResumen
            parametros = "RucEmisor: " & EsVacio(p.RucEmisor) & "| Cantidad: " & EsVacio(p.CantidadResumen)
        End If

        If oENPeticion IsNot Nothing Then
            Dim p = oENPeticion
            parametros = "Ruc: " & EsVacio(p.Ruc) & "| TipoComprobante: " & EsVacio(p.TipoComprobante) & "| Serie: " & EsVacio(p.Serie) & "| Numero: " & EsVacio(p.Numero)
        End If
        If oENResumen IsNot Nothing Then
            Dim p = oENResumen
            parametros = "Ruc: " & EsVacio(p.RucEmpresa) & "| Correlativo: " & EsVacio(p.Correlativo) & "| TipoDocumento: " & EsVacio(p.TipoDocumento) & "| FechaEmision: " & EsVacio(p.FechaEmision) & "| FechaGeneracion: " & EsVacio(p.FechaGeneracion)
        End If

        If oENPeticionRespuestaResumen IsNot Nothing Then
            Dim p = oENPeticionRespuestaResumen
            parametros = "Ruc: " & EsVacio(p.RucEmpresa) & "| Codigo: " & EsVacio(p.Codigo) & "| FechaPeticion: " & EsVacio(p.FechaPeticion)
        End If

        If oENPeticionRpta IsNot Nothing Then
            Dim p = oENPeticionRpta
            parametros = "Ruc: " & EsVacio(p.RucEmpresa) & "| Codigo: " & EsVacio(p.Codigo) & "| FechaPeticion: " & EsVacio(p.FechaPeticion)
        End If

        If oENPeticionEstadoComprobante IsNot Nothing Then
            Dim p = oENPeticionEstadoComprobante
            parametros = "Ruc: " & EsVacio(p.RucEmpresa) & "| CantidadComprobantes: " & EsVacio(p.CantidadComprobantes)
        End If

        If oENPeticionConfirmacion IsNot Nothing Then
            Dim p = oENPeticionConfirmacion
            parametros = "Ruc: " & EsVacio(p.RucEmpresa) & "| ListaConfirmacionComprobante: " & If(IsNothing(p.ListaConfirmacionComprobante), "", p.ListaConfirmacionComprobante.Count.ToString())
        End If

        ' For example, if both oENPeticion and oENComprobante are given, only the comprobante text
        ' remains, because this block runs later.
        If oENComprobante IsNot Nothing Then
            Dim p = oENComprobante
            parametros = "Comprobante  " & EsVacio(p.Ruc) & "-" & EsVacio(p.TipoComprobante) & "-" & EsVacio(p.Serie) & "-" & EsVacio(p.Numero)
        End If

        If oENComprobanteConsulta IsNot Nothing Then
            Dim p = oENComprobanteConsulta
            parametros = "Ruc: " & EsVacio(p.RucEmpresa) & "| TipoConsulta: " & EsVacio(p.TipoConsulta)
            If p.NComprobante IsNot Nothing Then
                Dim cp = p.NComprobante
                parametros = parametros & "| TipoComprobante: " & EsVacio(cp.TipoComprobante) & "| Serie: " & EsVacio(cp.Serie) & "| Numero: " & EsVacio(cp.Numero)
            End If
            If p.NComunicacionBaja IsNot Nothing Then
                Dim cp = p.NComunicacionBaja
                parametros = parametros & "| FechaEmision: " & EsVacio(cp.FechaEmision) & "| IdResumenCliente: " & EsVacio(cp.IdResumenCliente)
            End If
            If p.NResumenDiario IsNot Nothing Then
                Dim cp = p.NResumenDiario
                ' IdConsolidadoCliente is joined directly without EsVacio, unlike the other fields
                ' in this block.
                parametros = parametros & "| FechaEmision: " & EsVacio(cp.FechaEmision) & "| IdConsolidadoCliente: " & cp.IdConsolidadoCliente
            End If
        End If

        If oENSRegistrarAdjunto IsNot Nothing Then
            Dim p = oENSRegistrarAdjunto
            parametros = "Ruc: " & EsVacio(p.Ruc) & "| TipoComprobante: " & EsVacio(p.TipoComprobante) & "| Serie: " & EsVacio(p.Serie) & "| Numero: " & EsVacio(p.Numero) & "| ListaAdjunto: " & If(IsNothing(p.ListaAdjunto), "", p.ListaAdjunto.Count.ToString())
        End If

        If oENPeticionComprobanteAdjunto IsNot Nothing Then
            Dim p = oENPeticionComprobanteAdjunto
            parametros = "Ruc: " & EsVacio(p.Ruc) & "| TipoPeticion: " & EsVacio(p.TipoPeticion) & "| Codigo: " & EsVacio(p.Codigo) & "| FechaConsulta: " & EsVacio(p.FechaConsulta)
        End If
        If oENPeticionAdjunto IsNot Nothing Then
            Dim p = oENPeticionAdjunto
            parametros = "RucEmisor: " & EsVacio(p.RucEmisor) & "| RucReceptor: " & EsVacio(p.RucReceptor) & "| TipoComprobante: " & EsVacio(p.TipoComprobante) & "| Serie: " & EsVacio(p.Serie) & "| Numero: " & EsVacio(p.Numero) & "| TipoPeticion: " & EsVacio(p.TipoPeticion) & "| Item: " & EsVacio(p.Item)
        End If
        If oENPeticionOtorgamiento IsNot Nothing Then
            Dim p = oENPeticionOtorgamiento
            parametros = "Ruc: " & EsVacio(p.RucEmpresa) & "| ListaAdjunto: " & If(IsNothing(p.ENComprobanteOtorgar), "", p.ENComprobanteOtorgar.Count.ToString())
        End If
        If oENPeticionInformacionComprobante IsNot Nothing Then
            Dim p = oENPeticionInformacionComprobante
            parametros = "RucEmisor: " & EsVacio(p.RucEmisor) & "| TipoComprobante: " & EsVacio(p.TipoComprobante) & "| Serie: " & EsVacio(p.serie) & "| Numero: " & EsVacio(p.numero)
        End If

        ' oGeneral appends to parametros instead of replacing it, so its text follows whatever an
        ' earlier block produced, with no separator before "Ruc: ".
        If oGeneral IsNot Nothing Then
            Dim o = oGeneral
            If o.oENEmpresa IsNot Nothing Then
                parametros = parametros & "Ruc: " & o.oENEmpresa.Ruc
            End If
            If o.oENComprobante IsNot Nothing Then
                parametros = parametros & "| TipoComprobante:" & EsVacio(o.oENComprobante.TipoComprobante) & "| Serie: " & EsVacio(o.oENComprobante.Serie) & "-" & EsVacio(o.oENComprobante.Numero)
            End If
            If o.oENNumeradosNoEmitidosCab IsNot Nothing Then
                parametros = parametros & "| Codigo: " & o.oENNumeradosNoEmitidosCab.Codigo
            End If
        End If

        ' These last two blocks run after oGeneral and discard any text it appended.
        If oENConsultaUltimoResumen IsNot Nothing Then
            Dim p = oENConsultaUltimoResumen
            parametros = "Ruc: " & EsVacio(p.Ruc) & "| " & "TipoComprobante: " & EsVacio(p.TipoComprobante) & "| " & "Serie: " & EsVacio(p.Serie) & "| " & "Numero: " & EsVacio(p.Numero)
        End If

        If oENConsultaIndividualEstado IsNot Nothing Then
            Dim p = oENConsultaIndividualEstado
            parametros = "RucEmisor: " & EsVacio(p.Ruc) & "| TipoComprobante: " & EsVacio(p.TipoComprobante) & "| Serie: " & EsVacio(p.Serie) & "| Numero: " & EsVacio(p.Numero)
        End If


        ' An empty parametros gives just "Proceso Iniciado". Otherwise the collected text follows
        ' after a comma.
        _objetoLog.Info("Proceso Iniciado" & IIf(parametros <> String.Empty, ", parámetros recibidos: " & parametros, ""))

    End Sub

End Class

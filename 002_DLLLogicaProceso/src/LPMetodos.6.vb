' Handles the public entry points for confirming and querying electronic receipts, and for
' returning a stored receipt's XML, its printed (PDF) representation or its status flags. The
' longer methods share one sequence. They set the thread culture to es-PE with '.' decimals, point
' oENxmlFACT.RutaXml at ConfiguracionBD.xml in the application folder, check that the file exists
' and load it with CargarClase, and log the request. Then they resolve the company's active
' masters and check authentication before any lookup. Failures come back as Nothing or as a
' response carrying a description, with the message in the ByRef Cadena or in Descripcion. The
' shorter methods hand the request to a freshly created controller or business object and return
' its answer unchanged.
Imports System.IO
Imports System.Globalization
Imports Libreria.XML.Facturacion
Imports Libreria.XML.Facturacion.ModGeneral
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports DLL_LogicaNegocio
Imports DLL_EntidadNegocio.ConfirmarRespuestaComprobante
Imports DLL_EntidadNegocio.ConfirmarRespuestaResumen


Partial Public Class LPMetodos

#Region "Gestion de Usuarios"
    ''' <summary>
    ''' Returns a confirmation response for the request. Configuration, master and authentication
    ''' failures return early with Respuesta False and a message in Descripcion. Otherwise the
    ''' response built by LnConsultaEstadoComprobante replaces the default one entirely.
    ''' </summary>
    Public Function ConfirmarEstadoComprobante(ByVal oENPeticionConfirmacion As DLL_EntidadNegocio.ENPeticionConfirmacion) As DLL_EntidadNegocio.ENRespuestaConfirmacion
        Dim Proceso As String = "ConfirmarEstadoComprobante"
        Dim Metodo As String = "ConfirmarEstadoComprobante"
        Dim RucEmpresa As String = ""
        Dim oLPMensajes As New LPMensajes
        Dim oENRespuestaConfirmacion As New DLL_EntidadNegocio.ENRespuestaConfirmacion
        ' Every early return below, up to the authentication check, keeps this False and sets only
        ' Descripcion.
        oENRespuestaConfirmacion.Respuesta = False
        Dim strMensaje As String = ""

        ' The culture is set on the current thread and stays in force after the method returns, so
        ' later conversions on the same thread also use es-PE with the yyyy/MM/dd short date.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        ' es-PE's own separators are overridden so numbers format as 1,234.50 rather than with a
        ' comma decimal.
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        ' The configuration path is rebuilt on each call from the application base directory. The
        ' existence check and CargarClase both rely on it being set first.
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        'Validacion de archivos de configuracion
        Try
            ' Both a missing file and an exception while checking produce the same message, so the
            ' caller cannot tell them apart.
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                strMensaje = "No se encuentra el archivo de configuración"
                oENRespuestaConfirmacion.Descripcion = strMensaje
                Return oENRespuestaConfirmacion
            End If
        Catch ex As Exception
            strMensaje = "No se encuentra el archivo de configuración"
            oENRespuestaConfirmacion.Descripcion = strMensaje
            Return oENRespuestaConfirmacion
        End Try
        ' Loads the configuration into the instance's oENxmlFACT. The text left in strMensaje by
        ' the call becomes the description returned to the caller.
        If DLL_AccesoDatos.ADComprobante.CargarClase(Me.oENxmlFACT, strMensaje) = False Then
            oENRespuestaConfirmacion.Descripcion = strMensaje
            Return oENRespuestaConfirmacion
        End If

        ' A missing RUC becomes an empty string, so the master and authentication lookups below
        ' receive "" instead of Nothing.
        If oENPeticionConfirmacion.RucEmpresa Is Nothing Then
            RucEmpresa = ""
        Else
            RucEmpresa = oENPeticionConfirmacion.RucEmpresa.ToString()

        End If
        ' The request is logged through the seventh argument slot of CapturarParametros. The other
        ' methods pass their request in different slots.
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, oENPeticionConfirmacion, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Try


            Dim oLNMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos
            ' Fills oENMaestrosActivos for this RUC. That object is later passed to
            ' ListarConfirmacionComprobante, so this check must run before the lookup.
            If oLNMaestroActivo.MaestrosActivados(RucEmpresa, oENMaestrosActivos, strMensaje) = False Then
                strMensaje = "Error " & strMensaje
                log.Error(strMensaje)
                oENRespuestaConfirmacion.Descripcion = strMensaje
                log.Info("Proceso terminado.")
                Return oENRespuestaConfirmacion
            End If


            'Validaciones
            Dim strAutorizacion As String = ""
            ' On failure, strMensaje is only logged, and the caller sees strAutorizacion as the
            ' description instead.
            If LNModuloGeneral.EstaAutenticado(RucEmpresa, _
                                               oENPeticionConfirmacion, _
                                               strMensaje, _
                                               strAutorizacion) = False Then
                log.Error(strMensaje)
                oENRespuestaConfirmacion.Descripcion = strAutorizacion
                log.Info("Proceso terminado.")
                Return oENRespuestaConfirmacion
            End If

            ' The mail result is only logged. A failed send does not stop the confirmation lookup
            ' that follows.
            If oLPMensajes.MailConfirmarEstado(oENPeticionConfirmacion) = True Then
                log.Info("Correo enviado")
            Else
                log.Info("Correo no enviado")
            End If

            Dim oLnConsultaEstadoComprobante As New DLL_LogicaNegocio.LnConsultaEstadoComprobante
            oENRespuestaConfirmacion = oLnConsultaEstadoComprobante.ListarConfirmacionComprobante(oENMaestrosActivos, oENPeticionConfirmacion)
            ' A Nothing result is replaced with a new response marked Respuesta True and "Error no
            ' controlado". This is the same shape the Catch below returns.
            If oENRespuestaConfirmacion Is Nothing Then
                log.Error("Retorno del metodo con nothing")
                oENRespuestaConfirmacion = New DLL_EntidadNegocio.ENRespuestaConfirmacion
                oENRespuestaConfirmacion.Respuesta = True
                oENRespuestaConfirmacion.Descripcion = "Error no controlado"
            End If
            log.Info("Proceso terminado.")
            Return oENRespuestaConfirmacion

        Catch ex As Exception
            ' Any exception after the configuration load ends here. The caller gets a fresh
            ' response rather than whatever partial state existed.
            log.Error("Catch: " & ex.Message, ex)
            log.Info("Proceso terminado.")
            oENRespuestaConfirmacion = New DLL_EntidadNegocio.ENRespuestaConfirmacion
            oENRespuestaConfirmacion.Respuesta = True
            oENRespuestaConfirmacion.Descripcion = "Error no controlado"
            Return oENRespuestaConfirmacion
        End Try

    End Function
    ''' <summary>
    ''' This method and the next four each create a new controller per call and return its result
    ''' unchanged, with no culture, configuration or authentication step here.
    ''' </summary>
    Public Function ConfirmarRespuestaComprobante(ByVal oSolicitud As ENSConfirmarRespuestaComprobante) As ENRConfirmarRespuestaComprobante

        Dim oBController As New ConfirmarRespuestaComprobante()
        Return oBController.ConfirmarRespuestaComprobante(oSolicitud)

    End Function

    Public Function ConfirmarRespuestaResumen(ByVal oSolicitud As ENSConfirmarRespuestaResumen) As ENRConfirmarRespuestaResumen

        Dim oBController As New ConfirmarRespuestaResumen()
        Return oBController.ConfirmarRespuestaResumen(oSolicitud)

    End Function

    Public Function ConsultarXMLComprobante(ByVal oSolicitud As DLL_EntidadNegocio.ConsultarXML.ENSConsultarXMLComprobante) As ENRConsultarXMLComprobante

        Dim oBController As New ConsultarRespuestaSunatXML()
        Return oBController.ConsultarXMLComprobante(oSolicitud)

    End Function

    Public Function ConsultarRespuestaComprobante(ByVal oSolicitud As DLL_EntidadNegocio.ConsultarRespuestaComprobante.ENSConsultarRespuestaComprobante) As DLL_EntidadNegocio.ConsultarRespuestaComprobante.ENRConsultarRespuestaComprobante

        Dim oBController As New ConsultarRespuestaComprobante()
        Return oBController.ConsultarRespuestaComprobante(oSolicitud)

    End Function

    Public Function ConsultarRespuestaResumen(ByVal oSolicitud As DLL_EntidadNegocio.ConsultarRespuestaResumen.ENSConsultarRespuestaResumen) As DLL_EntidadNegocio.ConsultarRespuestaResumen.ENRConsultarRespuestaResumen

        Dim oBController As New ConsultarRespuestaResumen()
        Return oBController.ConsultarRespuestaResumen(oSolicitud)

    End Function

    ''' <summary>
    ''' Uses the class-level oADComprobante instance rather than creating a new one, so it shares
    ''' that object with any other member of the class that uses the field.
    ''' </summary>
    Public Function ValidarCorteResumenDiario(ByVal ruc As String) As Boolean
        Return oADComprobante.ValidarCorteResumenDiario(ruc)
    End Function


    ''' <summary>
    ''' Delegates entirely to a new LNEstadoCorreo and returns its response as is.
    ''' </summary>
    Public Function ConfirmaEstadoCorreo(ByVal enConfirmaEstadoCorreo As DLL_EntidadNegocio.ENConfirmaEstadoCorreo) As ENRespuestaConfirmaEstadoCorreo
        Dim oLNEstadoCorreo As New LNEstadoCorreo
        Return oLNEstadoCorreo.ConfirmaEstadoCorreo(enConfirmaEstadoCorreo)
    End Function

    ''' <summary>
    ''' Returns the stored XML of a receipt, or of a summary when IndicadorComprobante is not 1, or
    ''' Nothing with the reason in Cadena. The XML is written to the ProcesaOk folder, read back as
    ''' bytes and deleted. On success, Cadena is left as an empty string.
    ''' </summary>
    Public Function Obtener_XML(ByVal oENPeticion As DLL_EntidadNegocio.ENPeticion, ByRef Cadena As String) As DLL_EntidadNegocio.ENRespuestaXML
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
        Dim strTipoComprobante As String = String.Empty
        Dim Existe As Boolean = True
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        'Validacion de archivos de configuracion
        Try
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return Nothing
            End If
        Catch ex As Exception
            Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return Nothing
        End Try

        ' Cadena is handed to CargarClase, so on failure the caller receives whatever message that
        ' call leaves there.
        If ADComprobante.CargarClase(Me.oENxmlFACT, Cadena) = False Then
            Return Nothing
        End If

        log.Info(CapturarParametros(Nothing, oENPeticion, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        Dim Proceso As String = "Obtener_XML"
        Dim RucEmpresa As String = ""
        Dim oLPMensajes As New LPMensajes
        Dim strMensaje As String = ""
        Dim oListaRespuesta As New List(Of ENRespuestaResumen)

        Try

            ' ParamConfRutaProcesaOk is a shared member, not an instance field. It is reassigned
            ' from this call's configuration before the folder check and file writes use it.
            Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk = oENxmlFACT.RutaProcesaOk
            ' An indicator of 0 is treated as a single receipt. Any other value except 1, for
            ' example 2, skips this block and falls through to the summary branch below.
            If oENPeticion.IndicadorComprobante = 0 Or oENPeticion.IndicadorComprobante = 0 Then
                oENPeticion.IndicadorComprobante = 1

            End If

            If oENPeticion.IndicadorComprobante = 1 Then
                Dim oLNMaestroActivo As New LNMaestroActivo
                Dim oENMaestrosActivos As New ENMaestrosActivos
                ' Resolves the company's active masters. Their IdEmpresa and TipoDocumento flag
                ' drive the lookup key built below.
                If oLNMaestroActivo.MaestrosActivados(oENPeticion.Ruc, oENMaestrosActivos, Cadena) = False Then
                    Cadena = "Error: " & Cadena
                    log.Info(Cadena)
                    log.Info("Proceso terminado.")
                    Return Nothing
                End If

                Dim strAutorizacion As String = ""
                ' The authentication message is logged first, and then Cadena is overwritten with
                ' strAutorizacion, which is what the caller receives.
                If LNModuloGeneral.EstaAutenticado(oENPeticion.Ruc, _
                                                   oENPeticion, _
                                                   Cadena, _
                                                   strAutorizacion) = False Then
                    log.Error(Cadena)
                    log.Info("Proceso terminado.")
                    Cadena = strAutorizacion

                    Return Nothing
                End If

                ' The lookup key is serie, numero and type from the request, plus the company id
                ' from the active masters.
                Dim oENComprobante As New Libreria.XML.Facturacion.ENComprobante
                oENComprobante.Serie = oENPeticion.Serie
                oENComprobante.Numero = oENPeticion.Numero
                oENComprobante.TipoComprobante = oENPeticion.TipoComprobante
                oENComprobante.IdEmpresa = oENMaestrosActivos.IdEmpresa
                ' When the company's TipoDocumento flag is set, the caller's type code is
                ' translated through ListarCodxEq. The original value is kept in
                ' strTipoComprobante for the error text, giving, for example, "Comprobante:
                ' F001-15; Error: El valor XX no se encuentra registrado."
                If oENMaestrosActivos.TipoDocumento = True Then
                    Try
                        strTipoComprobante = oENComprobante.TipoComprobante
                        oENComprobante.TipoComprobante = oLNTipoComprobante.ListarCodxEq(oENPeticion.Ruc, oENPeticion.TipoComprobante)
                        ' A Nothing result makes ToString throw. The Catch then returns the same
                        ' not-registered message, so an empty and a Nothing mapping look identical
                        ' to the caller.
                        If oENComprobante.TipoComprobante.ToString = String.Empty Then
                            Cadena = "Comprobante: " & oENPeticion.Serie & "-" & oENPeticion.Numero & "; Error: El valor " & strTipoComprobante.ToString & " no se encuentra registrado."
                            log.Error(Cadena)
                            log.Info("Proceso terminado.")
                            Return Nothing
                        End If
                    Catch ex As Exception
                        Cadena = "Comprobante: " & oENPeticion.Serie & "-" & oENPeticion.Numero & "; Error: El valor " & strTipoComprobante.ToString & " no se encuentra registrado."
                        log.Error(Cadena, ex)
                        log.Info("Proceso terminado.")
                        Return Nothing
                    End Try
                End If

                Dim oLnComprobante As New DLL_LogicaNegocio.LNComprobante

                ' ArchivoXML, NombreArchivoXML and CodigoCliente are read from oENComprobante
                ' after this call and are not set before it, so this call is what must populate
                ' them.
                oLnComprobante.ListarXML(oENComprobante)

                ' The ProcesaOk folder is checked only after the lookup. A missing folder returns
                ' Nothing before any write is attempted.
                If Not System.IO.Directory.Exists(Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk) Then
                    Cadena = "No existe la ruta de ProcesaOk"
                    log.Info(Cadena)
                    log.Info("Proceso terminado.")
                    Return Nothing
                End If

                ' A Nothing ArchivoXML after the lookup is the only signal that the receipt was
                ' not found.
                If oENComprobante.ArchivoXML Is Nothing Then
                    Cadena = "No se encuentra registrado el comprobante solicitado."
                    log.Info(Cadena)
                    log.Info("Proceso terminado.")
                    Return Nothing
                End If

                Dim oClsUtil As New ADComprobante
                ' StreamReader decodes the stored bytes as UTF-8 unless a byte order mark names
                ' another encoding.
                Dim strm As Stream = New MemoryStream(oENComprobante.ArchivoXML)
                Dim loStreamReader As New StreamReader(strm)
                Dim lcXMLCniv As String = loStreamReader.ReadToEnd.Trim()
                ' Embedded NUL characters are stripped and the text trimmed again, so padding in
                ' the stored bytes does not reach the file.
                Dim xmlLimpio As String = lcXMLCniv.Replace(Chr(0), "").Trim
                Dim oENRespuestaXML As New ENRespuestaXML
                Try
                    ' The comparison trims and upper-cases CodigoCliente, so " utf" also matches.
                    ' Encoding.UTF8 writes a byte order mark, while the overload without an
                    ' encoding writes UTF-8 without one. The returned bytes therefore differ only
                    ' in that preamble.
                    If oENComprobante.CodigoCliente.Trim().ToUpper() = "UTF" Then
                        System.IO.File.WriteAllText(ParamConfRutaProcesaOk & "\" & oENComprobante.NombreArchivoXML, xmlLimpio, System.Text.Encoding.UTF8)
                    Else
                        System.IO.File.WriteAllText(ParamConfRutaProcesaOk & "\" & oENComprobante.NombreArchivoXML, xmlLimpio)
                    End If
                    oENRespuestaXML.NombreXML = oENComprobante.NombreArchivoXML
                    ' The response bytes come from the file just written, not from ArchivoXML.
                    ' They therefore reflect the cleaning and the chosen encoding.
                    oENRespuestaXML.ArchivoXML = System.IO.File.ReadAllBytes(ParamConfRutaProcesaOk & "\" & oENComprobante.NombreArchivoXML)
                    ' The retrieval is recorded only after the bytes were read back. If the write
                    ' or read fails, this call is skipped, and the outer handler returns Nothing.
                    oLnComprobante.ActualizarObtencionXML(oENComprobante)
                    ' An empty Cadena is how a successful call is reported to the caller.
                    Cadena = ""
                    ' The file in ProcesaOk is only a temporary copy and is removed once its bytes
                    ' are held in the response.
                    If System.IO.File.Exists(ParamConfRutaProcesaOk & "\" & oENComprobante.NombreArchivoXML) = True Then
                        System.IO.File.Delete(ParamConfRutaProcesaOk & "\" & oENComprobante.NombreArchivoXML)
                    End If
                Catch ex As Exception
                    ' The path and message are logged before rethrowing. The outer Catch then
                    ' returns Nothing with "Error en el archivo XML".
                    log.Info(ParamConfRutaProcesaOk & "\" & oENComprobante.NombreArchivoXML & ":  " & ex.Message)
                    Throw
                End Try

                log.Info("Proceso terminado.")

                Return oENRespuestaXML
            End If

            '----------------------------------------------------
            'RESUMEN
            '----------------------------------------------------
            Dim strAutorizacionResumen As String = ""
            ' The summary branch checks authentication but does not resolve active masters, so no
            ' company id or type translation is applied here.
            If LNModuloGeneral.EstaAutenticado(oENPeticion.Ruc, _
                                               oENPeticion, _
                                               Cadena, _
                                               strAutorizacionResumen) = False Then
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Cadena = strAutorizacionResumen

                Return Nothing
            End If

            Dim oLnComprobante2 As New DLL_LogicaNegocio.LNComprobante
            ' The "01" argument selects the XML variant of the provider query. Obtener_PDF passes
            ' "02" for the printed file.
            Dim dtPDF_XML_Respuesta2 As DataTable = oLnComprobante2.ObternerPDF_XML_Proveedor(oENPeticion, "01")


            Dim oENRespuestaPDF2 As New DLL_EntidadNegocio.ENRespuestaPDF
            ' Rows(0) is read without a row count check. An empty table raises an exception that
            ' the outer Catch turns into "Error en el archivo XML".
            Dim nombreArchivoXml As String = dtPDF_XML_Respuesta2.Rows(0).Item("NombreArchivo").ToString()
            Dim bytesXml As Byte() = CType(dtPDF_XML_Respuesta2.Rows(0).Item("Archivo"), Byte())
            Dim strm2 As Stream = New MemoryStream(bytesXml)
            Dim loStreamReader2 As New StreamReader(strm2)
            Dim contenidoXml As String = loStreamReader2.ReadToEnd.Trim()
            Dim xml2 As String = contenidoXml.Replace(Chr(0), "").Trim
            ' The summary XML is written with Encoding.UTF8 regardless of any client code, so it
            ' carries a byte order mark.
            System.IO.File.WriteAllText(Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk & "\" & nombreArchivoXml, xml2, System.Text.Encoding.UTF8)



            Dim oENRespuestaXML2 As New ENRespuestaXML
            Try
                oENRespuestaXML2.NombreXML = nombreArchivoXml
                ' As in the receipt branch, the bytes are read back from disk and the temporary
                ' file is deleted before success is reported.
                oENRespuestaXML2.ArchivoXML = System.IO.File.ReadAllBytes(Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk & "\" & nombreArchivoXml)
                If System.IO.File.Exists(Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk & "\" & nombreArchivoXml) = True Then
                    System.IO.File.Delete(Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk & "\" & nombreArchivoXml)
                End If
                Cadena = ""
            Catch ex As Exception
                log.Info(Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk & "\" & nombreArchivoXml & ":  " & ex.Message)
                Throw
            End Try

            log.Info("Proceso terminado.")

            Return oENRespuestaXML2

        Catch ex As Exception
            ' Every unhandled failure in either branch, including the rethrows above, returns
            ' Nothing with this fixed message. The detail is kept only in the log.
            Cadena = "Error en el archivo XML"
            log.Error(Cadena, ex)
            log.Info("Proceso terminado.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored printed representation of a receipt or summary, or Nothing with the
    ''' reason in Cadena. The receipt branch needs an internal receipt id and a row that passes the
    ''' checks below. The summary branch reads the provider query directly.
    ''' </summary>
    Public Function Obtener_PDF(ByVal oENPeticion As DLL_EntidadNegocio.ENPeticion, ByRef Cadena As String) As DLL_EntidadNegocio.ENRespuestaPDF
        Dim empresa As Integer

        'Instancia desde la capa de entidad
        Dim oENComprobante As New Libreria.XML.Facturacion.ENComprobante
        Dim oLnComprobante As New DLL_LogicaNegocio.LNComprobante
        Dim oENComprobante1 As New Libreria.XML.Facturacion.ENComprobante
        Dim arrPDF As Byte()
        Dim NombrePDF As String = ""

        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
        Dim strTipoComprobante As String = String.Empty
        Dim Existe As Boolean = True
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        'Validacion de archivos de configuracion
        Try
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return Nothing
            End If
        Catch ex As Exception
            Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return Nothing
        End Try

        If ADComprobante.CargarClase(Me.oENxmlFACT, Cadena) = False Then
            Return Nothing
        End If

        log.Info(CapturarParametros(Nothing, oENPeticion, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        Dim Proceso As String = "Obtener_PDF"
        Dim RucEmpresa As String = ""
        Dim oLPMensajes As New LPMensajes
        ' In VB, comparing a String to Nothing with = is true for both Nothing and "". Both cases,
        ' and a zero-length value, leave RucEmpresa as "", which is used only in messages here.
        If oENPeticion.Ruc = Nothing Then
            RucEmpresa = ""
        Else
            If oENPeticion.Ruc.Length > 0 Then
                RucEmpresa = oENPeticion.Ruc.ToString()
            Else
                RucEmpresa = ""
            End If
        End If
        Dim strMensaje As String = ""
        Dim oListaRespuesta As New List(Of ENRespuestaResumen)

        Try
            'Comprobante
            If oENPeticion.IndicadorComprobante = 0 Or oENPeticion.IndicadorComprobante = 0 Then
                ' As in Obtener_XML, an indicator of 0 becomes 1. Any value other than 1 goes to
                ' the summary branch.
                oENPeticion.IndicadorComprobante = 1

            End If

            If oENPeticion.IndicadorComprobante = 1 Then
                Dim oLNMaestroActivo As New LNMaestroActivo
                Dim oENMaestrosActivos As New ENMaestrosActivos
                If oLNMaestroActivo.MaestrosActivados(oENPeticion.Ruc, oENMaestrosActivos, Cadena) = False Then
                    Cadena = "Error:" & Cadena
                    log.Info(Cadena)
                    log.Info("Proceso terminado.")
                    Return Nothing
                End If

                Dim strAutorizacion As String = ""
                If LNModuloGeneral.EstaAutenticado(oENPeticion.Ruc, _
                                                   oENPeticion, _
                                                   Cadena, _
                                                   strAutorizacion) = False Then
                    log.Error(Cadena)
                    log.Info("Proceso terminado.")
                    Cadena = strAutorizacion

                    Return Nothing
                End If

                empresa = oENMaestrosActivos.IdEmpresa

                oENComprobante1.Serie = oENPeticion.Serie
                oENComprobante1.Numero = oENPeticion.Numero
                oENComprobante1.TipoComprobante = oENPeticion.TipoComprobante
                oENComprobante1.IdEmpresa = oENMaestrosActivos.IdEmpresa

                empresa = oENComprobante1.IdEmpresa

                If oENMaestrosActivos.TipoDocumento = True Then
                    Try
                        strTipoComprobante = oENComprobante1.TipoComprobante
                        ' Same type translation as in Obtener_XML. When TipoDocumento is set, the
                        ' stored type code replaces the caller's code before the id lookup.
                        oENComprobante1.TipoComprobante = oLNTipoComprobante.ListarCodxEq(oENPeticion.Ruc, oENPeticion.TipoComprobante)
                        If oENComprobante1.TipoComprobante.ToString = String.Empty Then
                            Cadena = "Comprobante: " & oENPeticion.Serie & "-" & oENPeticion.Numero & "; Error: El valor " & strTipoComprobante.ToString & " no se encuentra registrado."
                            log.Error(Cadena)
                            log.Info("Proceso terminado.")
                            Return Nothing
                        End If
                    Catch ex As Exception
                        Cadena = "Comprobante: " & oENPeticion.Serie & "-" & oENPeticion.Numero & "; Error: El valor " & strTipoComprobante.ToString & " no se encuentra registrado."
                        log.Error(Cadena, ex)
                        log.Info("Proceso terminado.")
                        Return Nothing
                    End Try
                End If

                Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk = oENxmlFACT.RutaProcesaOk
                ' A result of 0 means no receipt matches serie, numero, type and company, and the
                ' method stops before querying the representation.
                Dim intIdComprobante As Integer = oLnComprobante.ObtenerIdComprobante(oENComprobante1)
                If intIdComprobante = 0 Then
                    Cadena = "No se puede obtener la representación impresa Empresa: " & RucEmpresa
                    log.Info(Cadena)
                    log.Info("Proceso terminado.")

                    Return Nothing
                End If

                Dim dtPDF_XML_Respuesta As New DataTable
                ' A separate entity carries only the id, the fixed type "CO" and search option 0
                ' for the representation query. The request's own type is not used here.
                oENComprobante.IdComprobante = intIdComprobante
                oENComprobante.TipoComprobante = "CO"
                oENComprobante.OpcionBuscar = 0
                dtPDF_XML_Respuesta = oLnComprobante.ObternerPDF(oENComprobante)
                ' An empty table means the receipt exists but no printed representation has been
                ' stored for it yet.
                If dtPDF_XML_Respuesta.Rows.Count = 0 Then
                    Cadena = "Aún no se ha generado la representacion impresa"
                    log.Info(Cadena)
                    log.Info("Proceso terminado.")

                    Return Nothing
                End If

                Dim oENRespuestaPDF As New DLL_EntidadNegocio.ENRespuestaPDF
                ' The row is accepted only with a non-blank NombreArchivo, IdSeguimiento of at
                ' least 1 and a numeric TipoComprobante column of at least 1. For example,
                ' IdSeguimiento "0" gives "01:F001-5; Error: No se pudo obtener la representacion
                ' impresa Empresa: …". A non-numeric value makes CInt throw into the outer Catch.
                If dtPDF_XML_Respuesta.Rows(0).Item("NombreArchivo").ToString.Trim.Length > 0 _
                    AndAlso dtPDF_XML_Respuesta IsNot Nothing _
                    AndAlso dtPDF_XML_Respuesta.Rows.Count >= 1 _
                    AndAlso CInt(dtPDF_XML_Respuesta.Rows(0).Item("IdSeguimiento").ToString()) >= 1 _
                    AndAlso CInt(dtPDF_XML_Respuesta.Rows(0).Item("TipoComprobante").ToString()) >= 1 Then
                    oENComprobante.NombreArchivoXML = dtPDF_XML_Respuesta.Rows(0).Item("NombreArchivo").ToString()
                    ' The column is cast straight to a byte array. A DBNull value would throw and
                    ' end in the outer Catch.
                    arrPDF = CType(dtPDF_XML_Respuesta.Rows(0).Item("ArchivoRepresentacion"), Byte())
                Else
                    Cadena = oENPeticion.TipoComprobante & ":" & oENPeticion.Serie & "-" & oENPeticion.Numero & "; Error: No se pudo obtener la representacion impresa Empresa: " & RucEmpresa

                    log.Error(Cadena)
                    log.Info("Proceso terminado.")

                    Return Nothing
                End If

                ' The PDF name comes from the row's NombreArchivo, staged in NombreArchivoXML.
                oENRespuestaPDF.NombrePDF = oENComprobante.NombreArchivoXML

                oENRespuestaPDF.ArchivoPDF = arrPDF

                Cadena = ""
                log.Info("Proceso terminado.")

                Return oENRespuestaPDF
            End If

            '----------------------------------------------------
            'RESUMEN
            '----------------------------------------------------

            Dim strAutorizacionResumen As String = ""
            If LNModuloGeneral.EstaAutenticado(oENPeticion.Ruc, _
                                               oENPeticion, _
                                               Cadena, _
                                               strAutorizacionResumen) = False Then
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Cadena = strAutorizacionResumen

                Return Nothing
            End If

            ' The "02" argument selects the printed-file variant of the provider query used by the
            ' summary branch.
            Dim dtPDF_XML_Respuesta2 As DataTable = oLnComprobante.ObternerPDF_XML_Proveedor(oENPeticion, "02")
            Dim oENRespuestaPDF2 As New DLL_EntidadNegocio.ENRespuestaPDF

            ' Unlike the XML summary branch, this one checks for rows first and returns a
            ' descriptive message when none exist.
            If dtPDF_XML_Respuesta2.Rows.Count > 0 Then
                NombrePDF = dtPDF_XML_Respuesta2.Rows(0).Item("NombreArchivo").ToString()
                arrPDF = CType(dtPDF_XML_Respuesta2.Rows(0).Item("Archivo"), Byte())

            Else
                Cadena = oENPeticion.TipoComprobante & ":" & oENPeticion.Serie & "-" & oENPeticion.Numero & "; Error: No se pudo obtener la representacion impresa Empresa: " & RucEmpresa

                log.Error(Cadena)
                log.Info("Proceso terminado.")

                Return Nothing
            End If

            oENRespuestaPDF2.NombrePDF = NombrePDF
            oENRespuestaPDF2.ArchivoPDF = arrPDF

            Cadena = ""
            log.Info("Proceso terminado.")

            Return oENRespuestaPDF2

        Catch ex As Exception
            ' The message combines the request's type, serie and numero with the exception text,
            ' for example "01:F001-5; Error: <message>.".
            Cadena = oENPeticion.TipoComprobante & ":" & oENPeticion.Serie & "-" & oENPeticion.Numero & "; Error: " & ex.Message.ToString() & "."
            log.Error(Cadena, ex)
            log.Info("Proceso terminado.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports a receipt's status through ByRef outputs and returns True only when a status row is
    ''' found. Configuration, master or authentication failures return False. strError is passed
    ''' ByVal, so messages placed in it stay local to this method.
    ''' </summary>
    Public Function Obtener_ResultadosComprobante(ByVal Comprobantes As Libreria.XML.Facturacion.ENComprobante, ByRef Rechazo As Boolean, ByRef FechaOtorgamiento As DateTime, ByRef RptCDR As String, ByRef Rpt_Anulacion As Boolean, ByVal strError As String) As Boolean
        ' The function name holds the result, and both Exit Function and the final Return hand
        ' back whatever value it has at that point.
        Obtener_ResultadosComprobante = False
        oENxmlFACT.RutaXml = System.AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        RptCDR = ""
        Try
            log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Comprobantes, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
            If File.Exists(oENxmlFACT.RutaXml) = True Then
                ' The result of CargarClase is not checked here, so the method continues even if
                ' loading fails.
                DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, strError)
            Else
                strError = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                log.Info("Proceso terminado.")
                ' Return Nothing in a Boolean function yields False.
                Return Nothing
            End If

            Dim oLNMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos
            ' Null key fields on the caller's object are replaced with "" in place. The caller's
            ' instance is modified, not a copy.
            If Comprobantes.Ruc Is Nothing Then
                Comprobantes.Ruc = ""
            End If
            If Comprobantes.Serie Is Nothing Then
                Comprobantes.Serie = ""
            End If
            If Comprobantes.Numero Is Nothing Then
                Comprobantes.Numero = ""
            End If
            If Comprobantes.TipoComprobante Is Nothing Then
                Comprobantes.TipoComprobante = ""
            End If
            If oLNMaestroActivo.MaestrosActivados(Comprobantes.Ruc, oENMaestrosActivos, strError) = False Then
                strError = "Error:" & strError
                log.Info(strError)
                log.Info("Proceso terminado.")
                Return Nothing
            End If

            Dim strAutorizacion As String = ""
            If LNModuloGeneral.EstaAutenticado(Comprobantes.Ruc, _
                                               Comprobantes, _
                                               strError, _
                                               strAutorizacion) = False Then
                log.Error(strError)
                log.Info("Proceso terminado.")
                strError = strAutorizacion
                Return Nothing
            End If

        Catch ex As Exception
            strError = "Archivo de Configuracion; " & ex.Message
            log.Info("Proceso terminado.")
            Return Nothing
        End Try

        Dim oENComprobante As New Libreria.XML.Facturacion.ENComprobante
        ' This local declaration shadows the class-level oADComprobante field used by
        ' ValidarCorteResumenDiario.
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim oComprobante As Libreria.XML.Facturacion.ENComprobante = Comprobantes
        oENComprobante.Ruc = oComprobante.Ruc
        oENComprobante.Serie = oComprobante.Serie
        oENComprobante.Numero = oComprobante.Numero
        oENComprobante.TipoComprobante = oComprobante.TipoComprobante
        Dim dtTable As DataTable
        Try
            dtTable = oADComprobante.Obtener_EstadoComprobante(oENComprobante)
            ' With no rows, the result stays False. RptCDR stays "", and Rechazo,
            ' FechaOtorgamiento and Rpt_Anulacion keep the values the caller passed in.
            If dtTable.Rows.Count >= 1 Then
                If dtTable.Rows(0).Item("Otorgado").ToString() = "1" Then
                    ' The text is converted to DateTime using the thread's current culture. This
                    ' method does not set the culture itself, so it uses whatever the thread
                    ' already has, such as the es-PE yyyy/MM/dd setup left by the other methods
                    ' here.
                    FechaOtorgamiento = dtTable.Rows(0).Item("FechaOtorgado").ToString()
                Else
                    ' Nothing assigned to a DateTime gives its default value, midnight of 1
                    ' January of year 1.
                    FechaOtorgamiento = Nothing
                End If
                If dtTable.Rows(0).Item("Rechazo").ToString() = "1" Then
                    Rechazo = True
                Else
                    Rechazo = False
                End If
                ' A non-empty CDR forces Rpt_Anulacion to False. The RsptAnulacion column is
                ' consulted only when CDR is empty. For example, CDR "" with RsptAnulacion "1"
                ' gives RptCDR "" and Rpt_Anulacion True.
                RptCDR = dtTable.Rows(0).Item("CDR").ToString
                If RptCDR.Length >= 1 Then
                    Rpt_Anulacion = False
                Else
                    RptCDR = ""
                    ' Only the exact text "0" means False. Any other value, including an empty
                    ' string, sets Rpt_Anulacion to True.
                    If dtTable.Rows(0).Item("RsptAnulacion").ToString = "0" Then
                        Rpt_Anulacion = False
                    Else
                        Rpt_Anulacion = True
                    End If

                End If
                Obtener_ResultadosComprobante = True
            End If
            log.Info("Comprobante; " & oComprobante.TipoComprobante & oComprobante.Serie & "-" & oComprobante.Numero)

            log.Info("Proceso terminado.")
        Catch ex As Exception
            log.Error("Comprobante; " & oComprobante.Serie & "-" & oComprobante.Numero & " (" & ex.Message & ")", ex)
            log.Info("Proceso terminado.")
            ' On a lookup exception, Exit Function returns the current result, which is still
            ' False unless the row had already been processed.
            Exit Function
        End Try
        ' Clearing the local reference has no effect on the caller's Comprobantes object.
        oComprobante = Nothing
        Return Obtener_ResultadosComprobante

    End Function
#End Region

End Class

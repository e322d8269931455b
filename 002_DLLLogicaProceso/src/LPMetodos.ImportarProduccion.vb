' Registers attachments on an invoice, records grants of invoices, and forwards invoice e-mail
' resends to the business layer, returning a response object in every case. The two registration
' methods follow the same order. They set the thread culture, load ConfiguracionBD.xml into the
' shared oENxmlFACT, and log the request. Next they check that the company is active and the
' caller is authenticated, send a notification mail, and then do their own validation and
' persistence through LNComprobante. Each failure returns early with a negative code and a
' message. RegistrarAdjunto also appends the serialized response to a per-invoice log prefix
' before every exit.
Imports DLL_EntidadNegocio
Imports DLL_LogicaNegocio
Imports log4net
Imports DLL_AccesoDatos
Imports Libreria.XML.Facturacion
Imports System.IO

Partial Public Class LPMetodos

    ''' <summary>
    ''' Returns Codigo 1 when every attachment is stored and 2 when some are stored and others
    ''' rejected. It returns -2 for business rejections or a failed save, and -1 for configuration,
    ''' activation, authentication, logging or unexpected errors. Archivos lists each rejected file
    ''' with its reason. If ListaAdjunto is empty and nothing fails, neither Codigo nor Descripcion
    ''' is set, so the response keeps the values a new ENRRegistrarAdjunto holds.
    ''' </summary>
    Public Function RegistrarAdjunto(ByVal oentidad As ENSRegistrarAdjunto) As ENRRegistrarAdjunto
        Dim mensaje As String = ""
        Dim ext As String = ""
        ' Fixes the thread culture to es-PE with "." as the decimal separator, "," as the group
        ' separator and yyyy/MM/dd dates, so formatting and parsing done later on this thread do
        ' not depend on server settings. These settings stay on the thread after the method
        ' returns.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
        Dim oLNComprobante As New LNComprobante
        Dim oADEmpresa As New ADEmpresa
        Dim oENRRA = New ENRRegistrarAdjunto
        Dim strOperacion = "Registrar_Archivos_Adjuntos_Internos"
        Dim strRucEmisor As String = ""
        Dim oLPMensajes As New LPMensajes
        Dim CadenaLogs As String = ""

        ' Builds a key such as Ruc-Tipo-Serie-Numero followed by a space, skipping null parts.
        ' Each exit appends the JSON of the response to it and logs it as "Parametro Salida".
        If Not oentidad.Ruc Is Nothing Then CadenaLogs = oentidad.Ruc
        If Not oentidad.TipoComprobante Is Nothing Then CadenaLogs = CadenaLogs & "-" & oentidad.TipoComprobante
        If Not oentidad.Serie Is Nothing Then CadenaLogs = CadenaLogs & "-" & oentidad.Serie
        If Not oentidad.Numero Is Nothing Then CadenaLogs = CadenaLogs & "-" & oentidad.Numero
        CadenaLogs = CadenaLogs & " "
        Try


            '  Cargando parámetros de configuración desde archivo de BD Xml
            oENxmlFACT.RutaXml = System.AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
            ' Filled from the active-master lookup below and used later to check which file
            ' extensions the company allows.
            Dim IdEmpresa As Integer
            Try
                If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then

                    mensaje = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                    oENRRA.Codigo = -1
                    oENRRA.Descripcion = mensaje
                    ' Serialization is wrapped in its own Try, so a failure to serialize only puts
                    ' the exception text into the log and the response is still returned.
                    Try
                        CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                    Catch ex As Exception
                        CadenaLogs = CadenaLogs & " " & ex.Message.ToString()
                    End Try
                    log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                    Return oENRRA
                End If
            Catch ex As Exception
                mensaje = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                oENRRA.Codigo = -1
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex1 As Exception
                    CadenaLogs = CadenaLogs & " " & ex1.Message.ToString()
                End Try
                log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                Return oENRRA
            End Try


            ' Fills the shared oENxmlFACT from the XML file. The message that comes back is
            ' replaced by a fixed text before it goes to the client.
            If Not ADComprobante.CargarClase(oENxmlFACT, mensaje) Then
                mensaje = "El archivo de configuración se encuentra con datos erroneos"
                oENRRA.Codigo = -1
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex As Exception
                    CadenaLogs = CadenaLogs & " " & ex.Message.ToString()
                End Try
                log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                Return oENRRA
            End If
            ' Logs the incoming request, which is passed in the tenth position of
            ' CapturarParametros.
            log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, oentidad, Nothing, Nothing, Nothing, Nothing, Nothing))

            If Not oentidad.Ruc Is Nothing Then
                strRucEmisor = oentidad.Ruc.ToString()

            Else
                strRucEmisor = ""


            End If

            Dim oLNMaestroActivo = New LNMaestroActivo
            Dim oENMaestroActivo As New ENMaestrosActivos
            ' Loads the company's active-master settings, which supply IdEmpresa and the
            ' TipoDocumento flag used below. A null Ruc is sent as an empty string, and a failure
            ' returns -1.
            If Not oLNMaestroActivo.MaestrosActivados(strRucEmisor, oENMaestroActivo, mensaje) Then

                mensaje = "Error: " & mensaje
                log.Error(mensaje)
                oENRRA.Codigo = -1
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex As Exception
                    CadenaLogs = CadenaLogs & " " & ex.Message.ToString()
                End Try
                log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                log.Info("Proceso terminado.")
                Return oENRRA

            End If

            IdEmpresa = oENMaestroActivo.IdEmpresa
            Dim mensajeCliente As String = ""
            ' On failure the client receives mensajeCliente as the description, while mensaje
            ' is only logged.
            If Not LNModuloGeneral.EstaAutenticado(strRucEmisor, oentidad, mensaje, mensajeCliente) Then
                log.Error(mensaje)
                oENRRA.Codigo = -1
                oENRRA.Descripcion = mensajeCliente
                log.Info("Proceso terminado.")
                Return oENRRA
            End If

            Dim comprobanteClave As String = ""

            ' Writes one log line for each attachment name under the invoice key. A null list logs
            ' a single line with index 0, and any exception here ends the request with -1.
            Try
                If Not oentidad.Ruc Is Nothing Then
                    comprobanteClave = oentidad.Ruc.ToString()
                End If
                If Not oentidad.TipoComprobante Is Nothing Then
                    comprobanteClave = comprobanteClave & "-" & oentidad.TipoComprobante.ToString()
                End If
                If Not oentidad.Serie Is Nothing Then
                    comprobanteClave = comprobanteClave & "-" & oentidad.Serie.ToString()
                End If
                If Not oentidad.Numero Is Nothing Then
                    comprobanteClave = comprobanteClave & "-" & oentidad.Numero.ToString()
                End If
                If Not oentidad.ListaAdjunto Is Nothing Then
                    For i As Integer = 0 To oentidad.ListaAdjunto.Count - 1
                        If Not oentidad.ListaAdjunto(i).NombreAdjunto Is Nothing Then
                            log.Info(String.Format("Comprobante  {0} : Lista {1} ,nombre archivo {2} ", comprobanteClave, i.ToString(), oentidad.ListaAdjunto(i).NombreAdjunto))
                        Else
                            log.Info(String.Format("Comprobante  {0} : Lista {1} ,nombre archivo {2} ", comprobanteClave, i.ToString(), ""))
                        End If
                    Next
                Else
                    log.Info(String.Format("Comprobante  {0} : Lista {1} ,nombre archivo {2} ", comprobanteClave, "0", ""))


                End If
            Catch ex As Exception
                mensaje = "Error al inicializar los Log's" & ex.Message.ToString()
                oENRRA.Codigo = -1
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex2 As Exception
                    CadenaLogs = CadenaLogs & " " & ex2.Message.ToString()
                End Try
                log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                log.Error(mensaje, ex)
                Return oENRRA
            End Try

            ' Whether the notification mail was sent is only logged. The request goes on either
            ' way.
            If oLPMensajes.MailRegistrar_Archivos_Adjuntos_Internos(oentidad) Then
                log.Info("Correo enviado")
            Else
                log.Info("Correo no enviado")
            End If


            Dim dtEmpresa As New DataTable
            ' The company must exist by Ruc. No rows returns -2.
            dtEmpresa = oADEmpresa.Listar_xRuc(oentidad.Ruc)
            If Not dtEmpresa.Rows.Count > 0 Then
                mensaje = "Error: Ruc de Empresa no encontrado"
                log.Error(mensaje)
                oENRRA.Codigo = -2
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex2 As Exception
                    CadenaLogs = CadenaLogs & " " & ex2.Message.ToString()
                End Try
                log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                log.Info("Proceso terminado.")
                Return oENRRA
            End If


            'validación: validar si la empresa tiene activa la opción para adjuntar archivos
            Dim flagsAdjunto As String() = oLNComprobante.validar_Adjuntos(oentidad).Split(",")


            ' validar_Adjuntos returns comma-separated flags that are read by position. Index 0 is
            ' whether attachments are enabled, index 2 is whether the invoice exists and index 1
            ' is whether the referenced invoice accepts attachments. They are checked in that
            ' order, and the first "0" ends the request with -2.
            If flagsAdjunto(0) = "0" Then
                mensaje = "Empresa  no esta habilitada para adjuntos"
                log.Error(mensaje)
                oENRRA.Codigo = -2
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex2 As Exception
                    CadenaLogs = CadenaLogs & " " & ex2.Message.ToString()
                End Try
                log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                log.Info("Proceso terminado.")
                Return oENRRA
            End If
            If flagsAdjunto(2) = "0" Then
                mensaje = "Empresa " & oentidad.Ruc & " , el comprobante NO existe"
                log.Error(mensaje)
                oENRRA.Codigo = -2
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex2 As Exception
                    CadenaLogs = CadenaLogs & " " & ex2.Message.ToString()
                End Try
                log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                log.Info("Proceso terminado.")
                Return oENRRA
            End If
            If flagsAdjunto(1) = "0" Then
                mensaje = "Empresa " & oentidad.Ruc & " , el comprobante de referencia no admite adjuntos"
                log.Error(mensaje)
                oENRRA.Codigo = -2
                oENRRA.Descripcion = mensaje
                Try
                    CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                Catch ex2 As Exception
                    CadenaLogs = CadenaLogs & " " & ex2.Message.ToString()
                End Try
                log.Info(String.Format("Parámetro Salida {0} : ", CadenaLogs))
                log.Info("Proceso terminado.")
                Return oENRRA
            End If

            Dim strTipoComprobante As String = ""
            ' When the company has the TipoDocumento master active, the client's type code is
            ' replaced in the request by its stored equivalent. Later calls such as
            ' ValidarNombre_Adjunto and Registro_Adjuntos therefore see the translated code. The
            ' client's value is kept in strTipoComprobante for the error text. An empty
            ' translation or an exception returns -2.
            If oENMaestroActivo.TipoDocumento Then
                Try
                    strTipoComprobante = oentidad.TipoComprobante

                    oentidad.TipoComprobante = oLNTipoComprobante.ListarCodxEq(oentidad.Ruc, oentidad.TipoComprobante)
                    If oentidad.TipoComprobante = String.Empty Then
                        ' The log message includes the serie and number, while the client receives
                        ' a shorter message without them.
                        mensaje = "Comprobante: " & oentidad.Serie & "-" & oentidad.Numero & "; Error: El valor " & strTipoComprobante.ToString() & " no se encuentra registrado."
                        log.Error(mensaje)
                        mensaje = "Error: Tipo de Documento - El valor " & strTipoComprobante.ToString() & " no se encuentra registrado."
                        oENRRA.Codigo = -2
                        oENRRA.Descripcion = mensaje
                        Try
                            CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                        Catch ex2 As Exception
                            CadenaLogs = CadenaLogs & " " & ex2.Message.ToString()
                        End Try
                        log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                        log.Info("Proceso terminado.")
                        Return oENRRA

                    End If
                Catch ex As Exception

                    mensaje = "Comprobante: " & oentidad.Serie & "-" & oentidad.Numero & "; Error: El valor " & strTipoComprobante.ToString() & " no se encuentra registrado."
                    log.Error(mensaje)

                    mensaje = "Error: Tipo de Documento - El valor " & strTipoComprobante.ToString() & " no se encuentra registrado."
                    oENRRA.Codigo = -2
                    oENRRA.Descripcion = mensaje
                    Try
                        CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
                    Catch ex2 As Exception
                        CadenaLogs = CadenaLogs & " " & ex2.Message.ToString()
                    End Try
                    log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
                    log.Info("Proceso terminado.")
                    Return oENRRA

                End Try

            End If


            ''''''carga de Modgeneral
            ParamConfCertificado = oENxmlFACT.Certificado
            ' Copies the loaded configuration values into shared ParamConf* members of the class.
            ParamConfRutaProcesaOk = oENxmlFACT.RutaProcesaOk
            ParamConfCasillaOrigen = oENxmlFACT.CasillaOrigen
            ParamConfCasillaDestino = oENxmlFACT.CasillaDestino
            ParamConfRutaRptaProcesado = oENxmlFACT.RutaRptaProcesado
            ParamConfRutaRepositorio = oENxmlFACT.RutaRepositorio
            ParamConfArchivoXSD = oENxmlFACT.ArchivoXSD

            ' Holds only the accepted attachments. "item" is the 1-based position in the request,
            ' so with three files where the second is rejected the rows carry items 1 and 3.
            Dim dtFiles As DataTable = New DataTable

            dtFiles.Columns.Add(New DataColumn("item", GetType(Integer)))
            dtFiles.Columns.Add(New DataColumn("NombreArchivo", GetType(String)))
            dtFiles.Columns.Add(New DataColumn("Archivo", GetType(Byte())))
            dtFiles.Columns.Add(New DataColumn("Tamanio", GetType(Long)))


            ' The company limit is multiplied by 1024 and compared with file sizes in Kb. For a
            ' limit of 2, the cap is 2048 Kb, and a file of 3,145,728 bytes (3072 Kb) is rejected.
            Dim limiteKbEmpresa As Double = oLNComprobante.validar_TamañoMB_Empresa(oentidad.Ruc)
            limiteKbEmpresa = limiteKbEmpresa * 1024

            Dim listaAdjunto As List(Of String) = New List(Of String)
            Dim dtAdjunto As New DataTable
            Dim MensajeTamañoArchivo As String = ""

            Dim lsArchivosRepetidos As List(Of String) = New List(Of String)
            For i As Integer = 0 To oentidad.ListaAdjunto.Count - 1
                Dim strNombreArchivoRepetido As String = String.Empty
                ' Dividing with "/" gives a Double, so a file slightly over the cap, such as
                ' 2048.5 Kb, is still rejected. The comparison below is inclusive, so exactly 2048
                ' Kb passes.
                Dim dCapacidadArchivoKb As Double = oentidad.ListaAdjunto(i).ArchivoAdjunto.Length / 1024
                If dCapacidadArchivoKb <= limiteKbEmpresa Then
                    ' GetExtension returns the extension with its dot, such as ".pdf", or an empty
                    ' string when the name has none. The check below uses that empty case for a
                    ' separate message.
                    ext = Path.GetExtension(oentidad.ListaAdjunto(i).NombreAdjunto)
                    dtAdjunto = oLNComprobante.ValidarExtenciones(IdEmpresa, ext)
                    ' A count above zero in the first cell means the company allows this
                    ' extension.
                    If CInt(dtAdjunto.Rows(0)(0).ToString) > 0 Then
                        Dim enControl As Boolean = True
                        Dim bExisteNombre As Boolean = True
                        strNombreArchivoRepetido = oentidad.ListaAdjunto(i).NombreAdjunto
                        ' Doubling apostrophes keeps DataTable.Select's filter valid.
                        ' "O'Brien.pdf" becomes NombreArchivo='O''Brien.pdf'. This catches a name
                        ' repeated earlier in the same request.
                        enControl = dtFiles.Select(String.Format("NombreArchivo='{0}'", strNombreArchivoRepetido.Replace("'", "''"))).Length > 0
                        ' Checks the name against attachments already stored for this invoice.
                        bExisteNombre = oLNComprobante.ValidarNombre_Adjunto(oentidad, strNombreArchivoRepetido)

                        If enControl Or bExisteNombre Then
                            ' When a name is both repeated in the request and already stored, the
                            ' repeated-in-request reason is shown.
                            Dim strMensajeAdjunto As String = IIf(enControl, " , el nombre del archivo ya se encuentra incluído en la lista", " , el nombre del archivo ya se encuentra registrado")
                            listaAdjunto.Add(oentidad.ListaAdjunto(i).NombreAdjunto & strMensajeAdjunto)
                        Else
                            Dim dr As DataRow = dtFiles.NewRow
                            dr.Item("item") = i + 1
                            dr.Item("NombreArchivo") = oentidad.ListaAdjunto(i).NombreAdjunto
                            dr.Item("Archivo") = oentidad.ListaAdjunto(i).ArchivoAdjunto
                            dr.Item("Tamanio") = oentidad.ListaAdjunto(i).ArchivoAdjunto.Length
                            dtFiles.Rows.Add(dr)

                        End If
                    Else
                        If ext Is Nothing OrElse ext.Trim.Length = 0 Then
                            listaAdjunto.Add(oentidad.ListaAdjunto(i).NombreAdjunto & ", no tiene extensión ")
                        Else
                            listaAdjunto.Add(oentidad.ListaAdjunto(i).NombreAdjunto & ", tiene la extensión " & ext & " la cual no esta permitida")
                        End If
                    End If

                Else
                    ' Oversized files are rejected before any extension or name check, and the
                    ' message states the limit in Kb.
                    listaAdjunto.Add(oentidad.ListaAdjunto(i).NombreAdjunto & ", superó el límite de " & limiteKbEmpresa.ToString & " Kb")

                    MensajeTamañoArchivo = String.Format("La capacidad máxima por archivos es {0} Kb", limiteKbEmpresa)


                End If
            Next

            ' Persistence happens only when at least one file passed all checks. All accepted
            ' files go to Registro_Adjuntos in one call with the same request data.
            If dtFiles.Rows.Count > 0 Then

                Dim bRegitro As Boolean = oLNComprobante.Registro_Adjuntos(oentidad, dtFiles)

                If bRegitro Then
                    log.Info("Se registró correctamente " & oentidad.Ruc & "-" & oentidad.TipoComprobante & "-" & oentidad.Serie & "-" & oentidad.Numero)


                    If listaAdjunto.Count = 0 Then
                        oENRRA.Codigo = 1
                    Else
                        oENRRA.Codigo = 2
                    End If

                    ' The count comes from dtFiles, so it covers only the stored files. The
                    ' rejected ones are reported in Archivos.
                    oENRRA.Descripcion = (String.Format("Se Registraron {0} archivos Correctamente ", dtFiles.Rows.Count.ToString()))
                    oENRRA.Archivos = listaAdjunto

                Else
                    oENRRA.Codigo = -2
                    ' Appends the last value held in mensaje, which on this path comes from the
                    ' earlier checks rather than from Registro_Adjuntos.
                    oENRRA.Descripcion = "Error al Registrar :" & oentidad.Ruc & "-" & oentidad.TipoComprobante & "-" & oentidad.Serie & "-" & oentidad.Numero & "     " & mensaje
                    oENRRA.Archivos = listaAdjunto
                    log.Error("Comprobante: " & oentidad.TipoComprobante & " - " & oentidad.Serie & " - " & oentidad.Numero)

                End If
            Else
                ' Nothing was accepted. If anything was rejected the result is -2 with the
                ' reasons, and an empty request sets nothing here.
                If listaAdjunto.Count > 0 Then
                    oENRRA.Codigo = -2
                    oENRRA.Descripcion = "Archivos Denegados"
                    oENRRA.Archivos = listaAdjunto
                    log.Error("Error :" & oentidad.Ruc & "-" & oentidad.TipoComprobante & "-" & oentidad.Serie & "-" & oentidad.Numero & "     " & mensaje)
                End If
            End If
        Catch ex As Exception
            ' This handler logs the detail and returns Codigo -1 with a generic description.
            log.Error("Comprobante :" & oentidad.Ruc & "-" & oentidad.TipoComprobante & "-" & oentidad.Serie & "-" & oentidad.Numero & "   " & ex.Message.ToString())
            oENRRA.Codigo = -1
            oENRRA.Descripcion = "Error: Se presento inconvenientes en la solicitud"

        End Try
        ' This final log runs for successful requests and for those caught by the outer handler.
        ' Early returns have already logged their own output.
        Try
            CadenaLogs = CadenaLogs & " " & Newtonsoft.Json.JsonConvert.SerializeObject(oENRRA)
        Catch ex As Exception
            CadenaLogs = CadenaLogs & " " & ex.Message.ToString()
        End Try
        log.Info(String.Format("Parametro Salida {0} : ", CadenaLogs))
        log.Info("Proceso terminado.")
        Return oENRRA

    End Function

    ''' <summary>
    ''' Resultado starts at -1 and becomes 0 once the company is active and authenticated. After the
    ''' loop it is the number of invoices granted. Every early exit returns -1 or 0 with only
    ''' Mensaje set. ENComprobanteOtorgado is initialized to an empty list, so early exits never
    ''' return a null list.
    ''' </summary>
    Public Function RegistrarOtorgamiento(ByVal oENPeticionOtorgamiento As ENPeticionOtorgamiento) As ENRespuestaOtorgamiento
        Dim strOperacion = "RegistrarOtorgados"
        Dim CadenaLogs As String = "RegistrarOtorgados"
        Dim RucEmpresa As String = ""
        Dim oENRRA = New ENRespuestaOtorgamiento
        oENRRA.Resultado = -1
        oENRRA.ENComprobanteOtorgado = New List(Of ENComprobanteOtorgado)
        ' The thread culture is set the same way as in RegistrarAdjunto.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")

        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        Dim strMensaje As String = String.Empty
        Dim lsOK As Boolean = True
        '  Cargando parámetros de configuración desde archivo de BD Xml
        oENxmlFACT.RutaXml = System.AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        Try
            If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then

                oENRRA.Mensaje = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return oENRRA
            End If
        Catch ex As Exception

            oENRRA.Mensaje = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return oENRRA

        End Try

        Dim mensaje As String = ""
        ' A configuration file that exists but cannot be loaded is reported to the client with the
        ' same not-found message.
        If Not ADComprobante.CargarClase(oENxmlFACT, mensaje) Then
            oENRRA.Mensaje = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return oENRRA
        End If
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, oENPeticionOtorgamiento, Nothing, Nothing))

        If Not oENPeticionOtorgamiento.RucEmpresa Is Nothing Then
            RucEmpresa = oENPeticionOtorgamiento.RucEmpresa.ToString()

        Else
            RucEmpresa = ""

        End If

        Try
            Dim oLNMaestroActivo = New LNMaestroActivo
            Dim oENMaestroActivo As New ENMaestrosActivos
            'validar empresa activada
            If Not oLNMaestroActivo.MaestrosActivados(RucEmpresa, oENMaestroActivo, mensaje) Then
                log.Error(mensaje)
                oENRRA.Mensaje = mensaje
                Return oENRRA
            End If

            Dim mensajeCliente As String = ""
            ' On failure the client gets mensajeCliente, while the detailed mensaje goes only to
            ' the log.
            If Not LNModuloGeneral.EstaAutenticado(RucEmpresa, oENPeticionOtorgamiento, mensaje, mensajeCliente) Then
                log.Error(mensaje)
                oENRRA.Mensaje = mensajeCliente
                log.Info("Proceso terminado.")
                Return oENRRA
            End If

            Dim oLPMensajes = New LPMensajes
            ' As in RegistrarAdjunto, the mail result is only logged.
            If oLPMensajes.MailRegistrarOtorgados(oENPeticionOtorgamiento) Then
                log.Info("Correo enviado")

            Else
                log.Info("Correo no enviado")
            End If

            Dim lsComprobanteOtorgados As List(Of ENComprobanteOtorgado) = New List(Of ENComprobanteOtorgado)
            Dim oLNComprobante As LNComprobante = New LNComprobante

            Dim IdEmpresa As Short
            Dim oENComprobanteOtorgado As ENComprobanteOtorgado = New ENComprobanteOtorgado
            IdEmpresa = oENMaestroActivo.IdEmpresa

            Dim contadorFallidos As Integer = 0
            Dim contadorOk As Integer = 0
            oENRRA.Resultado = 0

            ' An empty list returns Resultado 0 with a message. A null list throws at Count and is
            ' caught by the outer handler, which returns -1.
            If oENPeticionOtorgamiento.ENComprobanteOtorgar.Count = 0 Then
                oENRRA.Mensaje = "No se enviaron Comprobantes a Otorgar"
                Return oENRRA
            End If

            ' Each invoice is granted on its own, so one failure does not stop the rest. A result
            ' with Registro False counts as failed but is still returned. An exception counts as
            ' failed and adds no entry, so the returned list can be shorter than the request.
            For i As Integer = 0 To oENPeticionOtorgamiento.ENComprobanteOtorgar.Count - 1
                Dim oENComprobanteOtorgar As ENComprobanteOtorgar = oENPeticionOtorgamiento.ENComprobanteOtorgar(i)
                oENComprobanteOtorgado = New ENComprobanteOtorgado
                Try
                    oENComprobanteOtorgado = oLNComprobante.OtorgarComprobante(oENComprobanteOtorgar, IdEmpresa)

                    If Not oENComprobanteOtorgado.Registro Then
                        contadorFallidos = contadorFallidos + 1
                    Else
                        contadorOk = contadorOk + 1
                    End If
                    lsComprobanteOtorgados.Add(oENComprobanteOtorgado)
                Catch ex As Exception
                    contadorFallidos = contadorFallidos + 1

                End Try
            Next
            ' Builds the summary. With 2 granted and 1 failed, "Se otorgaron 2 Comprobantes." has
            ' its period replaced by " y " and then gets "un Comprobante no pudo ser otorgado."
            ' appended. With none granted, mensaje starts empty, so only the failure part remains.
            If contadorOk = 1 Then
                mensaje = "Se otorgo un Comprobante."
            End If
            If contadorOk > 1 Then
                mensaje = "Se otorgaron " & contadorOk & " Comprobantes."
            End If
            If contadorFallidos >= 1 Then
                If contadorFallidos >= 1 Then
                    mensaje = Replace(mensaje, ".", " y ")
                End If
                If contadorFallidos = 1 Then
                    mensaje = mensaje & "un Comprobante no pudo ser otorgado."
                End If
                If contadorFallidos > 1 Then
                    mensaje = mensaje & contadorFallidos & " Comprobantes no se pudieron otorgar."
                End If
            End If
            ' Resultado is the count of successful grants and does not include failures.
            oENRRA.Resultado = contadorOk
            oENRRA.ENComprobanteOtorgado = lsComprobanteOtorgados
            oENRRA.Mensaje = mensaje
            log.Info(mensaje)
            log.Info("Proceso terminado.")

        Catch ex As Exception

            ' The exception detail is logged, and the client receives a generic message with
            ' Resultado -1.
            mensaje = "Error: " & vbCr & ex.Message
            log.Error(mensaje, ex)
            mensaje = "Error: Se presento inconvenientes en la solicitud"
            oENRRA.Mensaje = mensaje
            oENRRA.Resultado = -1
        End Try


        Return oENRRA
        ' Retorno de los resultados
    End Function 'Otorgamiento Comprobante


    ''' <summary>
    ''' Passes the request straight to LNCorreoReenvio and returns its response unchanged. Unlike
    ''' the other methods, it does no culture setup, configuration loading, authentication or
    ''' logging here.
    ''' </summary>
    Public Function ReenviarCorreo(enEntradaCorreoReenvio As ENEntradaReenvio) As ENSalidaReenvio
        Dim oLNCorreoReenvio As LNCorreoReenvio
        oLNCorreoReenvio = New DLL_LogicaNegocio.LNCorreoReenvio

        Return oLNCorreoReenvio.ReenviarCorreo(enEntradaCorreoReenvio)

    End Function

End Class

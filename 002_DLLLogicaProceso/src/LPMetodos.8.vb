' Service entry points that answer queries about stored vouchers: an attached file, the barcode
' image and hash, and several status lookups. ConsultarAdjunto and ConsultarInformacionComprobante
' follow the same path. Each sets the thread culture, points the shared oENxmlFACT at
' ConfiguracionBD.xml in the application base directory and loads it, and checks the company and
' its authentication. Each then translates the client's TipoComprobante when the company's masters
' require it, queries LNComprobante and copies the first result row into the response.
' ConsultarAdjunto returns from each branch, while ConsultarInformacionComprobante jumps to a
' single ArmarRespuesta block. The last four methods only create a business-logic object and
' return its answer.
Imports DLL_EntidadNegocio
Imports DLL_LogicaNegocio

Imports Libreria.XML.Facturacion
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml

Imports System.Net.Mail
Imports log4net

Partial Public Class LPMetodos


#Region "Proceso 2.0"

    ''' <summary>
    ''' Respuesta encodes the outcome. It is 2 for configuration, validation, company,
    ''' authentication, equivalence or unexpected errors, and 1 when the type code, the voucher or
    ''' its attachment is not found. It is 0 only when both NombreAdjunto and Archivo were filled
    ''' from the result row.
    ''' </summary>
    Public Function ConsultarAdjunto(ByVal PeticionAdjunto As DLL_EntidadNegocio.ENPeticionAdjunto) As ENRespuestaAdjunto

        Dim Paso As String = "Establecer Formatos"

        ' Sets the culture on the current thread, where it remains after the call; the overrides
        ' fix dot decimals, comma grouping and a yyyy/MM/dd short date for anything formatted or
        ' parsed later on this thread.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        Dim descripcion As String
        Dim oLN As New LNEmpresa

        Dim ENPeticion As DLL_EntidadNegocio.ENPeticionAdjunto = PeticionAdjunto

        Dim RespuestaAdj As New DLL_EntidadNegocio.ENRespuestaAdjunto

        Dim comprobanteClave As String = ""
        ' Starts at 2, so every early Return that does not set its own value reports a failure.
        RespuestaAdj.Respuesta = 2

        Dim MetodoCallName As String = "ConsultarAdjunto"

        Dim oMensaje As New LPMensajes



        Try

            oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
            '************************************************************************************************************
            '* 1: comprobamos que el XML del CLIENTE esté con Datos.
            '************************************************************************************************************
            Try
                ' The message is set before the check, so the Return inside the If already carries
                ' the full path.
                descripcion = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                RespuestaAdj.Descripcion = descripcion

                If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then
                    Return RespuestaAdj
                End If
            Catch ex As Exception
                RespuestaAdj.Descripcion = ex.Message
                Return RespuestaAdj
            End Try

            'Leemos datos del XML del CLIENTE.
            If DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, descripcion) = False Then
                ' Any text CargarClase left in descripcion is replaced by this fixed message.
                descripcion = "El archivo de configuración se encuentra con datos erroneos"
                RespuestaAdj.Descripcion = descripcion
                Return RespuestaAdj
            End If

            ' The request is passed in the twelfth position of CapturarParametros, with every
            ' other argument Nothing.
            log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, PeticionAdjunto, Nothing, Nothing, Nothing))


            ' Builds a dash-joined key from whichever parts are present, before validation, so
            ' missing parts are simply skipped. For RucEmisor 20100, TipoComprobante 01, Serie
            ' F001 and Numero 15 it becomes 20100-01-F001-15; with RucEmisor Nothing it starts
            ' with a dash.
            If PeticionAdjunto.RucEmisor IsNot Nothing Then
                comprobanteClave = PeticionAdjunto.RucEmisor.ToString()
            End If

            If PeticionAdjunto.TipoComprobante IsNot Nothing Then
                comprobanteClave = comprobanteClave & "-" & PeticionAdjunto.TipoComprobante.ToString()
            End If

            If PeticionAdjunto.Serie IsNot Nothing Then
                comprobanteClave = comprobanteClave & "-" & PeticionAdjunto.Serie.ToString()
            End If

            ' A Numero of 0 or below is left out of the key.
            If PeticionAdjunto.Numero > 0 Then
                comprobanteClave = comprobanteClave & "-" & PeticionAdjunto.Numero.ToString()
            End If

            '************************************************************************************************************
            '* 2: Validamos los parametros enviados.
            '************************************************************************************************************
            If ENPeticion.RucEmisor Is Nothing OrElse ENPeticion.RucEmisor.Trim = "" Then
                ' Validations run in a fixed order and stop at the first failure, each keeping
                ' Respuesta 2; because of Trim, blank or whitespace-only strings count as missing.
                RespuestaAdj.Descripcion = "Ruc de Emisor no valido"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If
            If ENPeticion.RucReceptor Is Nothing OrElse ENPeticion.RucReceptor.Trim = "" Then
                RespuestaAdj.Descripcion = "Ruc de Receptor no valido"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If
            If ENPeticion.Serie Is Nothing OrElse ENPeticion.Serie.Trim = "" Then
                RespuestaAdj.Descripcion = "Serie de Documento no valido"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If
            ' Rejects Numero below 1, so 0 fails here even though the key above simply omitted it.
            If Not IsNumeric(ENPeticion.Numero) OrElse ENPeticion.Numero < 1 Then
                RespuestaAdj.Descripcion = "Numero de documento no valido"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If
            If ENPeticion.TipoComprobante Is Nothing OrElse ENPeticion.TipoComprobante.Trim = "" Then
                RespuestaAdj.Descripcion = "No contiene TipoComprobante en la consulta"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If
            ' Item must be at least 1; no upper bound is checked here.
            If ENPeticion.Item < 1 Then
                RespuestaAdj.Descripcion = "El Item es como minimo 1"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If
            ' Only 1 and 2 pass; TipoPeticion then selects which RUC is looked up.
            If ENPeticion.TipoPeticion < 1 Or ENPeticion.TipoPeticion > 2 Then
                RespuestaAdj.Descripcion = "Tipo de Peticion no es valida, Solo puede enviar 1 o 2"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If

            ' The mail is attempted before the company is checked, and its result is only logged;
            ' a failed send does not stop the query.
            If oMensaje.MailConsultarAdjunto(PeticionAdjunto) = True Then
                log.Info("Correo enviado")
            Else
                log.Info("Correo no enviado")
            End If

            Dim oTB_Empresa As New DataTable
            Dim razonSocial As String = ""
            Dim RucEmisor As String = ""
            Dim idEmpresa As Integer

            ' TipoPeticion 1 looks up the emitter and 2 the receiver; the chosen RUC, held in
            ' RucEmisor despite its name, is used for the existence check and authentication.
            If ENPeticion.TipoPeticion = 1 Then
                RucEmisor = ENPeticion.RucEmisor
            Else
                RucEmisor = ENPeticion.RucReceptor
            End If

            ' A false result and a zero id are both rejected, and in either case razonSocial
            ' carries the text shown to the caller.
            If oLN.ExistenciaEmpresa(RucEmisor, idEmpresa, razonSocial) = False Then
                descripcion = "Error: " & razonSocial
                log.Error(descripcion)
                RespuestaAdj.Descripcion = descripcion
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            Else
                If idEmpresa = 0 Then
                    descripcion = "Error: " & razonSocial
                    log.Error(descripcion)
                    RespuestaAdj.Descripcion = descripcion
                    log.Info("Proceso terminado.")
                    Return RespuestaAdj
                End If
            End If

            '************************************************************************************************************
            '* 3: Validamos que la empresa este autenticada
            '************************************************************************************************************
            Dim strComentarios As String = ""

            ' Authentication is checked against the chosen RUC; the log gets descripcion while the
            ' caller gets strComentarios.
            If Not DLL_LogicaNegocio.LNModuloGeneral.EstaAutenticado(RucEmisor, PeticionAdjunto, descripcion, strComentarios) Then
                log.Error(descripcion)
                RespuestaAdj.Descripcion = strComentarios
                log.Info("Proceso terminado.")
                Return RespuestaAdj

            End If

            Dim oENMaestrosActivos As New ENMaestrosActivos
            Dim oLNComprobante As New LNComprobante
            Dim oLNEmpresa As New LNEmpresa

            '************************************************************************************************************
            '* 4: Obtenemos las equivalencias de la empresa.
            '************************************************************************************************************
            If oLNEmpresa.MaestroEquivalenciaEmpresa(idEmpresa, oENMaestrosActivos) = False Then
                ' oENMaestrosActivos, passed to MaestroEquivalenciaEmpresa, supplies the
                ' TipoDocumento flag read next; if that call fails, Respuesta stays 2.
                descripcion = "Error: No contiene equivalencias"
                log.Error(descripcion)
                RespuestaAdj.Descripcion = descripcion
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If

            Dim TipoDocumento As String = ""

            ' When the TipoDocumento flag is set, the client's type code is replaced by its
            ' equivalent for idEmpresa. An empty result or an exception both give Respuesta 1,
            ' with the original code, kept in TipoDocumento, in the message.
            If oENMaestrosActivos.TipoDocumento Then
                Try
                    'Validamos el Tipo de Comprobante indicado por el CLIENTE 
                    TipoDocumento = ENPeticion.TipoComprobante
                    ' Listar_Eq is keyed by idEmpresa, whereas ConsultarInformacionComprobante
                    ' uses ListarCodxEq with the RUC.
                    ENPeticion.TipoComprobante = oLNTipoComprobante.Listar_Eq(idEmpresa, ENPeticion.TipoComprobante)
                    If ENPeticion.TipoComprobante = String.Empty Then
                        descripcion = "Comprobante: " & ENPeticion.Serie & "-" & ENPeticion.Numero & "; Error: El valor " & TipoDocumento.ToString & " no se encuentra registrado."
                        log.Error(descripcion)

                        descripcion = "Error: Tipo de Documento - El valor " & TipoDocumento.ToString & " no se encuentra registrado."
                        RespuestaAdj.Respuesta = 1
                        RespuestaAdj.Descripcion = descripcion
                        log.Info("Proceso terminado.")
                        Return RespuestaAdj
                    End If
                Catch ex As Exception
                    descripcion = "Comprobante: " & ENPeticion.Serie & "-" & ENPeticion.Numero.ToString & "; Error: El valor " & TipoDocumento.ToString & " no se encuentra registrado."
                    log.Error(descripcion, ex)

                    descripcion = "Error: Tipo de Documento - El valor " & TipoDocumento.ToString & " no se encuentra registrado."

                    RespuestaAdj.Respuesta = 1
                    RespuestaAdj.Descripcion = descripcion
                    log.Info("Proceso terminado.")
                    Return RespuestaAdj
                End Try
            End If

            '************************************************************************************************************
            '* 5: Consultamos el adjunto del Comprobante indicado por el cliente
            '************************************************************************************************************
            Dim oTB_ResultadoComprobante As DataTable

            ' The query receives the idEmpresa resolved above together with PeticionAdjunto.
            oTB_ResultadoComprobante = oLNComprobante.ConsultarAdjunto(idEmpresa, PeticionAdjunto)

            ' A Nothing result is an unexpected failure with Respuesta 2, while an empty table
            ' means no data and gives Respuesta 1.
            If oTB_ResultadoComprobante IsNot Nothing Then
                If oTB_ResultadoComprobante.Rows.Count = 0 Then
                    RespuestaAdj = New ENRespuestaAdjunto
                    RespuestaAdj.Respuesta = 1
                    descripcion = "Sin Registros disponibles"
                    log.Info(descripcion)
                    RespuestaAdj.Descripcion = descripcion
                    log.Info("Proceso terminado.")
                    Return RespuestaAdj
                Else

                    If oTB_ResultadoComprobante.Rows.Count >= 1 Then

                        ' Only the first row is read; a Busqueda value of 2 means the voucher
                        ' itself was not found.
                        If oTB_ResultadoComprobante.Rows(0)("Busqueda").ToString = "2" Then
                            RespuestaAdj = New ENRespuestaAdjunto
                            RespuestaAdj.Respuesta = 1
                            descripcion = "No Existe el Comprobante"
                            log.Info(descripcion)
                            RespuestaAdj.Descripcion = descripcion
                            log.Info("Proceso terminado.")
                            Return RespuestaAdj
                        Else
                            ' bnEncontrado turns false if either column is DBNull. A name without
                            ' file bytes, or bytes without a name, is then reported as a missing
                            ' attachment, and the partly filled object is discarded.
                            Dim bnEncontrado As Boolean
                            RespuestaAdj = New ENRespuestaAdjunto
                            bnEncontrado = True

                            If Not IsDBNull(oTB_ResultadoComprobante.Rows(0)("NombreArchivo")) Then
                                RespuestaAdj.NombreAdjunto = oTB_ResultadoComprobante.Rows(0)("NombreArchivo").ToString
                            Else
                                bnEncontrado = False
                            End If

                            If Not IsDBNull(oTB_ResultadoComprobante.Rows(0)("Archivo")) Then
                                RespuestaAdj.Archivo = oTB_ResultadoComprobante.Rows(0)("Archivo")
                            Else
                                bnEncontrado = False
                            End If
                            '-----------------------------------------
                            If bnEncontrado = False Then
                                RespuestaAdj = New ENRespuestaAdjunto
                                RespuestaAdj.Respuesta = 1
                                descripcion = "No Existe el Adjunto Indicado"
                                log.Info(descripcion)
                                RespuestaAdj.Descripcion = descripcion
                                log.Info("Proceso terminado.")
                                Return RespuestaAdj
                            Else

                                ' Success is the only case that returns the name and bytes read
                                ' above.
                                RespuestaAdj.Respuesta = 0
                                RespuestaAdj.Descripcion = "Registros Disponibles"
                                log.Info(RespuestaAdj.Descripcion)
                                log.Info("Proceso terminado.")
                                Return RespuestaAdj
                            End If

                        End If
                    End If
                End If
            Else
                RespuestaAdj = New ENRespuestaAdjunto
                RespuestaAdj.Respuesta = 2
                RespuestaAdj.Descripcion = "Error no Controlado"
                log.Error(RespuestaAdj.Descripcion)
                log.Info("Proceso terminado.")
                Return RespuestaAdj
            End If

            log.Info("Proceso terminado.")

        Catch ex As Exception
            ' The full exception text goes to the log; the caller receives only a generic
            ' description with Respuesta 2.
            descripcion = "Error no Controlado : " & vbCr & ex.Message
            log.Error(descripcion, ex)
            descripcion = "Error no controlado"
            RespuestaAdj = New ENRespuestaAdjunto
            RespuestaAdj.Respuesta = 2
            RespuestaAdj.Descripcion = descripcion
            Return RespuestaAdj

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the barcode image bytes and/or the stored hash of one voucher. Every exit goes
    ''' through ArmarRespuesta, so the response always carries one entry in respuesta, with Nothing
    ''' for whatever was not produced.
    ''' </summary>
    Public Function ConsultarInformacionComprobante(ByVal peticion As DLL_EntidadNegocio.ENPeticionInformacionComprobante) As DLL_EntidadNegocio.ENRespuestaInformacionComprobante

        Dim oNRespuestaInformacionComprobante As New ENRespuestaInformacionComprobante
        Dim oRespuestaCodigos As New ENRespuestaCodigos
        Dim descripcionrespuesta As String = ""
        ' codigorespuesta is a string code: 0 for success, -1 for configuration, masters or
        ' barcode failure, -2 for no company id, -3 for an unregistered type code, -4 for a
        ' voucher not found and -5 when nothing was requested. Authentication failure leaves it
        ' empty.
        Dim codigorespuesta As String = ""
        Dim hash As String = ""

        Dim imagenCodigoBarra As Byte()

        ' Both outputs start as Nothing and are set only by the barcode and hash steps, so any
        ' earlier jump to ArmarRespuesta returns Nothing for both.
        hash = Nothing
        imagenCodigoBarra = Nothing
        codigorespuesta = ""

        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        Dim idEmpresa As Integer
        Dim mensajeError As String = String.Empty
        Dim insertaEventosPendientes As Boolean = True
        Dim idComprobante As Integer = 0

        ' Checked before any configuration or database work, so a request asking for neither value
        ' returns -5 without touching them.
        If peticion.CodigoBarra = False And peticion.CodigoHash = False Then
            descripcionrespuesta = "No ha realizado ninguna peticion de codigo de barra o codigo Hash"
            codigorespuesta = "-5"
            GoTo ArmarRespuesta
        End If

        '--------------------------------------------
        'Variables para cargar las configuraciones 
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        '************************************************************************************************************
        '* 1: comprobamos que el XML del CLIENTE esté con Datos.
        '************************************************************************************************************
        Try

            ' The Try turns an exception from the existence check into the same -1 answer as a
            ' missing file.
            If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then
                descripcionrespuesta = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                codigorespuesta = "-1"
                GoTo ArmarRespuesta
            End If
        Catch ex As Exception
            descripcionrespuesta = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            codigorespuesta = "-1"
            GoTo ArmarRespuesta
        End Try

        'Leemos datos del XML del CLIENTE.
        If DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, descripcionrespuesta) = False Then
            ' Any message CargarClase wrote is overwritten with the path message.
            descripcionrespuesta = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            codigorespuesta = "-1"
            GoTo ArmarRespuesta
        End If

        ' The request is passed in the fourteenth position of CapturarParametros, with every other
        ' argument Nothing.
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, peticion, Nothing))

        Dim adoConsultarInformacionComprobante As New DLL_AccesoDatos.ADMetodosADO
        Dim oTB_ResultadoComprobante As DataTable

        '*********************************************  
        '* 1 Activar los maestros del emisor 
        '********************************************* 
        oTB_ResultadoComprobante = New DataTable
        'Instanciamos las clases de acceso a datos y 
        'logica de negocios  
        Dim oAgtMaestrosActivos As New LNMaestroActivo

        Dim oConsultarMaestrosActivos As New ENMaestrosActivos
        '*********************************************
        '* 2: Validamos si los MAESTROS están activos 
        '********************************************* 
        Dim bRes As Boolean

        ' IdEmpresa is read from oConsultarMaestrosActivos further down, after this call; this
        ' method has no separate company lookup.
        bRes = oAgtMaestrosActivos.MaestrosActivados(peticion.RucEmisor, _
        oConsultarMaestrosActivos, _
        descripcionrespuesta)

        If bRes = False Then
            'El RUC emisor NO tiene MAESTROS activos en el sistema, se cancela el proceso 
            descripcionrespuesta = "Error:" & descripcionrespuesta
            codigorespuesta = "-1"
            log.Error(descripcionrespuesta)
            GoTo ArmarRespuesta

        End If

        Dim strComentarios As String = ""

        ' On failure, the log gets the text left in descripcionrespuesta and the caller gets
        ' strComentarios, with codigorespuesta still empty.
        If Not DLL_LogicaNegocio.LNModuloGeneral.EstaAutenticado(peticion.RucEmisor, peticion, descripcionrespuesta, strComentarios) Then
            log.Error(descripcionrespuesta)
            descripcionrespuesta = strComentarios
            GoTo ArmarRespuesta

        Else
            idEmpresa = oConsultarMaestrosActivos.IdEmpresa

            ' A zero id is treated as no company and returns -2.
            If idEmpresa = 0 Then
                codigorespuesta = "-2"
                descripcionrespuesta = "Codigo de Empresa no encontrado"
                log.Error(descripcionrespuesta)
                GoTo ArmarRespuesta

            End If
        End If

RutinaContinua:

        'Para esta empresa tenemos que corregir sus códigos 
        'de acuerdo a los pre-determinados por el SIIE  
        '******************************      
        '4. Si requiere equivalencias, 
        '****************************** 

        '4.1 Tipo de Comprobante 
        '-------------------------------------

        Dim value As String = ""
        ' When the TipoDocumento flag is set, peticion.TipoComprobante is replaced by the value
        ' ListarCodxEq returns for the RUC. The status query below then runs with the translated
        ' code. An empty result or an exception ends with -3.
        If oConsultarMaestrosActivos.TipoDocumento Then
            Try
                'Validamos el valor de CONFIGURACIÓN
                value = peticion.TipoComprobante
                peticion.TipoComprobante = oLNTipoComprobante.ListarCodxEq(peticion.RucEmisor, peticion.TipoComprobante)
                ' If ListarCodxEq returns Nothing, this ToString call throws and the Catch gives
                ' the same -3.
                If peticion.TipoComprobante.ToString = String.Empty Then
                    'Validamos el Tipo de Comprobante indicado por el CLIENTE 
                    descripcionrespuesta = "Comprobante: " & peticion.serie.ToString & "-" & peticion.numero.ToString & "; Error: El valor en el Tipo de Comprobante " & value.ToString & " no se encuentra registrado."
                    log.Error(descripcionrespuesta)
                    codigorespuesta = "-3"
                    GoTo ArmarRespuesta
                End If
            Catch ex As Exception
                descripcionrespuesta = "Comprobante: " & peticion.serie.ToString & "-" & peticion.numero.ToString & "; Error: El valor " & value.ToString & " no se encuentra registrado."
                log.Error(descripcionrespuesta, ex)
                codigorespuesta = "-3"
                GoTo ArmarRespuesta

            End Try

        End If

        '*********************************************  
        '* 5. Consultamos la informacion del comprobante
        '********************************************* 
        Dim oLNConsultarInformacionComprobante As New LNComprobante

        Dim oTB_ResultadoConsultarInformacionComprobante As DataTable


        'Solicitamos la consulta para la informacion del comprobante
        oTB_ResultadoConsultarInformacionComprobante = oLNConsultarInformacionComprobante.ConsultarEstadoComprobante(peticion, idEmpresa)



        ' An empty table gives -4 and skips both steps; with rows, only the first is read.
        If oTB_ResultadoConsultarInformacionComprobante.Rows.Count = 0 Then
            descripcionrespuesta = "El comprobante no se encuentra registrado"
            codigorespuesta = "-4"
        Else


            If peticion.CodigoBarra Then

                Dim generacionqr As Boolean
                Dim dataqr As String

                ' GeneraCodigoQR selects how the image is rendered, and codigodebarras holds the
                ' data to encode.
                generacionqr = oTB_ResultadoConsultarInformacionComprobante.Rows(0)("GeneraCodigoQR")
                dataqr = oTB_ResultadoConsultarInformacionComprobante.Rows(0)("codigodebarras")

                ' Stored data that does not contain the trimmed emitter RUC is treated as
                ' encrypted and replaced by the output of fstr_Desencriptar; data that contains it
                ' is used as stored.
                If dataqr.Contains(peticion.RucEmisor.Trim) = False Then
                    dataqr = fstr_Desencriptar(oTB_ResultadoConsultarInformacionComprobante.Rows(0)("codigodebarras"))
                End If

                Try
                    ' With QR generation, the payload is first extracted by FnExtraerCodigoQR and
                    ' then rendered with True; otherwise the raw data is rendered with False.
                    If generacionqr Then

                        dataqr = BarCode.FnExtraerCodigoQR(dataqr)
                        imagenCodigoBarra = BarCode.FnCodigoBarra_QR(dataqr, True, "1")

                    Else
                        imagenCodigoBarra = BarCode.FnCodigoBarra_QR(dataqr, False, "1")
                    End If

                    descripcionrespuesta = "Proceso correctamente"
                    codigorespuesta = "0"
                Catch ex As Exception
                    ' A rendering failure sets -1 with the exception message, and
                    ' imagenCodigoBarra stays Nothing because the assignment never completed.
                    descripcionrespuesta = "Error " & ex.Message.ToString
                    codigorespuesta = "-1"
                End Try


            End If

            ' Runs after the barcode step. When both are requested, a barcode failure keeps its
            ' code and message while the hash is still read. The row count is already known to be above
            ' zero here.
            If peticion.CodigoHash Then

                If oTB_ResultadoConsultarInformacionComprobante.Rows.Count > 0 Then
                    ' When only the hash is requested, codigorespuesta is still empty here, so it
                    ' becomes 0; after a successful barcode it is already 0 and is rewritten the
                    ' same.
                    If codigorespuesta <> "-1" Then
                        descripcionrespuesta = "Proceso correctamente"
                        codigorespuesta = "0"
                    End If
                    ' The valorhash column of the first row is assigned directly to the string.
                    hash = oTB_ResultadoConsultarInformacionComprobante.Rows(0)("valorhash")
                End If

            End If


        End If

' A jump here from any earlier step still runs the declarations below, since they follow the
' label; the top-level code and description are whatever the last step set.
ArmarRespuesta:
        '************************************************************************************************************
        '* Pasamos los datos a la clase EN de RESPUESTA: ENRespuestaInformacionComprobante   
        '************************************************************************************************************
        Dim listado As New List(Of ENRespuestaCodigos)
        With oNRespuestaInformacionComprobante
            .codigorespuesta = codigorespuesta
            .descripcionrespuesta = descripcionrespuesta

            With oRespuestaCodigos
                .Codigobarra = imagenCodigoBarra
                .CodigoHash = hash
            End With
            listado.Insert(0, oRespuestaCodigos)
            .respuesta = listado
        End With

        ' Logged once for every exit, since all of them pass through ArmarRespuesta.
        log.Info("Proceso terminado.")
        Return oNRespuestaInformacionComprobante

    End Function


    ''' <summary>
    ''' Passes the request straight to a new LnConsultaEstadoComprobante and returns its result
    ''' unchanged; unlike the two methods above, it sets no culture and loads no configuration.
    ''' </summary>
    Public Function ConsultaDetalleEstadosComprobante(ByVal enConsultaIndividualEstado As ENConsultaComprobante) As ENRespuestaDetalleEstadoComprobante
        Dim lnConsultaEstadoComprobante As New LnConsultaEstadoComprobante
        Return lnConsultaEstadoComprobante.ConsultaDetalleEstadosComprobante(enConsultaIndividualEstado)
    End Function

    ''' <summary>
    ''' The same delegation, to LNEstadoCorreo.ConsultaEstadoCorreo.
    ''' </summary>
    Public Function ConsultaEstadoCorreo(ByVal enConsultaEstadoCorreo As ENConsultaEstadoCorreo) As ENRespuestaEstadoCorreo
        Dim lnEstadoCorreo As New LNEstadoCorreo
        Return lnEstadoCorreo.ConsultaEstadoCorreo(enConsultaEstadoCorreo)
    End Function

    ''' <summary>
    ''' Uses the same LNEstadoCorreo type as ConsultaEstadoCorreo but its per-voucher method, which
    ''' takes an ENConsultaComprobante.
    ''' </summary>
    Public Function ConsultaEstadoCorreoComprobante(ByVal enConsultaEstadoCorreo As ENConsultaComprobante) As ENRespuestaEstadoCorreoComprobante
        Dim lnEstadoCorreo As New LNEstadoCorreo
        Return lnEstadoCorreo.ConsultaEstadoCorreoComprobante(enConsultaEstadoCorreo)
    End Function


    ''' <summary>
    ''' Delegates to LNConsultaUltimoResumen, creating a new instance on each call.
    ''' </summary>
    Public Function ConsultarComprobanteResumen(ByVal enConsultarResumen As ENConsultaComprobante) As ENRespuestaComprobanteResumen
        Dim lnConsultarResumen As New LNConsultaUltimoResumen
        Return lnConsultarResumen.ConsultarComprobanteResumen(enConsultarResumen)
    End Function

#End Region

End Class

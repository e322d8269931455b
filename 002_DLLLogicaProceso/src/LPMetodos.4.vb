' Registers a daily summary (ResumenDiario) of receipts for one company and produces its summary
' XML. RegistrarResumen first sets the thread culture and loads settings from ConfiguracionBD.xml
' into oENxmlFACT. It then validates the header and every detail line, and translates currency and
' tax codes through company equivalences when the company's active masters ask for it. The data
' goes to oADResumenComprobante.RegistrarTotal as two flat DataTables. The consolidated Id it
' returns is used to read the stored summary back, rebuild it as a Libreria.XML.Facturacion object
' graph, generate and validate the XML with ProcesaFactura, and save its bytes as a tracking
' record. Each outcome is a Boolean, with the caller's message in the ByRef Cadena and the last
' step reached kept in Proceso for the log.
Imports System.IO
Imports System.Threading
Imports DLL_AccesoDatos
Imports System.Xml
Imports DLL_EntidadNegocio
Imports DLL_LogicaNegocio

Imports log4net

Imports Libreria.XML.Facturacion.Utilitarios
Imports Libreria.XML.Facturacion
Imports System.Data.SqlClient
Imports System.Net.Mail

Partial Public Class LPMetodos

#Region "Metodos_Resumen"

    ''' <summary>
    ''' Returns True only after the summary is registered, its XML generated and its tracking record
    ''' saved; each failure returns False with the reason in Cadena. IdResumenCliente reaches both
    ''' the optional mapping and RegistrarTotal, TipoGeneracion only RegistrarTotal, and TramaSoap
    ''' only the SOAP mapping.
    ''' </summary>
    Public Function RegistrarResumen(ByVal oResumen As DLL_EntidadNegocio.ENResumen,
                                   ByRef Cadena As String, ByVal IdResumenCliente As Integer,
                                   ByVal TipoGeneracion As String,
                                   Optional ByVal TramaSoap As String = "", Optional ByVal TipoIntegracion As String = "WS") As Boolean

        ' Holds a label for the step in progress; error logs append it, and the outer handler logs
        ' whichever label was set last, so a failure shows where it happened.
        Dim Proceso As String = ""

        ' The culture is applied to the current thread and stays in effect after the method
        ' returns: es-PE, with '.' as decimal and ',' as group separator for numbers and currency,
        ' and yyyy/MM/dd as the short date pattern used by later date-to-text conversions.
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PE")
        Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        ' The configuration file must sit in the application base directory; a missing file, or
        ' any error while checking it, returns False before anything is logged or validated.
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        Try
            If Not IO.File.Exists(oENxmlFACT.RutaXml) Then
                Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return False
            End If
        Catch ex As Exception
            Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return False
        End Try

        ' CargarClase fills oENxmlFACT, whose paths (RutaProcesaOk, ArchivoXSD, RutaOutputXML and
        ' others) are used further down; on False the method returns at once, leaving Cadena as
        ' that call set it.
        Dim objRptaTemp As Boolean = ADComprobante.CargarClase(oENxmlFACT, Cadena)
        If Not objRptaTemp Then Return False

        ' Only the summary slot of CapturarParametros is filled, so the log records the incoming
        ' summary alone.
        log.Info(CapturarParametros(Nothing, Nothing, oResumen, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        Dim oLPMensajes As New LPMensajes
        Dim EstadoSoap As String = ""
        ' SOAP mapping runs only for a non-blank TramaSoap; its outcome and EstadoSoap text are
        ' only logged, so a mapping failure never stops the registration.
        If TramaSoap IsNot Nothing Then
            If TramaSoap.ToString.Trim.Length > 0 Then
                If oLPMensajes.FnMapeoSoap(Nothing, TramaSoap, EstadoSoap, oResumen, TipoIntegracion) Then
                    log.Info("Request del resumen se genero correctamente")
                Else
                    log.Info("Request del resumen  error:" & EstadoSoap)
                End If
            End If
        End If


        Dim dtEmpresa As New DataTable
        Try

            Dim oENConsolidadoBoletas As New Libreria.XML.Facturacion.ENConsolidadoBoletas
            Dim oENComprobanteSeguimiento As New Libreria.XML.Facturacion.ENComprobanteSeguimiento

            Dim dsResumen As New DataSet

            Dim intIdConsolidado As Integer
            Dim strCodMoneda As String

            Dim oADEmpresa As New ADEmpresa
            Dim dtDatos As New DataTable
            Dim IdEmpresa As Integer

            ' Guard clauses follow, each setting Cadena, logging it with Proceso and returning
            ' False on the first failing check; RegistrarTotal is reached only after every header
            ' and detail check passes.
            Proceso = "Valida la empresa "
            If oResumen.RucEmpresa Is Nothing OrElse oResumen.RucEmpresa.ToString().Trim() = "" Then
                Cadena = "Error: Ruc de empresa no puede estar vacio"
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If

            Dim oLNMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos

            Proceso = "Valida MaestroActivo " & oResumen.RucEmpresa.ToString

            ' MaestrosActivados fills oENMaestrosActivos for this RUC; its TipoMoneda and
            ' TipoTributo flags later decide whether currency and tax codes are translated. On
            ' False, Cadena becomes "Error:" followed by the returned reason.
            Dim xProcesoActivoEmpresa As Boolean = oLNMaestroActivo.MaestrosActivados(oResumen.RucEmpresa, oENMaestrosActivos, Cadena)
            If Not xProcesoActivoEmpresa Then
                Cadena = "Error:" & Cadena.ToString
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.") : Return False
            End If
            IdEmpresa = oENMaestrosActivos.IdEmpresa

            Dim resultado As Boolean
            Dim mensajeCliente = ""

            ' On failure, the logged message is the one from EstaAutenticado. The caller instead
            ' receives mensajeCliente in Cadena.
            resultado = LNModuloGeneral.EstaAutenticado(oResumen.RucEmpresa, oResumen, Cadena, mensajeCliente)
            If Not resultado Then
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Cadena = mensajeCliente
                Return False
            End If

            Proceso = "Valida tipo de documento "
            If oResumen.TipoDocumento Is Nothing OrElse oResumen.TipoDocumento.ToString().Trim() = "" Then
                Cadena = "Error: TipoDocumento no puede estar vacio"
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If


            Proceso = "Valida FechaEmision"
            ' Comparing a Date with Nothing tests for the default Date value, so an unset date is
            ' rejected; the FechaGeneracion check below still logs under the FechaEmision step
            ' label.
            If oResumen.FechaEmision = Nothing Then
                Cadena = "Error: FechaEmision no puede estar vacio"
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If

            If oResumen.FechaGeneracion = Nothing Then
                Cadena = "Error: FechaGeneracion no puede estar vacio"
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If

            ' Correlativo must be 1 or more; it becomes the last part of the summary reference
            ' built after the detail loop.
            If oResumen.Correlativo <= 0 Then
                Cadena = "Error: El correlativo no puede ser menor o igual a 0 para la empresa " & oResumen.RucEmpresa
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If

            ' Equal dates pass; only a generation date earlier than the emission date is rejected.
            If oResumen.FechaGeneracion < oResumen.FechaEmision Then
                Cadena = "Error: La fecha de emision no pueda ser mayor a la fecha de generacion" & " para la empresa " & oResumen.RucEmpresa
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Return False
            End If

            Proceso = "Valida ResumenDetalle "
            ' Only a null list is rejected; an empty list passes, and the loop below then adds no
            ' rows.
            If oResumen.ResumenDetalle Is Nothing Then
                Cadena = "Error: La entidad ResumenDetalle no puede estar vacia"
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If

            Proceso = "Valida RucEmpresa "
            ' Listar_xRuc must return at least one row; row 0 is read later for the
            ' M_RegistrarResumen flag and for the IdEmpresa used to load company data for the XML.
            dtDatos = oADEmpresa.Listar_xRuc(oResumen.RucEmpresa)
            If dtDatos.Rows.Count <= 0 Then
                Cadena = "Error: Ruc de Empresa no encontrado"
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If

            Proceso = "Se genero el mapeo correctamente"
            ' The mapping runs only when the company row's M_RegistrarResumen flag is true; its
            ' result is only logged and does not stop the process.
            If dtDatos.Rows(0)("M_RegistrarResumen") = True Then
                Dim oLPMensajesResumen As New LPMensajes
                If oLPMensajesResumen.Mapeo_RegistrarResumen(oResumen, oENxmlFACT.RutaProcesaOk, IdResumenCliente) Then
                    log.Info(Proceso)
                End If
            End If

            ' dtSust gets one row per detail line. Its columns are added without a type, so they
            ' are String columns holding converted values; ItemDetalle, numbered from 1, links
            ' these rows to dtImpt.
            Dim dtSust As New DataTable
            With dtSust
                .Columns.Add("ItemDetalle")
                .Columns.Add("TipoDocumento")
                .Columns.Add("Serie")
                .Columns.Add("NumeroInicial")
                .Columns.Add("NumeroFinal")
                .Columns.Add("Total")
                .Columns.Add("TotalCargos")
                .Columns.Add("TotalGravadas")
                .Columns.Add("TotalExonerada")
                .Columns.Add("TotalInafectas")
                .Columns.Add("TotalExportacion")
                .Columns.Add("TotalGratuito")
                .Columns.Add("Moneda")
            End With

            ' dtImpt gets one row per tax line, with ItemDetalle naming the detail it belongs to;
            ' both tables go together to RegistrarTotal.
            Dim dtImpt As New DataTable
            With dtImpt
                .Columns.Add("ItemDetalle")
                .Columns.Add("ImporteTotal")
                .Columns.Add("ImporteExplicito")
                .Columns.Add("Codigo")
            End With

            log.Info("Log creado, archivo de configuración correcto y rutas cargadas ... ")

            Proceso = "Valida ResumenDetalle por Item " & oResumen.RucEmpresa.ToString
            ' Details are validated and copied in list order; the first failure returns False, so
            ' partly filled tables are never passed on.
            For x As Integer = 0 To oResumen.ResumenDetalle.Count - 1

                ' This exit sets Cadena but writes nothing to the log.
                If oResumen.ResumenDetalle(x) Is Nothing Then
                    Cadena = "ResumenDetalle, la posicion de la lista : " & x.ToString & " esta vacio"
                    Return False
                End If

                Dim oResumen1 = oResumen.ResumenDetalle(x)
                If oResumen.ResumenDetalle(x) Is Nothing Then
                    Cadena = "No puede enviar el ResumenDetalle en el Item " & x.ToString()
                    log.Error(Cadena & " " & Proceso)
                    log.Info("Proceso terminado.")
                    Return False
                Else
                    ' NumeroInicial, NumeroFinal, TipoDocumento and Serie are required per item.
                    ' Messages name the zero-based position x, while the ItemDetalle stored in the
                    ' tables is x + 1.
                    If oResumen.ResumenDetalle(x).NumeroInicial Is Nothing OrElse oResumen.ResumenDetalle(x).NumeroInicial.ToString().Trim() = "" Then
                        Cadena = "El Numero inicial no puede estar vacio en el Item " & x.ToString()
                        log.Error(Cadena & " " & Proceso)
                        log.Info("Proceso terminado.")
                        Return False
                    End If

                    If oResumen.ResumenDetalle(x).NumeroFinal Is Nothing OrElse oResumen.ResumenDetalle(x).NumeroFinal.ToString().Trim() = "" Then
                        Cadena = "El Numero final no puede estar vacio en el Item " & x.ToString()
                        log.Error(Cadena & " " & Proceso)
                        log.Info("Proceso terminado.")
                        Return False
                    End If

                    If oResumen.ResumenDetalle(x).TipoDocumento Is Nothing OrElse oResumen.ResumenDetalle(x).TipoDocumento.ToString().Trim() = "" Then
                        Cadena = "El TipoDocumento no puede estar vacio en el Item " & x.ToString()
                        log.Error(Cadena & " " & Proceso)
                        log.Info("Proceso terminado.")
                        Return False
                    End If

                    If oResumen.ResumenDetalle(x).Serie Is Nothing OrElse oResumen.ResumenDetalle(x).Serie.ToString().Trim() = "" Then
                        Cadena = "La serie no puede estar vacio en el Item " & x.ToString()
                        log.Error(Cadena & " " & Proceso)
                        log.Info("Proceso terminado.")
                        Return False
                    End If

                    ' A blank Moneda becomes an empty string. Without currency translation it then
                    ' fails the PEN check; with translation it must still map to a registered
                    ' code.
                    If oResumen.ResumenDetalle(x).Moneda Is Nothing OrElse oResumen.ResumenDetalle(x).Moneda.ToString().Trim() = "" Then
                        strCodMoneda = ""
                        oResumen.ResumenDetalle(x).Moneda = ""
                    End If


                    Dim drSust As DataRow = dtSust.NewRow()
                    ' Example: the third detail (x = 2) gets ItemDetalle 3, and each of its tax
                    ' rows below also gets 3.
                    drSust("ItemDetalle") = x + 1
                    drSust("TipoDocumento") = oResumen1.TipoDocumento
                    drSust("Serie") = oResumen1.Serie
                    ' Numeric range values pass through CInt, so "0015" becomes 15 and leading
                    ' zeros are lost both in the row and in the caller's detail object; a value
                    ' outside the Integer range throws and ends in the outer handler.
                    If IsNumeric(oResumen1.NumeroInicial) = True Then
                        oResumen1.NumeroInicial = CInt(oResumen1.NumeroInicial)
                    End If
                    drSust("NumeroInicial") = oResumen1.NumeroInicial
                    If IsNumeric(oResumen1.NumeroFinal) = True Then
                        oResumen1.NumeroFinal = CInt(oResumen1.NumeroFinal)
                    End If
                    drSust("NumeroFinal") = oResumen1.NumeroFinal
                    drSust("Total") = oResumen1.Total
                    drSust("TotalCargos") = oResumen1.TotalCargos
                    drSust("TotalGravadas") = oResumen1.TotalGravadas
                    drSust("TotalExonerada") = oResumen1.TotalExonerada
                    drSust("TotalInafectas") = oResumen1.TotalInafectas
                    drSust("TotalExportacion") = oResumen1.TotalExportacion
                    drSust("TotalExportacion") = oResumen1.TotalExportacion
                    drSust("TotalGratuito") = oResumen1.TotalGratuito

                    '-Captura la moneda
                    strCodMoneda = oResumen1.Moneda


                    Proceso = "Valida Moneda " & oResumen.RucEmpresa.ToString
                    ' When TipoMoneda is on, the input value is translated through ListarCodxEq
                    ' for this RUC; an empty result or any exception ends with "no se encuentra
                    ' registrado". Without the flag the raw Moneda is used as the code.
                    If oENMaestrosActivos.TipoMoneda Then
                        '--Realiza conversion de monedas
                        Try
                            strCodMoneda = oLNMoneda.ListarCodxEq(oResumen.RucEmpresa, oResumen1.Moneda)
                            If strCodMoneda.ToString() = String.Empty Then
                                Cadena = "Detalle: " & oResumen1.Serie & " Rango " & oResumen1.NumeroInicial & "-" & oResumen1.NumeroFinal & "; Error: El valor " & oResumen1.Moneda.ToString & " no se encuentra registrado."
                                log.Error(Cadena & " " & Proceso)
                                log.Info("Proceso terminado.")
                                Return False
                            End If
                        Catch ex As Exception
                            Cadena = "Detalle: " & oResumen1.Serie & " " & oResumen1.NumeroInicial & "-" & oResumen1.NumeroFinal & "; Error: El valor " & oResumen1.Moneda.ToString & " no se encuentra registrado."
                            log.Error(Cadena & " " & Proceso)
                            log.Info("Proceso terminado.")
                            Return False
                        End Try
                    End If

                    ' After any translation the code must be PEN, so every other currency is
                    ' rejected, which is why the rebuilt XML details set PEN directly. The message
                    ' quotes the original input value, not the translated code.
                    If strCodMoneda <> "PEN" Then
                        Cadena = "Detalle: " & oResumen1.Serie & " " & oResumen1.NumeroInicial & "-" & oResumen1.NumeroFinal & "; Error: El valor " & oResumen1.Moneda.ToString & " no es soles."
                        log.Error(Cadena & " " & Proceso)
                        log.Info("Proceso terminado.")
                        Return False
                    End If
                    drSust("Moneda") = strCodMoneda

                    dtSust.Rows.Add(drSust)
                    dtSust.AcceptChanges()

                    'Grabar Items ComprobantesDetalleAfectacion
                    For y As Integer = 0 To oResumen1.ResumenDetalleImpuesto.Count - 1

                        If oResumen1.ResumenDetalleImpuesto(y) Is Nothing Then
                            Cadena = "ResumenDetalleImpuesto posicion de la lista " & y.ToString & " esta vacio"
                            Return False
                        End If

                        Dim oResumenImpuesto = oResumen1.ResumenDetalleImpuesto(y)

                        Dim drImpuesto As DataRow = dtImpt.NewRow()
                        drImpuesto("ItemDetalle") = x + 1
                        drImpuesto("ImporteTotal") = oResumenImpuesto.ImporteTotal
                        drImpuesto("ImporteExplicito") = oResumenImpuesto.ImporteExplicito
                        ' strCodMoneda is reused here for the tax type code. Without TipoTributo
                        ' the incoming CodigoTipoImpuesto is stored unchanged; with it,
                        ' Listar_Cod_xEq must return a non-empty code.
                        strCodMoneda = oResumenImpuesto.CodigoTipoImpuesto
                        If oENMaestrosActivos.TipoTributo Then
                            Try
                                strCodMoneda = oLNTipoTributo.Listar_Cod_xEq(oResumen.RucEmpresa, oResumenImpuesto.CodigoTipoImpuesto)
                                If strCodMoneda.ToString() = String.Empty Then
                                    Cadena = "Detalle: " & oResumen.ResumenDetalle(x).Serie & " " & oResumen.ResumenDetalle(x).NumeroInicial & "-" & oResumen.ResumenDetalle(x).NumeroFinal & "; Error: El valor " & oResumenImpuesto.CodigoTipoImpuesto.ToString & " no se encuentra registrado."
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return False
                                End If
                            Catch ex As Exception
                                Cadena = "Detalle: " & oResumen.ResumenDetalle(x).Serie & " " & oResumen.ResumenDetalle(x).NumeroInicial & "-" & oResumen.ResumenDetalle(x).NumeroFinal & "; Error: El valor " & oResumenImpuesto.CodigoTipoImpuesto.ToString & " no se encuentra registrado."
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End Try
                        End If
                        drImpuesto("Codigo") = strCodMoneda
                        dtImpt.Rows.Add(drImpuesto)
                        dtImpt.AcceptChanges()
                        oResumenImpuesto = Nothing
                    Next
                    oResumen1 = Nothing
                End If
            Next

            Dim strReferenciaSerie As String
            Dim intItemDetalle As Integer
            ' Example: TipoDocumento T, the generation date as yyyyMMdd, and Correlativo 7 give
            ' "T-yyyyMMdd-7"; the correlative is not zero-padded.
            strReferenciaSerie = oResumen.TipoDocumento & "-" & oResumen.FechaGeneracion.ToString("yyyyMMdd") & "-" & oResumen.Correlativo.ToString

            Proceso = "RegistrarTotal -" & oResumen.RucEmpresa.ToString
            Dim strIdComprobante = ""
            ' RegistrarTotal stores the header with both tables and returns the consolidated Id;
            ' everything below needs it to be 1 or more.
            intIdConsolidado = oADResumenComprobante.RegistrarTotal(oResumen, strReferenciaSerie, dtSust, dtImpt, IdResumenCliente, TipoGeneracion, strIdComprobante)
            log.Info("Inicia Generacion de XML")
            ' If the Id is below 1, XML generation is skipped and the function returns False with
            ' an error message in Cadena.
            If intIdConsolidado >= 1 Then

                '-setear parametros de la configuracion del XML
                Libreria.XML.Facturacion.ModGeneral.ParamConfArchivoXSD = oENxmlFACT.ArchivoXSD & "UBLPE-SummaryDocuments-1.0.xsd"
                ' These ModGeneral settings are assigned through the type, so they apply to later
                ' generation runs in the process. The XSD file name is appended directly to
                ' ArchivoXSD, which therefore has to end with a path separator.
                Libreria.XML.Facturacion.ModGeneral.ParamConfRutaProcesaOk = oENxmlFACT.RutaProcesaOk
                Libreria.XML.Facturacion.ModGeneral.ParamConfRutaRptaProcesado = oENxmlFACT.RutaRptaProcesado
                Libreria.XML.Facturacion.ModGeneral.ParamConfRutaRepositorio = oENxmlFACT.RutaRepositorio

                Dim oFacturacion As New Libreria.XML.Facturacion.General
                oFacturacion.RutaParametro = New ENRutaParametro


                oFacturacion.RutaParametro.ParamConfArchivoXSD = oENxmlFACT.ArchivoXSD & "UBLPE-SummaryDocuments-1.0.xsd"

                dtEmpresa = New DataTable
                ' Company data is loaded by the IdEmpresa from the RUC lookup row; its first row
                ' supplies certificate credentials and company identity for the generator.
                dtEmpresa = oLNEmpresa.ListarxId(dtDatos.Rows(0)("IdEmpresa"))

                Dim strParamSunatCasillaOrigen = IIf(IsDBNull(dtEmpresa.Rows(0)("CasillaOrigen").ToString()), String.Empty, dtEmpresa.Rows(0)("CasillaOrigen").ToString()).ToString()
                Dim strParamSunatContrasenaOrigen = IIf(IsDBNull(dtEmpresa.Rows(0)("ContrasenaCasillaOrigen").ToString()), String.Empty, oClsUtil.fstr_Desencriptar(dtEmpresa.Rows(0)("ContrasenaCasillaOrigen").ToString())).ToString()
                Dim strParamSunatCasillaDestino = IIf(IsDBNull(dtEmpresa.Rows(0)("CasillaDestino").ToString()), String.Empty, dtEmpresa.Rows(0)("CasillaDestino").ToString()).ToString()
                Dim strParamSunatRucEmpresa = IIf(IsDBNull(dtEmpresa.Rows(0)("Ruc").ToString()), String.Empty, dtEmpresa.Rows(0)("Ruc").ToString()).ToString()

                With oFacturacion
                    .UsuarioCertificado = dtEmpresa.Rows(0)("UsuarioCertificado").ToString()
                    ' Certificate and repository passwords go through oClsUtil.fstr_Desencriptar
                    ' before being handed to the generator.
                    .ContrasenaCertificado = oClsUtil.fstr_Desencriptar(dtEmpresa.Rows(0)("ContrasenaCertificado").ToString())
                    .ContrasenaRepositorio = oClsUtil.fstr_Desencriptar(dtEmpresa.Rows(0)("ContrasenaRepositorio").ToString())
                    ' The RUC comes from the request, not the company row, and also forms the XML
                    ' file name.
                    .oENEmpresa.Ruc = oResumen.RucEmpresa
                    .oENEmpresa.CodigoTipoDocumento = dtEmpresa.Rows(0)("CodigoTipoDocumento").ToString()
                    .oENEmpresa.RazonSocial = dtEmpresa.Rows(0)("RazonSocial").ToString()
                End With


                oENConsolidadoBoletas.IdConsolidado = intIdConsolidado
                ' Listar reads the stored summary back by IdConsolidado. Table 0 is used as the
                ' header, table 1 as details, and tables 2, 3 and 4 as IGV affectations, taxes and
                ' other charges, each tagged with IdConsolidadoDetalle. The XML therefore reflects
                ' what was recorded, including CodigoGenerado.
                dsResumen = oADResumenComprobante.Listar(oENConsolidadoBoletas)

                oFacturacion.oENConsolidadoBoletas.CodigoGenerado = dsResumen.Tables(0).Rows(0).Item("CodigoGenerado").ToString
                oFacturacion.oENConsolidadoBoletas.FechaEmision = dsResumen.Tables(0).Rows(0).Item("FechaEmision").ToString
                oFacturacion.oENConsolidadoBoletas.FechaGeneracion = dsResumen.Tables(0).Rows(0).Item("FechaGeneracion").ToString


                ' For each detail, tables 2 to 4 are scanned in full and only rows with a matching
                ' IdConsolidadoDetalle are attached, so the work grows with details times child
                ' rows; for example, 3 details and 6 tax rows make 18 comparisons for table 3.
                For intA As Integer = 0 To dsResumen.Tables(1).Rows.Count - 1
                    Dim oENConsolidadoBoletasDetalle As New Libreria.XML.Facturacion.ENConsolidadoBoletasDetalle
                    With oENConsolidadoBoletasDetalle
                        .Item = dsResumen.Tables(1).Rows(intA).Item("Item")
                        .CodigoTipoDocumento = dsResumen.Tables(1).Rows(intA).Item("TipoDocumento").ToString
                        .Serie = dsResumen.Tables(1).Rows(intA).Item("Serie").ToString
                        .NumeroInicial = dsResumen.Tables(1).Rows(intA).Item("NumeroInicial")
                        .NumeroFinal = dsResumen.Tables(1).Rows(intA).Item("NumeroFinal")
                        .IdConsolidadoDetalle = dsResumen.Tables(1).Rows(intA).Item("IdConsolidadoDetalle")
                        .Moneda = "PEN"
                        .Importe = dsResumen.Tables(1).Rows(intA).Item("Total")
                    End With
                    oFacturacion.oENConsolidadoBoletas.ConsolidadoBoletasDetalle.Add(oENConsolidadoBoletasDetalle)

                    For i As Integer = 0 To dsResumen.Tables(2).Rows.Count - 1
                        Dim oENConsolidadoBoletasDetalleAfectacionIgv As New Libreria.XML.Facturacion.ENConsolidadoBoletasDetalleAfectacionIgv
                        With oENConsolidadoBoletasDetalleAfectacionIgv
                            .CodigoTipoAfectacionIgv = dsResumen.Tables(2).Rows(i).Item("Codigo").ToString
                            ' The affectation amount comes from the TotalGravadas column;
                            ' Convert.ToDecimal throws on a DBNull value, which ends in the outer
                            ' handler.
                            .Importe = Convert.ToDecimal(dsResumen.Tables(2).Rows(i).Item("TotalGravadas"))
                            .IdConsolidadoDetalle = dsResumen.Tables(2).Rows(i).Item("IdConsolidadoDetalle").ToString
                            .Moneda = "PEN"
                        End With
                        If oENConsolidadoBoletasDetalleAfectacionIgv.IdConsolidadoDetalle = oENConsolidadoBoletasDetalle.IdConsolidadoDetalle Then
                            ' Index intA addresses the detail added in this same iteration.
                            oFacturacion.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(intA).ConsolidadoBoletasDetalleImportes.Add(oENConsolidadoBoletasDetalleAfectacionIgv)
                        End If
                    Next i

                    For i As Integer = 0 To dsResumen.Tables(3).Rows.Count - 1
                        Dim oENConsolidadoBoletasDetalleTributos As New Libreria.XML.Facturacion.ENConsolidadoBoletasDetalleTributos
                        With oENConsolidadoBoletasDetalleTributos
                            .ImporteTotal = Convert.ToDecimal(dsResumen.Tables(3).Rows(i).Item("ImporteTotal"))
                            .ImporteExplicito = Convert.ToDecimal(dsResumen.Tables(3).Rows(i).Item("ImporteExplicito"))
                            .CodigoTributo = dsResumen.Tables(3).Rows(i).Item("Codigo").ToString
                            .DesTributo = dsResumen.Tables(3).Rows(i).Item("Descripcion").ToString
                            .CodigoUN = dsResumen.Tables(3).Rows(i).Item("CodigoUN").ToString
                            .IdConsolidadoDetalle = dsResumen.Tables(3).Rows(i).Item("IdConsolidadoDetalle").ToString
                            .Moneda = "PEN"
                        End With
                        If oENConsolidadoBoletasDetalleTributos.IdConsolidadoDetalle = oENConsolidadoBoletasDetalle.IdConsolidadoDetalle Then
                            oFacturacion.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(intA).ConsolidadoBoletasDetalleImpuestos.Add(oENConsolidadoBoletasDetalleTributos)
                        End If
                    Next i

                    For i As Integer = 0 To dsResumen.Tables(4).Rows.Count - 1
                        Dim oENConsolidadoBoletasDetalleOtrosCargos As New Libreria.XML.Facturacion.ENConsolidadoBoletasDetalleOtrosCargos
                        With oENConsolidadoBoletasDetalleOtrosCargos
                            .Indicador = dsResumen.Tables(4).Rows(i).Item("Indicador").ToString
                            .Importe = Convert.ToDecimal(dsResumen.Tables(4).Rows(i).Item("TotalCargos"))
                            .IdConsolidadoDetalle = dsResumen.Tables(4).Rows(i).Item("IdConsolidadoDetalle").ToString
                            .Moneda = "PEN"
                        End With

                        If oENConsolidadoBoletasDetalleOtrosCargos.IdConsolidadoDetalle = oENConsolidadoBoletasDetalle.IdConsolidadoDetalle Then
                            oFacturacion.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(intA).ConsolidadoBoletasDetalleOtrosCargos.Add(oENConsolidadoBoletasDetalleOtrosCargos)
                        End If
                    Next i

                Next

                Dim strArchivoXML As String = ""
                Dim strMensajeFinal As String = ""
                ' The name is RUC, hyphen, CodigoGenerado and ".xml", e.g. RUC R and code C give
                ' "R-C.xml"; the same name is used for generation, byte extraction and the
                ' tracking record.
                strArchivoXML = oFacturacion.oENEmpresa.Ruc & "-" & oFacturacion.oENConsolidadoBoletas.CodigoGenerado & ".xml"

                Dim cTipoDocumento As Libreria.XML.Facturacion.ModGeneral.TipoDocumento = Nothing
                cTipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.ResumenDiario

                Proceso = "Valida XMl resumen " & oResumen.RucEmpresa.ToString
                Dim oProcesarComprobante As New ProcesaFactura
                Dim StrValiXML As String = ""
                ' Proceso_GeneraValida gets RutaOutputXML as its output folder; a null or empty
                ' return means failure, and StrValiXML carries the detail into Cadena.
                Dim strProcGeneraValida As String = oProcesarComprobante.Proceso_GeneraValida(oFacturacion, strArchivoXML, oENxmlFACT.RutaOutputXML, cTipoDocumento, strMensajeFinal, StrValiXML)
                If String.IsNullOrEmpty(strProcGeneraValida) Then
                    Cadena = "Error al generar y firmar el archivo XML del resumen " & strArchivoXML & ": " & StrValiXML
                    log.Error(Cadena & " " & Proceso)
                    log.Info("Proceso terminado.")
                    Return False
                End If

                Proceso = "Extrae XML del resumen" & oResumen.RucEmpresa.ToString
                ' The returned bytes become the tracking record's ArchivoXML below.
                Dim oByteComprobante As Byte() = oProcesarComprobante.Proceso_EncriptaMensajeEVDARIA(oFacturacion, strArchivoXML, oENxmlFACT.RutaOutputXML, cTipoDocumento)

                Proceso = "Registro resumen en seguimiento" & oResumen.RucEmpresa.ToString
                oENComprobanteSeguimiento.IdComprobante = intIdConsolidado
                oENComprobanteSeguimiento.ArchivoXML = oByteComprobante
                oENComprobanteSeguimiento.NombreArchivoXML = strArchivoXML
                ' The tracking record ties the consolidated Id to the XML bytes and file name.
                oADResumenComprobante.RegistrarSeguimientoConsolidado(oENComprobanteSeguimiento)

                Proceso = "Respuesta del registro del resumen " & oResumen.RucEmpresa.ToString
                ' Column 3 of the header row is read by position; "1" makes Cadena report the
                ' summary as a rectifying sworn declaration, anything else gives the normal
                ' success text. Both cases return True.
                If dsResumen.Tables(0).Rows(0).Item(3).ToString.Equals("1") Then
                    Cadena = "Este Resumen diario será considerado como una declaración jurada rectificatoria."
                    log.Info(Cadena & " " & Proceso)
                Else
                    Cadena = "Se genero correctamente el resumen de comprobantes."
                    log.Info(Cadena & " " & Proceso)
                End If
                log.Info("Proceso terminado.")
                Return True

            Else
                Cadena = "Error: No se pudo registrar el resumen para la empresa " & oResumen.RucEmpresa
                log.Error(Cadena & " " & Proceso)
                log.Info("Proceso terminado.")
                Return False
            End If

        Catch ex As Exception
            ' Any exception from validation, persistence or XML building ends here; the log gets
            ' the last Proceso label and the exception, while Cadena gets the exception message
            ' prefixed with the RUC.
            Cadena = "Detalle: " & oResumen.RucEmpresa.ToString & "; Error: El valor " & ex.Message.ToString & "."
            log.Error(Cadena & " " & Proceso, ex)
            log.Info("Proceso terminado.")
            Return False
        End Try
    End Function
#End Region

End Class

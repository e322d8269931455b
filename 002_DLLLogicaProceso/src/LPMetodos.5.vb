' Registers a voided-documents communication for a company: it checks the configuration file,
' active masters, authentication and point of sale, then reloads the company from the database and
' validates each listed document. It builds a detail DataTable from the request and rejects mixing
' the two families of series. For the "B" family it hands the batch to RegistrarControlAnulacion
' and returns that outcome. Otherwise it retries RegistrarTotal, then generates and signs the XML,
' converts it to bytes and stores it, deleting the stored XML when a step fails. Cadena is ByVal,
' so messages reach the caller only through ListaError and the log.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Xml.Schema
Imports System.IO
Imports System.Math
Imports System.Globalization
Imports DLL_AccesoDatos
Imports DLL_LogicaNegocio
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports Libreria.XML.Facturacion.ModGeneral
Imports System.Threading
Partial Public Class LPMetodos
    ''' <summary>
    ''' Returns True when the communication is registered (or the detail list is empty) and False on
    ''' any validation or processing failure. ListaError is replaced, not appended to, on each
    ''' failure that sets it. Several early returns leave it unchanged.
    ''' </summary>
    Public Function RegistrarComunicacionBaja(ByVal oGeneral As General,
                                              ByVal Cadena As String,
                                            ByRef ListaError As List(Of ENErrorComunicacion),
                                            ByVal IdCliente As Integer,
                                            ByVal TipoGeneracion As String,
                                            Optional TramaSoap As String = "",
                                            Optional TipoIntegracion As String = "WS") As Boolean
        ' Forces the thread culture so dates and numbers formatted later in this call use
        ' "yyyy/MM/dd" and "." as the decimal separator. The settings are not restored and stay on
        ' the thread after the method returns.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        Dim oLNNumeradosNoEmitidos As New DLL_LogicaNegocio.LNNumeradosNoEmitidosCab
        Dim mensaje As String = String.Empty
        Dim ok As Boolean = True
        Dim PuntoVentaSerie As Integer = 0
        Dim ErrorPuntoVenta As String = ""
        Dim ValidaPuntoVenta As Boolean = False
        Dim categoria_punto_venta As String = ""

        ' The configuration file is expected beside the application's base directory. CargarClase
        ' below fills the rest of oENxmlFACT from it.
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"

        Dim blnDocumento As Boolean = True
        ' Cadena is preloaded with the message for the next possible failure, a pattern repeated
        ' before each check below.
        Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml

        Try
            ' A missing file, or an exception while probing for it, ends the call with False and
            ' leaves ListaError untouched.
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Cadena = "Los Datos registrados en el archivo de configuración, son erróneos"
        ' CargarClase may overwrite Cadena with its own message before returning False.
        If (DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, Cadena) = False) Then
            Return False
        End If

        'Obtener la cadena de los parámetros enviados
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, oGeneral))

        'Validar que los Maestros Activos Estén Activos
        Dim ObjMaestrosActivos As New DLL_LogicaNegocio.LNMaestroActivo
        Dim oENMaestrosActivos As New DLL_EntidadNegocio.ENMaestrosActivos
        If (ObjMaestrosActivos.MaestrosActivados(oGeneral.oENEmpresa.Ruc, oENMaestrosActivos, Cadena) = False) Then
            Cadena = "Error " + Cadena
            ' ValidarRegistroComunicadoBaja wraps a single message into the error list returned to
            ' the caller. Every failure below uses it in the same way.
            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Return False
        End If
        oGeneral.oENEmpresa.IdEmpresa = oENMaestrosActivos.IdEmpresa
        'fin validación

        Dim CadenaAutenticacion As String = ""
        ' On failure the message returned in CadenaAutenticacion, not Cadena, is the one placed in
        ' ListaError.
        If (LNModuloGeneral.EstaAutenticado(oGeneral.oENEmpresa.Ruc, oGeneral, Cadena, CadenaAutenticacion) = False) Then
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Cadena = CadenaAutenticacion
            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
            Return False
        End If

        Dim NombreArchivo As String = ""

        Randomize()
        ' Each letter is Chr(CInt(Rnd() * 25) + 65), giving codes 65 to 90, "A" to "Z". For
        ' example Rnd() = 0.5 gives 12.5, which CInt rounds to even as 12, so the code is 77, "M".
        ' The two ends get half the weight of the other letters because of rounding.
        Dim ch1 As String = Chr(CInt(Rnd() * 25) + 65)
        Dim ch2 As String = Chr(CInt(Rnd() * 25) + 65)
        Dim ch3 As String = Chr(CInt(Rnd() * 25) + 65)
        ' Produces names such as "{Ruc}-RA-MKQ-14_05_09-372.xml". The three random letters plus
        ' time and milliseconds make two calls in the same millisecond unlikely, but not
        ' impossible, to collide.
        NombreArchivo = String.Format("{0}-RA-{1}{2}{3}-{4}-{5}.xml", oGeneral.oENEmpresa.Ruc, ch1, ch2, ch3, Now.ToString("HH_mm_ss"), Now.Millisecond)

        Dim oProcesaMsj As New LPMensajes
        Dim msjerror As String = ""
        'REQUEST SOAP
        If TramaSoap IsNot Nothing Then
            If TramaSoap.ToString.Trim.Length > 0 Then
                oGeneral.oENNumeradosNoEmitidosCab.Codigo = NombreArchivo.Replace(".xml", "")
                If oProcesaMsj.FnMapeoSoap(oGeneral, TramaSoap, msjerror, Nothing, TipoIntegracion) Then
                    log.Info(NombreArchivo + " Request del comunicado de baja se genero correctamente ")
                Else
                    log.Info(NombreArchivo + " Request del comunicado de baja  error:" + msjerror)
                End If
            End If
        End If

        ' Point-of-sale checks run only when the request carries a PuntoVentaConfiguracion.
        ' Without one, PuntoVentaSerie stays 0 and categoria_punto_venta stays empty for
        ' RegistrarTotal.
        If oGeneral.oENNumeradosNoEmitidosCab IsNot Nothing Then
            If oGeneral.oENNumeradosNoEmitidosCab.PuntoVentaConfiguracion IsNot Nothing Then

                'Validamos que el oGeneral.oENEmpresa.Ruc sea un valor significativo
                If oGeneral.oENEmpresa.Ruc Is Nothing OrElse oGeneral.oENEmpresa.Ruc.Trim = "" Then
                    Cadena = "No se ha enviado el RUC de la empresa emisora"
                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                    Return False
                Else
                    If oGeneral.oENNumeradosNoEmitidosCab.PuntoVentaConfiguracion.TipoIntegracion IsNot Nothing Then
                        categoria_punto_venta = oGeneral.oENNumeradosNoEmitidosCab.PuntoVentaConfiguracion.TipoIntegracion
                    End If
                End If

                Dim fechacomunicacion As String = ""
                If oGeneral.oENNumeradosNoEmitidosCab.FechaEmision IsNot Nothing Then
                    fechacomunicacion = oGeneral.oENNumeradosNoEmitidosCab.FechaEmision
                End If

                'habilitado,ErrorHabilitacion,PuntoVentaSerie
                ValidaPuntoVenta = oLNNumeradosNoEmitidos.ValidarPuntoVenta(oGeneral.oENNumeradosNoEmitidosCab.PuntoVentaConfiguracion, oGeneral.oENEmpresa.Ruc, ErrorPuntoVenta, PuntoVentaSerie)

                'Detenemos el proceso si no pasa la validacion
                If ValidaPuntoVenta = False Then
                    ' The error text is split on "|" and only the second field is reported. For
                    ' example "E01|Serie inactiva" yields "Serie inactiva".
                    Dim arr() As String = ErrorPuntoVenta.Split("|"c)
                    Cadena = arr(1)
                    log.Error(oGeneral.oENEmpresa.Ruc & "-" & fechacomunicacion & ":" & Cadena)
                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                    Return False
                End If
            End If
        End If

        'Obtener los parámetros de la configuración
        Dim strFirma As String = ""
        Dim archivoXML As String = ""
        Dim ListaXMLS As New DataTable
        Dim NombreDocumento As String = ""

        ' archivoXML is the output folder handed to Proceso_GeneraValida and
        ' Proceso_EncriptaMensajeEVDARIA in the retry loop.
        archivoXML = oENxmlFACT.RutaOutputXML

        ' Copies configuration values into the ParamConf members, which are not local to this
        ' method, so they keep these values after the call.
        ParamConfCertificado = oENxmlFACT.Certificado
        ParamConfRutaProcesaOk = oENxmlFACT.RutaProcesaOk
        'Resumen Diario
        ParamConfCasillaOrigen = oENxmlFACT.CasillaOrigen
        ParamConfCasillaDestino = oENxmlFACT.CasillaDestino
        'Resumen Diario
        ParamConfRutaRptaProcesado = oENxmlFACT.RutaRptaProcesado
        ParamConfRutaRepositorio = oENxmlFACT.RutaRepositorio
        ParamConfArchivoXSD = oENxmlFACT.ArchivoXSD

        Dim oADNumeradosNoEmitidosCab As New DLL_AccesoDatos.ADNumeradosNoEmitidosCab
        oGeneral.RutaParametro = New ENRutaParametro
        ' NombreDocumento keeps the bare generated file name for the XML steps, while
        ' NombreArchivo becomes a prefixed label used only at the start of error and log messages.
        oGeneral.oENNumeradosNoEmitidosCab.Codigo = NombreArchivo
        NombreDocumento = NombreArchivo
        NombreArchivo = "Comunicación de Baja: " & NombreArchivo

        ' The schema file name is appended directly to ArchivoXSD, so the configured value must
        ' already end with a path separator. The value is stored both in the ParamConf member and
        ' in oGeneral.RutaParametro.
        ParamConfArchivoXSD = oENxmlFACT.ArchivoXSD & "UBLPE-VoidedDocuments-1.0.xsd"
        oGeneral.RutaParametro.ParamConfArchivoXSD = oENxmlFACT.ArchivoXSD & "UBLPE-VoidedDocuments-1.0.xsd"

        ' The detail table is created when absent and its columns are reset on every call, so it
        ' always has exactly these five columns in this order before rows are added.
        If oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle Is Nothing Then
            oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle = New DataTable
        End If
        'initDetalle
        If oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle.Columns.Count > 0 Then
            oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle.Columns.Clear()
        End If

        With oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle
            .Columns.Add("Item")
            .Columns.Add("CodigoTipoDocumento")
            .Columns.Add("Serie")
            .Columns.Add("MotivoBaja")
            .Columns.Add("Numero")
        End With
        'FinDetalle
        Cadena = "Error: Codigo de Empresa no encontrado"
        ' IdEmpresa was set from the active-masters lookup. An empty string form of it stops the
        ' process before any database work.
        If oGeneral.oENEmpresa.IdEmpresa.ToString = String.Empty Then
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
            Return False
        End If

        Dim oADEmpresa As New ADEmpresa
        Dim oListadoEmpresa As New DataTable

        ' Only the first row of the RUC lookup is used below. Zero rows means the RUC is unknown.
        oListadoEmpresa = oADEmpresa.Listar_xRuc(oGeneral.oENEmpresa.Ruc)

        If oListadoEmpresa.Rows.Count <= 0 Then
            Cadena = "Error: Ruc de Empresa no encontrado"
            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Return False
        End If

        oGeneral.UsuarioCertificado = oListadoEmpresa.Rows(0).Item("UsuarioCertificado").ToString
        ' Both passwords are stored encrypted and are decrypted here with fstr_Desencriptar before
        ' being kept in oGeneral for the signing and repository steps.
        oGeneral.ContrasenaCertificado = fstr_Desencriptar(oListadoEmpresa.Rows(0).Item("ContrasenaCertificado").ToString)
        oGeneral.ContrasenaRepositorio = fstr_Desencriptar(oListadoEmpresa.Rows(0).Item("ContrasenaRepositorio").ToString)

        ' Boolean.Parse and the implicit Integer conversion require these columns to hold
        ' parseable values, and a bad value raises an exception here, outside any Try block.
        Dim NuevoRD As Boolean = Boolean.Parse(oListadoEmpresa.Rows(0).Item("ActivarNuevoRD"))
        Dim CantidadEnvioResumen As Integer = oListadoEmpresa.Rows(0).Item("CantidadEnvioResumen")
        Dim blnIntegradoGeneracion As Boolean = False
        Dim blnContingencia As Boolean = Boolean.Parse(oListadoEmpresa.Rows(0).Item("HabilitarContingencia"))

        If oListadoEmpresa.Rows(0).Item("GenerarResumenDiario") <> "" Then
            blnIntegradoGeneracion = True
        End If

        ' The company data in oGeneral is overwritten from the database row, so request values for
        ' these fields are discarded. CodigoTipoDocumento is fixed to "6".
        With oGeneral.oENEmpresa
            .Ruc = oListadoEmpresa.Rows(0).Item("RUC")
            .NombreComercial = oListadoEmpresa.Rows(0).Item("NOMBRECOMERCIAL")
            .RazonSocial = oListadoEmpresa.Rows(0).Item("RAZONSOCIAL")
            .CodDistrito = oListadoEmpresa.Rows(0).Item("CODIGODISTRITO")
            .Calle = oListadoEmpresa.Rows(0).Item("CALLE")
            .Urbanizacion = oListadoEmpresa.Rows(0).Item("URBANIZACION")
            .Departamento = oListadoEmpresa.Rows(0).Item("DEPARTAMENTO")
            .Provincia = oListadoEmpresa.Rows(0).Item("PROVINCIA")
            .Distrito = oListadoEmpresa.Rows(0).Item("DISTRITO")
            .CodPais = oListadoEmpresa.Rows(0).Item("Codigo")
            .CodigoTipoDocumento = "6"
        End With

        Dim TipoDocumento As ModGeneral.TipoDocumento
        TipoDocumento = ModGeneral.TipoDocumento.ComunicadoBaja

        Try
            Cadena = "Error: Error en los datos mandatorios"
            Dim oValidationDocument As New ValidationDocument
            ' Checks the mandatory data for the ComunicadoBaja document type. Both a False result
            ' and an exception stop the process, but only the False result fills ListaError.
            If oValidationDocument.Validation(oGeneral, Cadena, TipoDocumento, oENMaestrosActivos) = False Then
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                Return False
            End If
        Catch exec As Exception
            log.Error("Error al Validar el Archivo XML", exec)
            log.Info("Proceso terminado.")
            Return False
        End Try

        ' Rejects a communication whose generation date is earlier than the emission date of the
        ' documents it voids.
        If oGeneral.oENNumeradosNoEmitidosCab.FechaGeneracion < oGeneral.oENNumeradosNoEmitidosCab.FechaEmision Then
            Cadena = NombreArchivo & "; La fecha de generacion no puede ser menor a la fecha de emision"
            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Return False
        End If

        Try

            If oGeneral.oENNumeradosNoEmitidosCab IsNot Nothing Then

                With oGeneral.oENNumeradosNoEmitidosCab

                    ' Copies the issuer data into the header so the XML generation and database
                    ' registration see the reloaded company values.
                    .Empresa_RUC = oGeneral.oENEmpresa.Ruc
                    .Empresa_RazonSocial = oGeneral.oENEmpresa.RazonSocial
                    .Empresa_TipoDocumento = oGeneral.oENEmpresa.CodigoTipoDocumento

                End With

                If oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count > 0 Then

                    For i As Integer = 0 To oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count - 1

                        ' A null entry is reported with its 1-based position. For example index 0
                        ' is reported as detail 1.
                        If oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i) Is Nothing Then
                            Cadena = NombreArchivo & "; Error en el contenido del detalle " & CStr(i + 1) & " se encuentra vacio."
                            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                            log.Error(Cadena)
                            log.Info("Proceso terminado.")
                            Return False
                        End If

                        With oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i)

                            Dim oRow As DataRow = oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle.NewRow()
                            '*****ITEM*****************
                            If .Item <= 0 Then
                                Cadena = NombreArchivo & "; Error en el item " & .Item.ToString & " del detalle, debe ser mayor a 0 "
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If

                            oRow("Item") = .Item
                            '*****TipoDocumento**********
                            If .CodigoTipoDocumento.Trim.Length <> 2 Then
                                Cadena = NombreArchivo & "; Error en el Tipo Documento , debe tener 2 digitos , el error se produce en el Item " & .Item.ToString
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If

                            oRow("CodigoTipoDocumento") = .CodigoTipoDocumento
                            '*****SERIE***************
                            If String.IsNullOrEmpty(.SerieDocumento) OrElse String.IsNullOrWhiteSpace(.SerieDocumento) Then
                                Cadena = NombreArchivo & "; Error en la Serie, no se ha enviado valor, el error se producte en el Item " & .Item.ToString
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            Else
                                If .SerieDocumento.Length <> 4 Then
                                    Cadena = NombreArchivo & "; Error en la Serie, debe tener 4 caracteres, el error se producte en el Item " & .Item.ToString
                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return False
                                End If
                            End If

                            '******MOTIVO BAJA*********
                            If .MotivoBaja IsNot Nothing Then
                                If .MotivoBaja.Trim.Length > 100 Then
                                    Cadena = NombreArchivo & "; Error en el motivo, excede los 100 caracteres , el error se produce en el Item " & .Item.ToString
                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return False
                                End If
                            Else
                                .MotivoBaja = ""
                            End If

                            '********NUMERO DOCUMENTO ****************

                            If Not IsNumeric(.NumeroDocumento) Then
                                Cadena = NombreArchivo & "; Error numero documento, debe ser numero , el error se produce en el Item " & .Item.ToString
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If

                            oRow("Serie") = .SerieDocumento
                            oRow("MotivoBaja") = .MotivoBaja

                            ' Accepts numbers from 1 to 99999999, that is one to eight digits. For
                            ' example 0 and 100000000 are both rejected.
                            If (.NumeroDocumento >= 1 And .NumeroDocumento <= 99999999) Then
                                oRow("Numero") = .NumeroDocumento
                            Else
                                Cadena = NombreArchivo & "; Error en el Numero del comprobante, debe tener de 1 digito hasta 8 digitos, el error se produce en el Item " & .Item.ToString
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If

                            ' A series starting with a digit is treated as a contingency series.
                            ' That switches the duplicate rule, the reference-type checks and the
                            ' letter checks below.
                            Dim esSerieNumerica As Boolean = Char.IsNumber(.SerieDocumento.Substring(0, 1))
                            Dim docs As List(Of ENNumeradosNoEmitidos)
                            ' For numeric-series credit or debit notes, any two items with the
                            ' same series and type count as duplicates whatever their numbers.
                            ' Otherwise series, type and number must all match. The list includes
                            ' the current item, so a count above 1 means another matching entry.
                            ' For example two "07" items in series "0001" with numbers 5 and 6 are
                            ' rejected, while two "F001" invoices 5 and 6 pass.
                            If esSerieNumerica AndAlso (.CodigoTipoDocumento = "07" OrElse .CodigoTipoDocumento = "08") Then
                                docs = oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Where(Function(n) n.SerieDocumento = .SerieDocumento AndAlso n.CodigoTipoDocumento = .CodigoTipoDocumento).ToList()
                            Else
                                docs = oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Where(Function(n) n.SerieDocumento = .SerieDocumento AndAlso n.CodigoTipoDocumento = .CodigoTipoDocumento AndAlso n.NumeroDocumento = .NumeroDocumento).ToList()
                            End If
                            If docs.Count > 1 Then
                                Cadena = NombreArchivo & $"; el comprobante {.CodigoTipoDocumento}-{.SerieDocumento}-{.NumeroDocumento} se encuentra mencionado más de una vez."
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If

                            ' Reference-type rules apply only when the company has contingency
                            ' enabled and the item is a numeric-series credit or debit note.
                            If blnContingencia Then
                                If esSerieNumerica AndAlso (.CodigoTipoDocumento = "07" OrElse .CodigoTipoDocumento = "08") Then
                                    ' The reference type must be present and at most two
                                    ' characters. It identifies the kind of document the note
                                    ' modifies.
                                    If String.IsNullOrEmpty(.CodigoTipoComprobanteRef) OrElse String.IsNullOrWhiteSpace(.CodigoTipoComprobanteRef) Then
                                        Cadena = NombreArchivo & "; cuando el comprobante es una nota de crédito o débito de contingencia debe enviarse el campo CodigoTipoComprobanteRef, el error se produce en el Item " & .Item.ToString
                                        ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                        log.Error(Cadena)
                                        log.Info("Proceso terminado.")
                                        Return False
                                    Else
                                        If .CodigoTipoComprobanteRef.Length > 2 Then
                                            Cadena = NombreArchivo & "; el campo CodigoTipoComprobanteRef no debe exceder los 2 caracteres, el error se produce en el Item " & .Item.ToString
                                            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                            log.Error(Cadena)
                                            log.Info("Proceso terminado.")
                                            Return False
                                        End If
                                        ' Credit notes accept "01", "03" or "12" as reference.
                                        ' Debit notes, below, also accept "-".
                                        If .CodigoTipoDocumento = "07" Then
                                            Select Case .CodigoTipoComprobanteRef
                                                Case "01", "03", "12"
                                                Case Else
                                                    Cadena = NombreArchivo & "; para las notas de crédito el campo CodigoTipoComprobanteRef solo puede ser '01' o '03', el error se produce en el Item " & .Item.ToString
                                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                                    log.Error(Cadena)
                                                    log.Info("Proceso terminado.")
                                                    Return False
                                            End Select
                                        End If
                                        If .CodigoTipoDocumento = "08" Then
                                            Select Case .CodigoTipoComprobanteRef
                                                Case "01", "03", "-", "12"
                                                Case Else
                                                    Cadena = NombreArchivo & "; para las notas de débito el campo CodigoTipoComprobanteRef solo puede ser '01', '03' o '-' (guión cuando son penalidades), el error se produce en el Item " & .Item.ToString
                                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                                    log.Error(Cadena)
                                                    log.Info("Proceso terminado.")
                                                    Return False
                                            End Select
                                        End If
                                    End If
                                End If
                            End If

                            ' Si la serie empieza con un dígito (contingencia, no electrónica) no es necesario realizar las validaciones de serie
                            If Not esSerieNumerica Then
                                Dim serie_x As String = .SerieDocumento.Trim.Substring(0, 1).ToUpper
                                If .CodigoTipoDocumento = "01" And serie_x = "B" Then
                                    Cadena = NombreArchivo & "; Error en la Serie, debe empezar con la letra F cuando el tipo de comprobante es igual a '01' , el error se produce en el Item " & .Item.ToString
                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return False
                                End If
                                If .CodigoTipoDocumento = "03" And serie_x = "F" Then
                                    Cadena = NombreArchivo & "; Error en la Serie, debe empezar con la letra B cuando el tipo de comprobante es igual a '03', el error se produce en el Item " & .Item.ToString
                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return False
                                End If
                                If Not (serie_x = "F" OrElse serie_x = "B") Then
                                    Cadena = NombreArchivo & "; Error en la Serie, debe empezar con la letra F o B , el error se produce en el Item " & .Item.ToString
                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return False
                                End If
                            End If

                            oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle.Rows.Add(oRow)
                            ' AcceptChanges after each add leaves every detail row in the
                            ' Unchanged state.
                            oGeneral.oENNumeradosNoEmitidosCab.dtNumeradosNoEmitidosDetalle.AcceptChanges()

                        End With

                    Next

                    ' The combined codes "03", "0703" and "0803" mark the "B" family. A type code
                    ' is concatenated with its reference type and matched against this set.
                    Dim tdoc = {"03", "0703", "0803"}
                    Dim tdoc_id = ""
                    ' The first detail decides the family for the whole batch. For "01" and "03"
                    ' its reference type is cleared first, so an invoice yields "01" and a receipt
                    ' yields "03". This clearing also changes the stored detail.
                    Dim serie = oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.FirstOrDefault()

                    Dim serieName = serie.SerieDocumento.Substring(0, 1)
                    With serie
                        If .CodigoTipoDocumento = "01" OrElse .CodigoTipoDocumento = "03" Then
                            .CodigoTipoComprobanteRef = ""
                        End If
                        tdoc_id = .CodigoTipoDocumento & .CodigoTipoComprobanteRef
                    End With

                    Dim isBoleta As Boolean = tdoc.Contains(tdoc_id)

                    ' When the first series starts with a digit, its letter is inferred from the
                    ' family. For example a note "07" with reference "03" gives "0703", so it is
                    ' treated as "B".
                    If Not (serieName = "F" OrElse serieName = "B") Then
                        If isBoleta Then
                            serieName = "B"
                        Else
                            serieName = "F"
                        End If
                    End If

                    ' Every detail must belong to the same family as the first one. Numeric series
                    ' are compared through their combined code, letter series by whether the
                    ' series text contains the chosen letter anywhere.
                    For ind = 0 To oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count - 1
                        Dim nne = oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(ind)
                        Dim esSerieNumerica As Boolean = Char.IsNumber(nne.SerieDocumento.Substring(0, 1))
                        If esSerieNumerica Then
                            ' Clearing the reference type for "01" and "03" keeps a contingency
                            ' invoice or receipt from being misclassified by a leftover reference
                            ' value. The change is written back to the detail.
                            If nne.CodigoTipoDocumento = "01" OrElse nne.CodigoTipoDocumento = "03" Then
                                nne.CodigoTipoComprobanteRef = ""
                            End If
                            Dim tdoc_idx = nne.CodigoTipoDocumento & nne.CodigoTipoComprobanteRef
                            Dim isBoleta_ind As Boolean = tdoc.Contains(tdoc_idx)

                            If isBoleta <> isBoleta_ind Then
                                Cadena = (NombreArchivo & "; No puede generar un comunicado de baja para boletas y notas asociadas con facturas y notas asociadas a la vez") + IIf(blnContingencia, " o que incluyan penalidades de contingencia.", ".")
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If
                        Else
                            If Not nne.SerieDocumento.Contains(serieName) Then
                                Cadena = (NombreArchivo & "; No puede generar un comunicado de baja para boletas y notas asociadas con facturas y notas asociadas a la vez") + IIf(blnContingencia, " o que incluyan penalidades de contingencia.", ".")
                                ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If
                        End If
                    Next

                    ' Validacion de cantidad en boletas
                    If serieName.ToUpper.Equals("B") AndAlso (Not NuevoRD OrElse Not blnIntegradoGeneracion) Then
                        Cadena = "Los comunicados de baja de boletas o notas asociadas a boletas deben registrarse por el nuevo método de integración."
                        ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                        log.Error(Cadena)
                        log.Info("Proceso terminado.")
                        Return False
                    End If

                    ' The company's summary limit is halved and rounded down to give the maximum
                    ' for "B" batches. For example 500 becomes 250 and 7 becomes 3, since 7 / 2 =
                    ' 3.5 floors to 3.
                    CantidadEnvioResumen = Math.Floor(CantidadEnvioResumen / 2)

                    If serieName.ToUpper.Equals("B") AndAlso oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count > CantidadEnvioResumen Then
                        Cadena = "Los comunicados de baja que referencian a boletas y notas asociadas a boletas no pueden tener más de " & CantidadEnvioResumen & " comprobantes."
                        ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                        log.Error(Cadena)
                        log.Info("Proceso terminado.")
                        Return False
                    End If

                    Dim oLPMensajes As LPMensajes
                    ' When the company has the M_RegistrarComunicacionBaja flag, a mapped message
                    ' is produced in RutaProcesaOk. Its failure is not logged and does not stop
                    ' the process.
                    If oListadoEmpresa.Rows(0).Item("M_RegistrarComunicacionBaja") = True Then
                        oLPMensajes = New LPMensajes
                        If oLPMensajes.Mapeo_RegistrarComunicacionBaja(oGeneral,
                                                                  oENxmlFACT.RutaProcesaOk,
                                                                  IdCliente,
                                                                  NombreArchivo) Then
                            log.Info("Correo texto generado")
                        End If
                    End If

                    'Bloque de Nueva Valdacion de Control de Anulacion
                    If serieName.ToUpper.Equals("B") Then

                        Dim objLN = New LNNumeradosNoEmitidosCab
                        Dim ds As DataSet = objLN.RegistrarControlAnulacion(oGeneral.oENNumeradosNoEmitidosCab, TipoIntegracion, IdCliente)
                        If ds IsNot Nothing Then
                            ' The first table's Registro value of 0 means the call went through. A
                            ' second table with rows lists the documents not found in the
                            ' database.
                            If ds.Tables(0).Rows(0).Item("Registro") = 0 Then
                                If ds.Tables(1).Rows.Count > 0 Then
                                    Dim msg_error As String = ""
                                    Dim lista_error As New List(Of ENErrorComunicacion)
                                    ' Each missing document gets its own ENErrorComunicacion with
                                    ' series, number and emission date, and the whole list
                                    ' replaces ListaError.
                                    For Each dr As DataRow In ds.Tables(1).Rows
                                        Dim objEN = New ENErrorComunicacion
                                        msg_error = "El comprobante {0}-{1} con fecha de emisión {2}, no se encuentra registrado en la base de datos."
                                        msg_error = String.Format(msg_error, dr.Item("Serie"), dr.Item("Numero"), dr.Item("FechaEmision"))
                                        objEN.DescripcionError = msg_error
                                        log.Error(msg_error)
                                        lista_error.Add(objEN)
                                    Next
                                    Cadena = "Uno o más comprobantes a anular no se encuentran registrados en la base de datos."
                                    ListaError = lista_error
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return False
                                Else
                                    Cadena = "Se realizó el registro del comunicado de baja de manera satisfactoria."
                                    log.Info(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return True
                                End If
                            Else
                                ' A non-zero Registro returns the Mensaje text from the first
                                ' table. ListaError is not set on this path or when the DataSet is
                                ' Nothing.
                                Cadena = ds.Tables(0).Rows(0).Item("Mensaje")
                                log.Error(Cadena)
                                log.Info("Proceso terminado.")
                                Return False
                            End If
                        Else
                            Cadena = "Ocurrió un problema al momento de realizar el registro del comunicado."
                            log.Error(Cadena)
                            log.Info("Proceso terminado.")
                            Return False
                        End If

                    End If

                    ' VALIDAR RESULTADO CODIGO
                    Dim IntentoRA As Boolean = True
                    ' The number of attempts comes from ReintentoComunicadoBaja in the
                    ' configuration. With 0 the loop never runs and the method returns False.
                    Dim CantidadIntentoResumen As Integer = CInt(oENxmlFACT.ReintentoComunicadoBaja)
                    Dim ContadorIntentoResumen As Integer = 0
                    Dim procesoflag As Boolean = False
                    Dim retornaIdRA As Integer = 0

                    While ContadorIntentoResumen < CantidadIntentoResumen And IntentoRA = True

                        ContadorIntentoResumen = ContadorIntentoResumen + 1

                        log.Info(String.Format("{0} tiene {1}/{2} reintento", NombreDocumento, ContadorIntentoResumen, CantidadIntentoResumen))

                        ' RegistrarTotal registers the header and details. A "0" in Respuesta
                        ' means success, and the row then carries the new id, the communication
                        ' code and the XML name.
                        Dim dtRespuesta As DataTable = oADNumeradosNoEmitidos.RegistrarTotal(oGeneral.oENEmpresa.IdEmpresa, oGeneral.oENNumeradosNoEmitidosCab, IdCliente, TipoGeneracion, PuntoVentaSerie, categoria_punto_venta)

                        If dtRespuesta IsNot Nothing Then
                            If dtRespuesta.Rows.Count > 0 Then
                                Dim respuestaS As String = dtRespuesta.Rows(0).Item("Respuesta").ToString
                                If respuestaS = "0" Then

                                    retornaIdRA = CInt(dtRespuesta.Rows(0).Item("IdNumeradosNoEmitidos").ToString)
                                    Dim codigoComunicadoBaja = dtRespuesta.Rows(0).Item("CodigoComunicadoBaja").ToString
                                    Dim nombre_xml = dtRespuesta.Rows(0).Item("NombreXML").ToString

                                    Dim arrByte() As Byte = Nothing
                                    oGeneral.oENNumeradosNoEmitidosCab.IdNumeradoNoEmitido = retornaIdRA
                                    Dim ProcesaFactura As New ProcesaFactura
                                    Dim CadenaError As String = ""
                                    ' The code returned by the database replaces the generated
                                    ' Codigo, so the signed XML and later messages use the
                                    ' registered code.
                                    oGeneral.oENNumeradosNoEmitidosCab.Codigo = codigoComunicadoBaja

                                    Try

                                        ' strFirma holds the signature returned by
                                        ' Proceso_GeneraValida. The check below counts a non-empty
                                        ' value as success and an empty one as a failure to
                                        ' generate and sign.
                                        strFirma = ProcesaFactura.Proceso_GeneraValida(oGeneral, NombreDocumento, archivoXML, TipoDocumento, "", CadenaError)

                                    Catch ex As Exception
                                        ' An exception here removes any XML already stored for the
                                        ' current id, but the loop continues and strFirma keeps
                                        ' its previous value.
                                        Cadena = vbCr & "Comunicacion de Baja: ID " & retornaIdRA.ToString & " " & oGeneral.oENNumeradosNoEmitidosCab.Codigo & "; Error al generar y firmar el archivo XML Proceso_GeneraValida " & ex.Message
                                        ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                        log.Error(Cadena)
                                        log.Info("Proceso terminado.")
                                        If oGeneral.oENNumeradosNoEmitidosCab IsNot Nothing Then
                                            If oGeneral.oENNumeradosNoEmitidosCab.IdNumeradoNoEmitido >= 0 Then
                                                oADNumeradosNoEmitidos.EliminarComunicadoBajaXML(oGeneral.oENNumeradosNoEmitidosCab)
                                            End If
                                        End If
                                    End Try

                                    ' An empty signature skips the conversion step. blnDocumento
                                    ' stays True, so the cleanup below runs for this attempt.
                                    If Not (Len(strFirma) > 0) Then
                                        Cadena = vbCr & "Comunicacion de Baja: Id " & retornaIdRA.ToString & " - " & oGeneral.oENNumeradosNoEmitidosCab.Codigo & "; Error al generar y firmar el archivo XML"
                                        ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                        log.Error(Cadena)
                                        log.Info("Proceso terminado.")
                                    Else
                                        Try
                                            ' Converts the signed XML in archivoXML into the byte
                                            ' array stored with the header. An exception leaves
                                            ' arrByte as Nothing and is reported by the next
                                            ' check.
                                            arrByte = ProcesaFactura.Proceso_EncriptaMensajeEVDARIA(oGeneral, NombreDocumento, archivoXML, TipoDocumento)
                                        Catch ex As Exception
                                            Cadena = NombreArchivo & "; Proceso_EncriptaMensajeEVDARIA " & ex.Message
                                            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                            log.Error(Cadena, ex)
                                            log.Info("Proceso terminado.")
                                        End Try

                                        If arrByte Is Nothing Then
                                            Cadena = "Comunicacion de Baja: ID " & retornaIdRA.ToString & " - " & oGeneral.oENNumeradosNoEmitidosCab.Codigo & "; Error al convertir el documento XML a array de bytes"
                                            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                            log.Error(Cadena)
                                            log.Info("Proceso terminado.")
                                        Else
                                            oGeneral.oENNumeradosNoEmitidosCab.ArchivoXML = arrByte
                                            oGeneral.oENNumeradosNoEmitidosCab.IdNumeradoNoEmitido = retornaIdRA
                                            ' RegistrarComunicadoBajaXML returns a count. One or
                                            ' more means the XML was stored, which is the only way
                                            ' this method marks the attempt as successful.
                                            Dim resXML As Integer = oADNumeradosNoEmitidos.RegistrarComunicadoBajaXML(oGeneral.oENNumeradosNoEmitidosCab)
                                            If resXML >= 1 Then
                                                blnDocumento = False
                                                log.Info("ComunicadoBaja RA : ID " & retornaIdRA.ToString & " - " & NombreDocumento & "   -  " & nombre_xml & "; generado Correctamente")
                                                log.Info("Proceso terminado.")
                                                IntentoRA = False
                                                procesoflag = True
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A non-"0" Respuesta reports the database message, and the
                                    ' loop may try RegistrarTotal again on the next attempt.
                                    Cadena = dtRespuesta.Rows(0).Item("Mensaje").ToString
                                    ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(Cadena)
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                End If
                            End If
                            ' blnDocumento is cleared only on success, so after any failed attempt
                            ' the stored XML for the current id is removed before retrying.
                            ' Exceptions from the removal are caught, and only Cadena records
                            ' them.
                            If blnDocumento = True Then
                                If (Not oGeneral.oENNumeradosNoEmitidosCab Is Nothing) Then
                                    If (Not oGeneral.oENNumeradosNoEmitidosCab.IdNumeradoNoEmitido Is Nothing) Then
                                        If oGeneral.oENNumeradosNoEmitidosCab.IdNumeradoNoEmitido >= 0 Then
                                            Try
                                                oADNumeradosNoEmitidos.EliminarComunicadoBajaXML(oGeneral.oENNumeradosNoEmitidosCab)
                                                Cadena = "Comunicacion de Baja: ID " & retornaIdRA.ToString & " - " & oGeneral.oENNumeradosNoEmitidosCab.Codigo & "; Eliminar XML RA"
                                            Catch ex As Exception
                                                Cadena = "Comunicacion de Baja: ID " & retornaIdRA.ToString & " - " & oGeneral.oENNumeradosNoEmitidosCab.Codigo & "; Error Eliminar XML RA" & ex.Message
                                            End Try
                                        End If
                                    End If
                                End If
                            End If

                        End If

                    End While

                    ' procesoflag is set only together with a stored XML, so True here means at
                    ' least one attempt completed every step.
                    If (procesoflag) Then
                        Return True
                    Else
                        Return False
                    End If

                End If
            End If
            Return True
        Catch ex As Exception

            ' Any unexpected exception in the validation or registration block is reported with
            ' the current Codigo and triggers the same XML removal as the failure paths above.
            ListaError = oLNNumeradosNoEmitidos.ValidarRegistroComunicadoBaja(oGeneral.oENNumeradosNoEmitidosCab.Codigo & " " & ex.Message)
            log.Error(Cadena, ex)
            If Not oGeneral.oENNumeradosNoEmitidosCab Is Nothing Then
                If oGeneral.oENNumeradosNoEmitidosCab.IdNumeradoNoEmitido >= 0 Then
                    oADNumeradosNoEmitidos.EliminarComunicadoBajaXML(oGeneral.oENNumeradosNoEmitidosCab)
                End If
            End If

            log.Info("Proceso terminado.")
            Return False
        End Try


    End Function
End Class

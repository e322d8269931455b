' Builds a UBL Invoice XML file on disk from a General object and then signs it. GeneraArchivoXml
' creates the folder and opens an XmlTextWriter, then writes the Invoice root with its namespace
' declarations. It calls the section helpers in a fixed order and closes the file before signing
' it, either natively with a certificate or through SignatureBean. p_Genera_UBLExtensions fills
' ext:UBLExtensions, using ValidarUBL to decide whether evdaria:AdditionalInformation is written,
' and calls p_Genera_ComercioExterior among many other blocks. Every method sets the shared
' _strGrupo field on entry, and helpers rethrow errors with that group in the message, so the
' outer catch reports the group set last before the failure.
Imports System.Xml
Imports System.IO
Imports Libreria.XML.Facturacion.ModGeneral

Partial Public Class GeneraXML_2_1

#Region "Declaraciones"
#End Region

    ''' <summary>
    ''' Returns True only when both writing and signing finish without an exception. strMsgError is
    ''' filled only when writing fails, because signing errors are logged and return False without
    ''' it. oGeneral, its oENComprobante and its oENEmpresa must not be Nothing, because they are
    ''' dereferenced with no check.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, _
                                     ByVal strNombreArchivo As String, _
                                     ByVal oGeneral As General, _
                                     ByVal strRutaLog As String, _
                                     ByVal strCertificado As String, _
                                     ByRef strMsgError As String) As Boolean

        ' se agrego la siguiente línea para que sólo tome el punto como simbolo de decimales
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

        ' The writer is declared outside the Try so that the outer Catch can close it and release
        ' the file.
        Dim writer As XmlTextWriter = Nothing


        ' Later helpers overwrite this value, so by the time an error reaches the outer Catch it
        ' names the last method that set it.
        _strGrupo = "GeneraArchivoXml"

        Try

            ' The file path below is joined with a backslash, so the folder must exist first;
            ' XmlTextWriter will not create it.
            If (Not Directory.Exists(strRutaArchivo)) Then
                MkDir(strRutaArchivo)
            End If

            ' The file is opened in create mode, so an existing file with the same name is
            ' replaced. The text is encoded as UTF-8.
            writer = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)
            writer.Formatting = Formatting.Indented

            ' Emits the XML declaration, and the document must have a single root element, opened
            ' next.
            writer.WriteStartDocument()

            '<Invoice>
            writer.WriteStartElement("Invoice")
            'Atributos
            writer.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
            ' The helpers write element names such as cbc:ID and cac:DeliveryTerms with their
            ' prefixes, and those prefixes resolve through these declarations on the root. Each
            ' helper call below appends its elements in call order, so moving a call moves its
            ' elements in the output.
            writer.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            writer.WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            writer.WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            writer.WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            writer.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            ' The evdaria prefix is needed by evdaria:AdditionalInformation and the other evdaria elements
            ' inside the extensions.
            writer.WriteAttributeString("xmlns:evdaria", "http://tempuri.org/")

            'ext:UBLExtensions 
            p_Genera_UBLExtensions(writer, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc.ToString.Trim)

            'cbc
            p_Genera_DatosComprobante(writer, oGeneral.oENComprobante)

            'cac:OrderReference
            p_Genera_OrderReference(writer, oGeneral.oENComprobante)

            'cac:DespatchDocumentReference
            p_Genera_DatosGuiaRemision(writer, oGeneral.oENComprobante.ComprobanteGuia)

            'cac:AdditionalDocumentReference
            p_Genera_DatosDocumentoAdicionalReferencia(writer, oGeneral.oENComprobante.ComprobanteOtrosDocumentos, oGeneral.oENComprobante)

            'cac:Signature
            p_Genera_DatosReferenciaFirma(writer, oGeneral.oENEmpresa)

            'cac:AccountingSupplierParty
            p_Genera_DatosEmisor(writer, oGeneral.oENEmpresa, oGeneral.oENComprobante)

            'cac:AccountingCustomerParty
            p_Genera_DatosCliente(writer, oGeneral.oENComprobante)

            'cac:BuyerCustomerParty
            p_Genera_DatosComprador(writer, oGeneral.oENComprobante)

            'cac:SellerSupplierParty
            p_Genera_ConsignatarioRemitente(writer, oGeneral.oENComprobante)

            'Incoterm
            p_Genera_Incoterm(writer, oGeneral.oENComprobante.Incoterm)

            'cac:PaymentTerms
            p_Genera_Detraccion_Detalle(writer, oGeneral.oENComprobante)

            'cac:PrepaidPayment
            p_Genera_Prepago(writer, oGeneral.oENComprobante, oGeneral.oENEmpresa)

            'cac:AllowanceCharge
            p_Genera_ImpuestoGlobales(writer, oGeneral.oENComprobante)

            'cac:TaxTotal
            'cac:LegalMonetaryTotal
            p_Genera_Totales(writer, oGeneral.oENComprobante)

            'cac:InvoiceLine
            'cac:CreditNoteLine
            'cac:DebitNoteLine
            p_Genera_Detalles(writer, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)

            '</Invoice>
            writer.WriteEndElement()

            ' Closes any elements that a helper left open before the document ends.
            writer.WriteEndDocument()

            ' The file must be flushed and closed here, because both signing paths below open it
            ' again by path.
            writer.Flush()
            writer.Close()

            ' Created before the branch because both the fallback and the non-native path sign
            ' through it.
            Dim sb As New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean
            ' Signing has its own Try, so a signing failure logs and returns False without passing
            ' through the outer Catch that builds strMsgError.
            Try
                ' Starts empty and is the value later handed to FirmaXML.Firmar when native
                ' signing is chosen.
                Dim Certificado As String = ""
                ' The same ConfigLog check decides in p_Genera_UBLExtensions whether the signature
                ' block was written into the file.
                If (ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, Certificado)) Then
                    Dim rutaNombreArchivo As String = strRutaArchivo & "\" & strNombreArchivo
                    ' A failed native signature falls back to JKS signing rather than failing the
                    ' call.
                    Try
                        FirmaXML.Firmar(rutaNombreArchivo, Certificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        ' The same path is given as both source and target. If this fallback
                        ' throws, the outer signing Catch returns False.
                        sb.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    ' The non-native path uses the same arguments as the fallback above, with the
                    ' same path as source and target.
                    sb.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If

                ' Reached only when neither signing path threw, whichever one was used.
                Return True
            Catch ex As Exception
                ' The XML file remains on disk unsigned or partly processed, and the caller only
                ' sees False.
                log.Error(ex.Message, ex)
                Return False
            End Try
        Catch ex As Exception
            ' For example, when p_Genera_Incoterm fails, ex.Message is "|Grupo;p_Genera_Incoterm
            ' Motivo;..." and _strGrupo holds "p_Genera_Incoterm". The result is
            ' "Grupo:p_Genera_Incoterm| Mensaje:|Grupo;p_Genera_Incoterm Motivo;...".
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' writer is still Nothing when the folder creation or the writer constructor failed,
            ' so it is closed only if it was opened.
            If writer IsNot Nothing Then writer.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' cbc
    ''' </summary>
    Private Sub p_Genera_Incoterm(ByVal writer As XmlTextWriter, ByVal incoterm As ENIncoterm)
        _strGrupo = "p_Genera_Incoterm"

        Try
            ' A missing incoterm writes nothing, and the rest of the document goes on.
            If incoterm Is Nothing Then Return
            With writer
                ' cac:DeliveryTerms is written only when p_ValidaNuloVacio_Cadena accepts Valor,
                ' so an empty container is never produced.
                If p_ValidaNuloVacio_Cadena(incoterm.Valor) Then
                    .WriteStartElement("cac:DeliveryTerms")
                    p_WriteElementString(writer, incoterm.Valor, "cbc:ID", "Valor", "M")
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            ' This helper prefixes the group with "|Grupo;", while the other helpers here use
            ' "|Proc;". Only the message is carried into the new exception.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ext:UBLExtensions - Comercio Exterior
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        ' Writes its own ext:UBLExtension for foreign trade data, separate from
        ' evdaria:AdditionalInformation.
        _strGrupo = "p_Genera_ComercioExterior"

        Try

            With writer

                ' Nothing or an empty ComercioExterior list writes nothing. comprobante itself
                ' must not be Nothing.
                If comprobante.ComercioExterior Is Nothing OrElse comprobante.ComercioExterior.Count < 1 Then Return

                ' Each call to this method adds its own ext:UBLExtension sibling inside the
                ' ext:UBLExtensions opened by p_Genera_UBLExtensions.
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")

                ' Both the header and the detail helpers write inside this element, so it must
                ' stay open until both return.
                .WriteStartElement("evdaria:AdditionalInformationComex")

                'Comercio Exterior - Cabecera
                p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)
                'Comercio Exterior - Detalle
                p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)

                ' These three end calls close evdaria:AdditionalInformationComex, ext:ExtensionContent
                ' and ext:UBLExtension, in that order.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()

            End With

        Catch ex As Exception
            ' The wrapped message lets the outer Catch in GeneraArchivoXml report which extension
            ' block failed.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Valida si existe algún campo adicional que sea utilizado
    ''' </summary>
    Public Function ValidarUBL(ByVal comprobante As ENComprobante)

        ' Returns True at the first field that would feed evdaria:AdditionalInformation, otherwise
        ' False. Data this check does not detect is never written, even if the helpers would write
        ' it, so it must change together with them.
        If Not comprobante.Detraccion Is Nothing AndAlso comprobante.Detraccion.Count > 0 Then
            ' Each deduction is checked in turn, and the first qualifying field in any of them
            ' ends the whole check with True.
            For Each eDetraccion As ENDetraccion In comprobante.Detraccion

                Dim bAdicionalValidado As Boolean = False
                Dim bValidarAdicional As Boolean = True
                ' Uses And, not AndAlso, so all three Nothing tests run. The amount checks are
                ' skipped only when all three lists are Nothing.
                If (eDetraccion.Monto Is Nothing And eDetraccion.Porcentaje Is Nothing And eDetraccion.ValorReferencial Is Nothing) Then bValidarAdicional = False

                If bValidarAdicional Then
                    Dim lstMontos As New List(Of ENMonto)
                    If Not eDetraccion.Monto Is Nothing Then
                        ' Keeps only amounts whose Codigo passes p_ValidaNuloVacio and whose Valor
                        ' is above zero.
                        lstMontos = eDetraccion.Monto.Where(Function(eMonto) p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0).ToList()
                    End If

                    Dim lstPorcentajes As New List(Of ENPorcentaje)
                    If Not eDetraccion.Porcentaje Is Nothing Then
                        lstPorcentajes = eDetraccion.Porcentaje.Where(Function(ePor) p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0).ToList()
                    End If

                    Dim lstValoresReferenciales As New List(Of ENValorReferencial)
                    If Not eDetraccion.ValorReferencial Is Nothing Then
                        lstValoresReferenciales = eDetraccion.ValorReferencial.Where(Function(eValor) p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0).ToList()
                    End If

                    ' Passing this test is not enough by itself. For example, one valid Porcentaje
                    ' with Monto and ValorReferencial both Nothing gives a count of 1 here, but
                    ' neither check below holds, so the loop goes on without returning.
                    If lstMontos.Count > 0 OrElse lstPorcentajes.Count > 0 OrElse lstValoresReferenciales.Count > 0 Then

                        ' This tests the raw ValorReferencial list, not the filtered one, and
                        ' bAdicionalValidado is still False, so any element returns True.
                        If Not eDetraccion.ValorReferencial Is Nothing AndAlso eDetraccion.ValorReferencial.Count >= 1 Then
                            Dim eValorReferencial As ENValorReferencial = eDetraccion.ValorReferencial.Item(0)
                            If bAdicionalValidado = False Then Return True
                        End If

                        If Not eDetraccion.Monto Is Nothing AndAlso eDetraccion.Monto.Count >= 1 Then
                            Dim eMonto As ENMonto = eDetraccion.Monto.Item(0)
                            If bAdicionalValidado = False Then Return True
                        End If
                    End If
                End If

                ' Every inner loop below returns on its first element, so any non-empty sub-list
                ' counts as a field.
                If Not eDetraccion.RecursosHidrobiologicos Is Nothing AndAlso eDetraccion.RecursosHidrobiologicos.Count >= 1 Then
                    Dim iContDetrac As Integer = 0
                    For Each eRecursos As ENRecursosHidrobiologicos In eDetraccion.RecursosHidrobiologicos
                        iContDetrac += 1

                        If Not eRecursos.RecursosHidrobiologicos_Nombre Is Nothing AndAlso eRecursos.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                            For Each eRecNombre As ENRecursosHidrobiologicos_Nombre In eRecursos.RecursosHidrobiologicos_Nombre
                                Return True
                            Next
                        End If

                        If Not eRecursos.RecursosHidrobiologicos_Descripcion Is Nothing AndAlso eRecursos.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                            For Each eRecNombre As ENRecursosHidrobiologicos_Descripcion In eRecursos.RecursosHidrobiologicos_Descripcion
                                Return True
                            Next
                        End If

                        If Not eRecursos.RecursosHidrobiologicos_LugarDescarga Is Nothing AndAlso eRecursos.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                            For Each eRecNombre As ENRecursosHidrobiologicos_LugarDescarga In eRecursos.RecursosHidrobiologicos_LugarDescarga
                                Return True
                            Next
                        End If

                        If Not eRecursos.RecursosHidrobiologicos_FechaDescarga Is Nothing AndAlso eRecursos.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                            For Each eRecNombre As ENRecursosHidrobiologicos_FechaDescarga In eRecursos.RecursosHidrobiologicos_FechaDescarga
                                Return True
                            Next
                        End If

                        ' iContDetrac is 1 after the first pass, so only the first
                        ' RecursosHidrobiologicos entry is ever inspected.
                        If iContDetrac = 1 Then Exit For
                    Next
                End If

                If Not eDetraccion.TransporteBienes Is Nothing Then
                    If eDetraccion.TransporteBienes.Count > 0 Then
                        For Each eTransporteBienes As ENTransporteBienes In eDetraccion.TransporteBienes
                            ' In VB, a Nothing string equals "", so unset text fields count as
                            ' empty in these tests.
                            If Not eTransporteBienes.NumeroMTC = "" Then Return True
                            If Not eTransporteBienes.ConfiguracionVehicular = "" Then Return True
                            If Not eTransporteBienes.PuntoOrigen = "" Then Return True
                            If Not eTransporteBienes.PuntoDestino = "" Then Return True
                            If eTransporteBienes.ValorReferencial > 0 Then Return True
                        Next
                    End If
                End If

            Next
        End If

        'CP
        If Not comprobante.Proveedor Is Nothing AndAlso comprobante.Proveedor.Count > 0 Then
            ' Any procurement entry with an expediente, unidad ejecutora, proceso or contrato
            ' value makes the extension needed.
            For Each eProveedor As ENProveedor In comprobante.Proveedor
                If Not eProveedor.NumeroExpediente = "" Then Return True
                If Not eProveedor.CodigoUnidadEjecutora = "" Then Return True
                If Not eProveedor.NumeroProcesoSeleccion = "" Then Return True
                If Not eProveedor.NumeroContrato = "" Then Return True
            Next
        End If

        'MC
        If Not comprobante.Comercializacion Is Nothing AndAlso comprobante.Comercializacion.Count > 0 Then
            ' Mining entries count as soon as any one of their five text fields has a value.
            For Each eComercializacion As ENComercializacion In comprobante.Comercializacion
                If Not eComercializacion.CodigoConcesionMinera = "" Then Return True
                If Not eComercializacion.NroDeclaracionCompromiso = "" Then Return True
                If Not eComercializacion.NroRegistroEspecial = "" Then Return True
                If Not eComercializacion.NroResolucionAutoriza = "" Then Return True
                If Not eComercializacion.LeyMineral = "" Then Return True
            Next
        End If

        'Hoteles
        If Not comprobante.Hospedaje Is Nothing Then
            ' Hospedaje counts when any text is set, when DiasPermanencia is above zero, or when a
            ' date differs from the default DateTime value.
            If Not comprobante.Hospedaje.PaisPasaporte = "" Then Return True
            If Not comprobante.Hospedaje.PaisResidencia = "" Then Return True
            ' "01/01/0001" reads the same as day-first or month-first and equals the default
            ' DateTime value, so it stands for an unset date.
            If Not comprobante.Hospedaje.FechaIngresoPais = CDate("01/01/0001") Then Return True
            If Not comprobante.Hospedaje.FechaIngresoHospedaje = CDate("01/01/0001") Then Return True
            If Not comprobante.Hospedaje.FechaSalidaHospedaje = CDate("01/01/0001") Then Return True
            If comprobante.Hospedaje.DiasPermanencia > 0 Then Return True
            If Not comprobante.Hospedaje.FechaConsumo = CDate("01/01/0001") Then Return True
            ' The tourist package is checked only when it exists, and any one of its three fields
            ' is enough.
            If Not comprobante.Hospedaje.PaqueteTuristico Is Nothing Then
                If Not comprobante.Hospedaje.PaqueteTuristico.NombreApellido = "" Then Return True
                If Not comprobante.Hospedaje.PaqueteTuristico.TipoDocumento = "" Then Return True
                If Not comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento = "" Then Return True
            End If
        End If

        'Guias
        If Not comprobante.InformacionGuia Is Nothing Then
            ' Only NroLicencia and VehiculoMarca of the guide information are checked here.
            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) Then Return True
            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) Then Return True
        End If

        'CI - Datos especiales transportes
        If Not comprobante.Vehiculo Is Nothing AndAlso comprobante.Vehiculo.Count > 0 Then
            For Each eVehiculo As ENVehiculo In comprobante.Vehiculo
                ' Is Nothing = False means that Placa is set. The plate must also pass
                ' p_ValidaNuloVacio_Cadena.
                If eVehiculo.Placa Is Nothing = False Then
                    If p_ValidaNuloVacio_Cadena(eVehiculo.Placa) Then Return True
                End If
            Next
        End If

        'GRT
        If Not comprobante.MontosTotales Is Nothing Then

            ' The test is >= 0, so a present Gravado with Total 0 already returns True. In
            ' practice a non-negative total on either object qualifies.
            If Not comprobante.MontosTotales.Gravado Is Nothing Then
                If comprobante.MontosTotales.Gravado.Total >= 0 Then Return True
            End If

            If Not comprobante.MontosTotales.Gratuito Is Nothing Then
                If comprobante.MontosTotales.Gratuito.Total >= 0 Then Return True
            End If

        End If

        'Validar Montos adicionales generales

        For Each eMontoAdicional As ENComprobanteMontosAdicionales In comprobante.Comprobante_MontosAdicionalesGeneral
            ' The listed codes never trigger the extension. Any other code with a positive amount
            ' does. For example, code "2005" with MontoTotal "15.50" gives Val = 15.5 and returns
            ' True.
            If eMontoAdicional.Codigo <> "2003" Then
                If eMontoAdicional.Codigo <> "1001" Then
                    If eMontoAdicional.Codigo <> "1002" Then
                        If eMontoAdicional.Codigo <> "1003" Then
                            If eMontoAdicional.Codigo <> "1004" Then
                                If eMontoAdicional.Codigo <> "2001" Then
                                    If eMontoAdicional.Codigo <> "3001" Then
                                        If eMontoAdicional.Codigo <> "1005" Then 'Compensación Logística | ATU
                                            ' Val reads the leading numeric text with a period as
                                            ' the decimal sign. Text that does not start with a
                                            ' number gives 0, so it is ignored.
                                            If Val(eMontoAdicional.MontoTotal) > 0 Then Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Comprobante_MontosAdicionalesGeneral is looped above without a Nothing check, so it must
        ' be set before this method is called.
        Dim lstMultiGlosa As New List(Of String)
        Dim bMultiGlosaValidar As Boolean = False
        Dim bMultiGlosaValido As Boolean = True

        If Not comprobante.Multiglosa Is Nothing Then
            If comprobante.Multiglosa.Count > 0 Then
                ' Keeps only the glosas that p_ValidaNuloVacio_Cadena accepts. Blank entries
                ' therefore do not trigger the extension.
                lstMultiGlosa = comprobante.Multiglosa.Where(Function(ePar) p_ValidaNuloVacio_Cadena(ePar)).ToList
            End If
        End If


        ' Any consignee entry qualifies, whatever its content, and this is checked before the
        ' glosas.
        If Not comprobante.Consignatario Is Nothing Then
            If comprobante.Consignatario.Count > 0 Then
                Return True
            End If
        End If

        ' One usable glosa is enough to return True.
        If lstMultiGlosa.Count > 0 Then
            Return True
        Else
            Dim bValidarMultiGlosa As Boolean = False
            If Not comprobante.Receptor Is Nothing Then
                If comprobante.Receptor.Count >= 1 Then

                    ' Only the first receptor's phone number is checked, and further receptors are
                    ' ignored.
                    If p_ValidaNuloVacio_Cadena(comprobante.Receptor.Item(0).Telefono) Then Return True
                End If
            End If
            ' Reached only when no earlier test found data, so evdaria:AdditionalInformation is
            ' left out of the document.
            Return False
        End If

    End Function

    ''' <summary>
    ''' ext:UBLExtensions
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal ruc As String)

        _strGrupo = "p_Genera_UBLExtensions"

        Try

            With writer
                ' This container is always opened, so it appears even when none of the helpers
                ' below writes a child.
                .WriteStartElement("ext:UBLExtensions")

                ' evdaria:AdditionalInformation and its four sections are written only when ValidarUBL
                ' finds a field for them.
                If ValidarUBL(comprobante) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")

                    .WriteStartElement("evdaria:AdditionalInformation")

                    'Monto Adicionales
                    p_Genera_DatosComprobante_MontosAdicionales(writer, comprobante.Comprobante_MontosAdicionalesGeneral, comprobante)
                    'Detraccion
                    p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)
                    'Hosedaje
                    p_Genera_DatosComprobante_Hospedaje(writer, comprobante)
                    'Datos adicionales comprobantes con propiedad adicional
                    p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(writer, comprobante.ComprobantePropiedadesAdicionales, comprobante)

                    .WriteEndElement()   'Fin evdaria:AdditionalInformation

                    .WriteEndElement()  'Fin ext:ExtensionContent
                    .WriteEndElement()  'Fin ext:UBLExtension
                End If

                'Campos adicionales EVDARIA
                p_Genera_EVDARIA(writer, comprobante)

                'CI - Secundario
                p_Genera_InformacionGuiaSecundario(writer, comprobante)

                'Notas
                p_Genera_Notas(writer, comprobante)

                'Datos de Integración
                p_Genera_IntegracionExtension(writer, comprobante)

                'Grilla del comprobante
                p_Genera_GrillaComprobante(writer, comprobante)

                'Grilla Comercial
                p_Genera_GrillaComercial(writer, comprobante)

                'Campos opcionales del receptor
                p_Genera_ReceptorOpcionales(writer, comprobante)

                'datos Comercio Exterior 
                p_Genera_ComercioExterior(writer, comprobante)

                'Datos de vehículos de transporte
                p_Genera_Vehiculo(writer, comprobante)

                'Datos de salud
                p_Genera_Salud(writer, comprobante)

                'Datos de tipo de cliente
                p_Genera_TipoPlantilla(writer, comprobante)

                'Datos de anticipos 
                p_Genera_Anticipo(writer, comprobante)

                'Datos de direccion  
                p_Genera_Comercial(writer, comprobante)
                ' The address helpers run in this order, and their blocks appear in the file in
                ' the same order.
                p_Genera_Sucursal(writer, comprobante)

                'Datos de cargo
                p_Genera_AgenteCarga(writer, comprobante)

                'Datos de Fondo de garantia
                p_Genera_FondoGarantia(writer, comprobante)

                'Datos de Grilla de textos
                p_Genera_Texto(writer, comprobante)

                'Datos de Glosa de descuento
                p_Genera_GlosaDescuento(writer, comprobante)

                'Datos de Alias Cliente
                p_Genera_AliasCliente(writer, comprobante)

                'Datos de Medio de Pago
                p_Genera_TipoPago(writer, comprobante)

                'Precio de venta por ítem
                p_Genera_PrecioVentaItem(writer, comprobante)

                'Redondeo
                p_Genera_redondeo(writer, comprobante)

                'Datos de educación
                p_Genera_Educacion(writer, comprobante)

                'Monto en Letras Adicional
                p_Genera_MontoLetrasAdicional(writer, comprobante)

                'Datos de Cliente en XML
                p_Genera_AutenticacionCorreo(writer, comprobante, ruc)

                ' These two blocks come after all the data extensions and before the optional
                ' signature block.
                p_Genera_AdditionalInformationRequest(writer, comprobante)

                p_Genera_AdditionalInformationSupervisor(writer, comprobante)

                ' This is the same ConfigLog test that GeneraArchivoXml uses to choose native
                ' signing, so the block is present whenever native signing is tried. It stays in
                ' the file even if that signing fails and JKS signing is used instead.
                If ConfigLog.UtilizaFirmaNativa(ruc, "") Then
                    p_Genera_BloqueFirma(writer, comprobante)
                End If

                ' This must be the last write of the method, because the caller continues with cbc
                ' elements at the Invoice level.
                .WriteEndElement()  'Fin ext:UBLExtensions

            End With

        Catch ex As Exception
            ' Any helper failure inside the extensions surfaces here with this group name and the
            ' helper's message.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

End Class

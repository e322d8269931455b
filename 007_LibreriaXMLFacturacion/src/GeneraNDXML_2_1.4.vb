' Builds a UBL DebitNote XML file from a General object, then signs that file in place.
' GeneraArchivoXml opens one XmlTextWriter on the target path and writes the root element with its
' namespace declarations. It then passes that same writer through a fixed sequence of section
' writers, so element order in the file is exactly call order. Each helper stores its own name in
' the shared _strGrupo before working and rethrows failures with that name. Signing starts only
' after the writer is closed, and uses either a native certificate or the SignatureBean key store
' route.
Imports Libreria.XML.Facturacion.ConfigLog
Imports System.Text
Imports System.Math

Partial Public Class GeneraNDXML_2_1

#Region "Generar Documento XML"

#Region "Funciones"


#Region "Cliente"

    ''' <summary>
    ''' Writes one evdaria:Detail for each line that has foreign trade detail, using only the first
    ''' entry of that line's list.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle))
        Dim mywriter As System.Xml.XmlTextWriter
        Dim miDetalle As ENComercioExteriorDetalle
        ' Stored in the shared field so the catch below can name this group. Any helper that runs
        ' later overwrites it, so a message always carries the most recently set group name.
        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"
        Try
            ' Used only to format numeric values through f_transformar_decimales, so packages and
            ' weights keep the decimals that method produces instead of a fixed format.
            Dim procesaFactura As New ProcesaFactura
            mywriter = writer
            For i = 0 To comprobanteDetalles.Count - 1
                If comprobanteDetalles(i).ComprobanteComercioExteriorDetalle IsNot Nothing Then
                    ' An empty list is skipped just like Nothing, so no empty evdaria:Detail
                    ' element is ever opened for a line.
                    If comprobanteDetalles(i).ComprobanteComercioExteriorDetalle.Count = 0 Then Continue For
                    miDetalle = comprobanteDetalles(i).ComprobanteComercioExteriorDetalle(0)
                    mywriter.WriteStartElement("evdaria:Detail")
                    p_WriteElementString(writer, i + 1, "evdaria:ID", "numero automatico", "C")
                    p_WriteElementString(writer, procesaFactura.f_transformar_decimales(miDetalle.Paquetes), "evdaria:Packages", "Paquetes", "C")
                    ' NetWT is written only with a unit, and the unit and value go together. A net
                    ' weight whose unit is empty, or Nothing (VB compares Nothing as equal to ""),
                    ' is left out entirely.
                    If miDetalle.PesoNetoUnidad <> "" Then
                        mywriter.WriteStartElement("evdaria:NetWT")
                        p_WriteElementString(writer, miDetalle.PesoNetoUnidad, "evdaria:UnitCode", "PesoNetoUnidad", "M")
                        p_WriteElementString(writer, procesaFactura.f_transformar_decimales(miDetalle.PesoNeto), "evdaria:Value", "PesoNeto", "M")
                        mywriter.WriteEndElement()
                    End If
                    ' Same rule as the net weight: with no gross weight unit, the GrossWT element
                    ' and its value are both omitted.
                    If miDetalle.PesoBrutoUnidad <> "" Then
                        mywriter.WriteStartElement("evdaria:GrossWT")
                        p_WriteElementString(writer, miDetalle.PesoBrutoUnidad, "evdaria:UnitCode", "PesoBrutoUnidad", "M")
                        p_WriteElementString(writer, procesaFactura.f_transformar_decimales(miDetalle.PesoBruto), "evdaria:Value", "PesoBruto", "M")
                        mywriter.WriteEndElement()
                    End If

                    ' Closes the evdaria:Detail opened above. Both optional weight elements were
                    ' already closed inside their If blocks, so the nesting stays balanced
                    ' whichever of them were written.
                    mywriter.WriteEndElement()
                End If
            Next
            mywriter = Nothing
        Catch ex As Exception
            ' The new exception keeps only the message text, prefixed with the group name; the
            ' original exception is not attached as an inner exception.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Writes one cac:PaymentExchangeRate per entry in comprobante.TipoCambio, in list order. A
    ''' Nothing list writes nothing, and an empty list falls straight through the loop.
    ''' </summary>
    Private Sub p_Genera_TipoCambio(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        Dim mywritter As System.Xml.XmlTextWriter
        _strGrupo = "p_Genera_TipoCambio"
        Try
            If comprobante.TipoCambio IsNot Nothing Then
                For i = 0 To comprobante.TipoCambio.Count - 1
                    mywritter = writer
                    mywritter.WriteStartElement("cac:PaymentExchangeRate")
                    p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")
                    p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")
                    ' The rate is written only when positive, with three decimals. For example,
                    ' 3.7456 becomes "3.746". The source and target currencies are still written
                    ' when the rate is zero, so the element can appear without a CalculationRate.
                    If comprobante.TipoCambio(i).TipoCambio > 0 Then
                        p_WriteElementString(writer, comprobante.TipoCambio(i).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")
                    End If
                    mywritter.WriteEndElement()
                    mywritter = Nothing
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when both the XML writing and the signing finish without an exception.
    ''' strMsgError is filled only by failures in the writing phase. A signing failure is logged and
    ''' returns False, leaving strMsgError as it was.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String,
                                   ByVal oGeneral As General, ByVal strRutaLog As String, ByVal strCertificado As String, ByRef strMsgError As String) As Boolean
        GeneraArchivoXml = False
        Dim writer As System.Xml.XmlTextWriter = Nothing
        _strGrupo = "GeneraArchivoXml"

        Try

            ' Creates the output folder if it is missing, so the writer below can create the file.
            If Not IO.Directory.Exists(strRutaArchivo) Then MkDir(strRutaArchivo)
            ' The path is joined with a backslash. The XmlTextWriter constructor creates the file,
            ' or truncates it if it exists, so a previous file with the same name is replaced.
            writer = New System.Xml.XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)
            writer.Formatting = System.Xml.Formatting.Indented

            'Inicio de Escritura
            writer.WriteStartDocument()
            ' Root element for a UBL debit note. The default namespace and every prefix used by
            ' the section writers are declared once here as attributes, and all child elements
            ' rely on these declarations.
            writer.WriteStartElement("DebitNote")
            writer.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:DebitNote-2")
            writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            writer.WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            writer.WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            writer.WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            writer.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            writer.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            ' The evdaria prefix must be declared here because every custom extension element uses
            ' it.
            writer.WriteAttributeString("xmlns:evdaria", "http://tempuri.org/")

            ' The order of these calls fixes the order of the sections in the document.
            ' UBLExtensions must come first, because it is the first child written under
            ' DebitNote.
            p_Genera_UBLExtensions(writer, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc)
            p_Genera_DatosComprobante(writer, oGeneral.oENComprobante)
            p_Genera_MotivoEmision(writer, oGeneral.oENComprobante.ComprobanteMotivosDocumentos)
            p_Genera_OrderReference(writer, oGeneral.oENComprobante)
            p_Genera_ReferenciaFactura(writer, oGeneral.oENComprobante.ComprobanteNotaCreditoDocRef)
            p_Genera_DatosGuiaRemision(writer, oGeneral.oENComprobante.ComprobanteGuia)
            p_Genera_DatosOtrosDocumentos(writer, oGeneral.oENComprobante.ComprobanteOtrosDocumentos)
            p_Genera_NotaReferenciaActivos(writer, oGeneral.oENComprobante)
            p_Genera_DatosReferenciaFirma(writer, oGeneral.oENEmpresa)
            p_Genera_DatosEmisor(writer, oGeneral.oENEmpresa, oGeneral.oENComprobante)
            p_Genera_DatosCliente(writer, oGeneral.oENComprobante)
            p_Genera_ImpuestoGlobales(writer, oGeneral.oENComprobante.ComprobanteImpuestos, oGeneral.oENComprobante)
            p_Genera_Totales(writer, oGeneral.oENComprobante)
            ' Line details are written last, after totals, so they end the document body.
            p_Genera_Detalles(writer, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)
            ' Closes DebitNote. WriteEndDocument then closes any element a helper may have left
            ' open.
            writer.WriteEndElement()
            writer.WriteEndDocument()
            ' Flush and Close must run before signing: the signer reads the file from disk, and
            ' Close releases the file handle so the file can be rewritten.
            writer.Flush()
            writer.Close()
            'Fin de Escritura
            Dim myFirmaCtr As New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean
            Try
                Dim nombreCertificado As String = ""
                ' The choice depends on the company Ruc. The same UtilizaFirmaNativa check with
                ' the same Ruc decides, in p_Genera_UBLExtensions, whether the signature block was
                ' written into the file.
                If UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, nombreCertificado) Then
                    Dim archivoXML As String = strRutaArchivo & "\" & strNombreArchivo
                    Try
                        ' Signs the closed file in place, using the certificate name handed over
                        ' with the check above.
                        FirmaXML.Firmar(archivoXML, nombreCertificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        ' Fallback when native signing throws. The same path is given as both
                        ' input and output, so the key store signer overwrites the unsigned file
                        ' with the signed one.
                        myFirmaCtr.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    myFirmaCtr.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If
                ' Reached only when whichever signing path ran finished without throwing.
                Return True
            Catch ex As Exception
                ' A signing failure is only logged here. Unlike the outer catch, it does not write
                ' anything to strMsgError.
                log.Error(ex.Message, ex)
                Return False
            End Try
        Catch ex As Exception
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' Closes the writer if it was created, releasing the partly written file after a
            ' writing-phase failure.
            If writer IsNot Nothing Then writer.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the ext:UBLExtensions block. An optional evdaria:AdditionalInformation extension
    ''' holding totals and withholding data comes first, followed by the other extension writers,
    ''' which each decide for themselves whether to write anything.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante, ruc As String)
        Dim mywriter As System.Xml.XmlTextWriter
        _strGrupo = "p_Genera_UBLExtensions"
        Try

            mywriter = writer
            mywriter.WriteStartElement("ext:UBLExtensions")

            ' fnCrearUblExtension decides whether this extension, with its three nested wrapper
            ' elements, is written at all. When it returns False, the totals and withholding data
            ' are not written here.
            If fnCrearUblExtension(comprobante) Then
                mywriter.WriteStartElement("ext:UBLExtension")
                mywriter.WriteStartElement("ext:ExtensionContent")
                mywriter.WriteStartElement("evdaria:AdditionalInformation")
                ' Totals go before the withholding data because both write into the same
                ' evdaria:AdditionalInformation element, in call order.
                p_Genera_DatosComprobante_MontosTotales(writer, comprobante, comprobante.Comprobante_MontosAdicionalesGeneral)
                p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)
                ' Closes evdaria:AdditionalInformation, ext:ExtensionContent and ext:UBLExtension,
                ' in reverse order of opening. Removing any one of these leaves later elements
                ' nested in the wrong parent.
                mywriter.WriteEndElement()
                mywriter.WriteEndElement()
                mywriter.WriteEndElement()
            End If

            ' These writers run whether or not the block above was written, and they add their
            ' output inside ext:UBLExtensions in call order.
            p_Genera_EVDARIA(writer, comprobante)
            p_Genera_AdditionalInformationDocument(writer, comprobante)

            p_Genera_IntegracionExtension(writer, comprobante)
            p_Genera_Recargo(writer, comprobante)
            p_Genera_GrillaComprobante(writer, comprobante)
            p_Genera_GrillaComercial(writer, comprobante)
            p_Genera_ReceptorOpcionales(writer, comprobante)
            p_Genera_ComercioExterior(writer, comprobante)
            p_Genera_Vehiculo(writer, comprobante)
            p_Genera_Salud(writer, comprobante)
            p_Genera_TipoPlantilla(writer, comprobante)
            p_Genera_Texto(writer, comprobante)
            p_Genera_Sucursal(writer, comprobante)
            p_Genera_FondoGarantia(writer, comprobante)
            p_Genera_AliasCliente(writer, comprobante)
            p_Genera_TipoPago(writer, comprobante)
            p_Genera_PrecioVentaItem(writer, comprobante)
            p_Genera_redondeo(writer, comprobante)
            p_Genera_Educacion(writer, comprobante)
            p_Genera_AutenticacionCorreo(writer, comprobante, ruc)
            p_Genera_MontoLetrasAdicional(writer, comprobante)
            ' The signature block is added only when this Ruc signs natively, which matches the
            ' signing branch chosen later in GeneraArchivoXml.
            If (UtilizaFirmaNativa(ruc)) Then
                p_Genera_BloqueFirma(writer, comprobante)
            End If


            ' Closes ext:UBLExtensions. It must be the last write here, since the signature block
            ' above also belongs inside it.
            mywriter.WriteEndElement()
            mywriter = Nothing
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes withholding data, then supplier and trade data, as children of the
    ''' evdaria:AdditionalInformation element that p_Genera_UBLExtensions keeps open around this
    ''' call. Each entry becomes an AdditionalMonetaryTotal or an AdditionalProperty with an ID and
    ''' a value. Nothing or empty lists write nothing.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As System.Xml.XmlTextWriter, ByVal detracciones As List(Of ENDetraccion), comprobante As ENComprobante)
        Dim mywriter As System.Xml.XmlTextWriter
        Dim bAddMonetaryTotal As Boolean
        Dim AdditionalMonetaryTotal As List(Of ENMonto)
        Dim AdditionalMonetaryTotalPor As List(Of ENPorcentaje)
        Dim AdditionalMonetaryTotalVal As List(Of ENValorReferencial)
        _strGrupo = "p_Genera_DatosComprobante_Detraccion"
        Try


            If detracciones IsNot Nothing Then
                If detracciones.Count > 0 Then
                    For Each detraccion As ENDetraccion In detracciones
                        mywriter = writer

                        '#Region "Detraccion"
                        bAddMonetaryTotal = True
                        ' Skips the monetary total only when all three lists are Nothing. Empty
                        ' lists still pass here, and they are filtered out below.
                        If detraccion.Monto Is Nothing And detraccion.Porcentaje Is Nothing And detraccion.ValorReferencial Is Nothing Then
                            bAddMonetaryTotal = False
                        End If

                        If bAddMonetaryTotal Then
                            'debe de enviarse la detraccion del monto cuando el monto >0
                            AdditionalMonetaryTotal = New List(Of ENMonto)
                            If detraccion.Monto IsNot Nothing Then
                                ' Keeps only entries whose code passes p_ValidaNuloVacio and whose
                                ' value is above zero. Because And evaluates both sides, Valor is
                                ' read for every entry.
                                AdditionalMonetaryTotal = (From eMonto In detraccion.Monto
                                          Where (p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0)).ToList
                            End If
                            AdditionalMonetaryTotalPor = New List(Of ENPorcentaje)
                            If detraccion.Porcentaje IsNot Nothing Then
                                AdditionalMonetaryTotalPor = (From ePor In detraccion.Porcentaje
                                          Where (p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0)).ToList
                            End If
                            AdditionalMonetaryTotalVal = New List(Of ENValorReferencial)
                            If detraccion.ValorReferencial IsNot Nothing Then
                                AdditionalMonetaryTotalVal = (From eValor In detraccion.ValorReferencial
                                        Where (p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0)).ToList
                            End If
                            ' The element is opened only when at least one valid percentage or
                            ' reference value remains after filtering, so an empty
                            ' evdaria:AdditionalMonetaryTotal is never written.
                            If AdditionalMonetaryTotalPor.Count > 0 Or AdditionalMonetaryTotalVal.Count > 0 Then
                                ' Ensures a single evdaria:ID. It takes the reference value code
                                ' when there is one, otherwise the percentage code.
                                Dim bIdEnviado As Boolean = False
                                mywriter.WriteStartElement("evdaria:AdditionalMonetaryTotal")
                                If (detraccion.ValorReferencial IsNot Nothing) Then
                                        If AdditionalMonetaryTotalVal.Count >= 1 Then
                                            ' Only the first valid reference value is written; any
                                            ' further valid entries are ignored.
                                            Dim monto As ENValorReferencial = AdditionalMonetaryTotalVal.Item(0)
                                            If Not bIdEnviado Then
                                                p_WriteElementString(writer, monto.Codigo, "evdaria:ID", "CodigoMontoDetraccion", "M")
                                                bIdEnviado = True
                                            End If

                                            mywriter.WriteStartElement("evdaria:ReferenceAmount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            ' The value is rounded to two places and formatted
                                            ' with at least one integer digit. For example, 0.5
                                            ' gives "0.50" and 1234.567 gives "1234.57".
                                            ' Math.Round uses round-half-to-even by default, so
                                            ' 0.125 gives "0.12".
                                            p_WriteValues(writer, Round(monto.Valor, 2).ToString("#0.00"), "ValorReferenciaDetraccion", "M")
                                            mywriter.WriteEndElement()
                                        End If
                                End If
                                If detraccion.Porcentaje IsNot Nothing Then
                                    If AdditionalMonetaryTotalPor.Count >= 1 Then
                                        Dim monto As ENPorcentaje = AdditionalMonetaryTotalPor.Item(0)
                                        If Not bIdEnviado Then
                                            p_WriteElementString(writer, monto.Codigo, "evdaria:ID", "CodigoMontoDetraccion", "M")
                                            bIdEnviado = True
                                        End If
                                        ' The percentage is rounded to two places but converted
                                        ' with the default ToString, so its text form, unlike the
                                        ' reference amount's, has no fixed format. It is written
                                        ' after the reference amount, inside the same element.
                                        p_WriteElementString(writer, Round(monto.Valor, 2).ToString(), "evdaria:Percent", "ValorPorcentajeDetraccion", "M")
                                    End If
                                End If

                                ' Closes evdaria:AdditionalMonetaryTotal, which by now holds a
                                ' single ID followed by an optional ReferenceAmount and an
                                ' optional Percent.
                                mywriter.WriteEndElement()
                            End If
                        End If

                        '#End Region

                        'RecursosHidrobiologicos

                        If detraccion.RecursosHidrobiologicos IsNot Nothing Then
                            ' Every name of every resource entry becomes its own
                            ' AdditionalProperty, using the entry's own code as its ID. Entries
                            ' whose name list is Nothing or empty are skipped.
                            If detraccion.RecursosHidrobiologicos.Count >= 1 Then
                                For Each RecursosHidrobiologicos In detraccion.RecursosHidrobiologicos
                                    If RecursosHidrobiologicos.RecursosHidrobiologicos_Nombre IsNot Nothing Then
                                        If RecursosHidrobiologicos.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                            For Each Nombre In RecursosHidrobiologicos.RecursosHidrobiologicos_Nombre
                                                mywriter.WriteStartElement("evdaria:AdditionalProperty")
                                                p_WriteElementString(writer, Nombre.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                                                p_WriteElementString(writer, Nombre.Nombre, "evdaria:Value", "NombreRecursosHidrobiologicos_Nombre", "M")
                                                mywriter.WriteEndElement()
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        '#Region "Transporte de bienes detraccion"
                        If detraccion.TransporteBienes IsNot Nothing Then
                            If detraccion.TransporteBienes.Count > 0 Then
                                Dim miTransporte As ENTransporteBienes
                                For Each miTransporte In detraccion.TransporteBienes
                                    ' Each non-empty transport field gets an AdditionalProperty
                                    ' under a fixed ID code. Nothing counts as empty in VB string
                                    ' comparison, so unset fields are skipped.
                                    If miTransporte.NumeroMTC <> "" Then
                                        mywriter.WriteStartElement("evdaria:AdditionalProperty")
                                        p_WriteElementString(writer, "3006", "evdaria:ID", "NumeroMTC", "M")
                                        p_WriteElementString(writer, miTransporte.NumeroMTC, "evdaria:Value", "NumeroMTC", "M")
                                        mywriter.WriteEndElement()
                                    End If
                                    If miTransporte.ConfiguracionVehicular <> "" Then
                                        mywriter.WriteStartElement("evdaria:AdditionalProperty")
                                        p_WriteElementString(writer, "3007", "evdaria:ID", "ConfiguracionVehicular", "M")
                                        p_WriteElementString(writer, miTransporte.ConfiguracionVehicular, "evdaria:Value", "ConfiguracionVehicular", "M")
                                        mywriter.WriteEndElement()
                                    End If
                                    If miTransporte.PuntoOrigen <> "" Then
                                        mywriter.WriteStartElement("evdaria:AdditionalProperty")
                                        p_WriteElementString(writer, "3008", "evdaria:ID", "PuntoOrigen", "M")
                                        p_WriteElementString(writer, miTransporte.PuntoOrigen, "evdaria:Value", "PuntoOrigen", "M")
                                        mywriter.WriteEndElement()
                                    End If
                                    If miTransporte.PuntoDestino <> "" Then
                                        mywriter.WriteStartElement("evdaria:AdditionalProperty")
                                        p_WriteElementString(writer, "3009", "evdaria:ID", "PuntoDestino", "M")
                                        p_WriteElementString(writer, miTransporte.PuntoDestino, "evdaria:Value", "PuntoDestino", "M")
                                        mywriter.WriteEndElement()
                                    End If
                                    ' Written only when positive, through f_transformar_decimales
                                    ' rather than Round, unlike the reference amount above.
                                    If miTransporte.ValorReferencial > 0 Then
                                        Dim miFactura As New ProcesaFactura
                                        'se forma ValorReferencial para transportista
                                        mywriter.WriteStartElement("evdaria:AdditionalProperty")
                                        p_WriteElementString(writer, "3010", "evdaria:ID", "ValorReferencial", "M")
                                        'Permite ilimitación de decimales
                                        p_WriteElementString(writer, miFactura.f_transformar_decimales(miTransporte.ValorReferencial), "evdaria:Value", "ValorReferencial", "M")
                                        mywriter.WriteEndElement()
                                    End If
                                Next
                            End If
                        End If
                        '#End Region
                        mywriter = Nothing
                    Next
                End If
            End If

            'localizar informacion proveedor
            If comprobante.Proveedor IsNot Nothing Then
                ' Supplier data sits outside the withholding loop. It is written once per
                ' comprobante, even when there is no withholding list.
                If comprobante.Proveedor.Count > 0 Then
                    Dim miproveedor As ENProveedor
                    For Each miproveedor In comprobante.Proveedor
                        ' Same pattern as the transport fields: each non-empty field becomes an
                        ' AdditionalProperty under its own fixed ID code, in a fixed order.
                        If miproveedor.NumeroExpediente <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5000", "evdaria:ID", "NumeroExpediente", "M")
                            p_WriteElementString(writer, miproveedor.NumeroExpediente, "evdaria:Value", "NumeroExpediente", "M")
                            writer.WriteEndElement()
                        End If
                        If miproveedor.CodigoUnidadEjecutora <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5001", "evdaria:ID", "CodigoUnidadEjecutora", "M")
                            p_WriteElementString(writer, miproveedor.CodigoUnidadEjecutora, "evdaria:Value", "CodigoUnidadEjecutora", "M")
                            writer.WriteEndElement()
                        End If
                        If miproveedor.NumeroProcesoSeleccion <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5002", "evdaria:ID", "NumeroProcesoSeleccion", "M")
                            p_WriteElementString(writer, miproveedor.NumeroProcesoSeleccion, "evdaria:Value", "NumeroProcesoSeleccion", "M")
                            writer.WriteEndElement()
                        End If
                        If miproveedor.NumeroContrato <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5003", "evdaria:ID", "NumeroContrato", "M")
                            p_WriteElementString(writer, miproveedor.NumeroContrato, "evdaria:Value", "NumeroContrato", "M")
                            writer.WriteEndElement()
                        End If
                    Next
                End If
            End If

            'LOCALIZAR INFORMACION COMERCIALIZACION
            If comprobante.Comercializacion IsNot Nothing Then
                ' Like the supplier data, trade data is written once per comprobante, after all
                ' withholding entries.
                If comprobante.Comercializacion.Count > 0 Then
                    Dim miComercializacion As ENComercializacion
                    For Each miComercializacion In comprobante.Comercializacion
                        ' Each non-empty field becomes an AdditionalProperty with a fixed ID code,
                        ' written in the order of these checks.
                        If miComercializacion.CodigoConcesionMinera <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6000", "evdaria:ID", "CodigoConcesionMinera", "M")
                            p_WriteElementString(writer, miComercializacion.CodigoConcesionMinera, "evdaria:Value", "CodigoConcesionMinera", "M")
                            writer.WriteEndElement()
                        End If
                        If miComercializacion.NroDeclaracionCompromiso <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6001", "evdaria:ID", "NroDeclaracionCompromiso", "M")
                            p_WriteElementString(writer, miComercializacion.NroDeclaracionCompromiso, "evdaria:Value", "NroDeclaracionCompromiso", "M")
                            writer.WriteEndElement()
                        End If
                        If miComercializacion.NroRegistroEspecial <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6002", "evdaria:ID", "NroRegistroEspecial", "M")
                            p_WriteElementString(writer, miComercializacion.NroRegistroEspecial, "evdaria:Value", "NroRegistroEspecial", "M")
                            writer.WriteEndElement()
                        End If
                        If miComercializacion.NroResolucionAutoriza <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6003", "evdaria:ID", "NroResolucionAutoriza", "M")
                            p_WriteElementString(writer, miComercializacion.NroResolucionAutoriza, "evdaria:Value", "NroResolucionAutoriza", "M")
                            writer.WriteEndElement()
                        End If
                        If miComercializacion.LeyMineral <> "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6004", "evdaria:ID", "LeyMineral", "M")
                            p_WriteElementString(writer, miComercializacion.LeyMineral, "evdaria:Value", "LeyMineral", "M")
                            writer.WriteEndElement()
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' This message uses the prefix "|Proc;", while the other helpers here use "|Grupo;".
            ' Anything that parses these messages sees a different key for this group.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region
#End Region
End Class

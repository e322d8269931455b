' Builds a consolidated summary XML document of receipts, with a SummaryDocuments root, writes it
' to disk and then signs the file in place. GeneraArchivoXml opens one XmlTextWriter and passes it
' to the private section writers in a fixed order: extensions, header, signature block, issuer,
' then one line per detail. Each detail line in turn calls the amounts, other-charges and tax
' writers. Because the writer only moves forward, the call order is the element order in the
' output. Section writers record their name in _strGrupo and rethrow failures with it, so the
' public method can report where generation stopped.
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports org.evdaria.comprobanteelectronico.model.xml.ctr

''' <summary>
''' Generates and signs one summary file per call to GeneraArchivoXml; the private section writers
''' assume the root element is already open on the writer they receive.
''' </summary>
Public Class GeneraConsolidadoXML
    Private log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GeneraConsolidadoXML))
    ''' <summary>
    ''' Name of the section most recently entered, set at the start of each section writer; the
    ''' error message in GeneraArchivoXml reports it, so it names the section that failed, since
    ''' sections run one after another.
    ''' </summary>
    Private _strGrupo As String = ""

    ''' <summary>
    ''' Returns True only when both writing and signing succeed. A writing failure fills
    ''' strMsgError, closes the writer, deletes the partial file and returns False. A signing
    ''' failure is logged and returns False, but leaves strMsgError unchanged and keeps the unsigned
    ''' file.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String, ByVal oGeneral As General, ByVal strRutaLog As String, ByVal strCertificado As String, ByRef strMsgError As String) As Boolean
        Dim objWriter As XmlTextWriter = Nothing
        _strGrupo = "GeneraArchivoXml"
        Try
            ' MkDir creates the output folder on first use so that the XmlTextWriter constructor
            ' can create the file.
            If Not Directory.Exists(strRutaArchivo) Then
                MkDir(strRutaArchivo)
            End If

            ' The file path is the folder and name joined with a backslash; the same expression is
            ' rebuilt below for signing and cleanup and must stay identical.
            objWriter = New XmlTextWriter(strRutaArchivo + "\" & strNombreArchivo, System.Text.Encoding.UTF8)
            objWriter.Formatting = Formatting.Indented
            objWriter.WriteStartDocument()

            ' Prefixed element names such as "cbc:ID" are written literally and resolve through
            ' the xmlns attributes declared here on the root, so every prefix used by the section
            ' writers needs a declaration in this list.
            objWriter.WriteStartElement("SummaryDocuments")
            objWriter.WriteAttributeString("xmlns", "urn:sunat:names:specification:ubl:peru:schema:xsd:SummaryDocuments-1")
            objWriter.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            objWriter.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            objWriter.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            objWriter.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            objWriter.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            objWriter.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            objWriter.WriteAttributeString("xsi:schemaLocation", "urn:sunat:names:specification:ubl:peru:schema:xsd:SummaryDocuments-1 ..\xsd\maindoc\UBLPE-SummaryDocuments-1.1.xsd")

            ' The sections must be called in this order because each one writes its elements
            ' straight to the output stream.
            p_Genera_UBLExtensions(objWriter, oGeneral.oENEmpresa.Ruc)
            p_Genera_Cabecera(objWriter, oGeneral.oENConsolidadoBoletas)
            p_Genera_Firma(objWriter, oGeneral.oENEmpresa)
            p_Genera_DatosEmisor(objWriter, oGeneral.oENEmpresa)
            p_Genera_Detalles(objWriter, oGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle)

            ' Closes SummaryDocuments; the writer is then closed so that the complete file is on
            ' disk before either signer reads it.
            objWriter.WriteEndElement()
            objWriter.WriteEndDocument()
            objWriter.Flush()
            objWriter.Close()
            'Firma de Documento
            Dim JFE As New SignatureBean
            Try
                Dim nombreCertificado As String = ""
                ' Uses the same UtilizaFirmaNativa check as p_Genera_UBLExtensions, so the native
                ' path always receives a file that has the ExtensionContent element.
                ' nombreCertificado is passed to the check and then handed to FirmaXML.Firmar.
                If ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, nombreCertificado) Then
                    Dim filepath As String = strRutaArchivo & "\" & strNombreArchivo
                    Try
                        FirmaXML.Firmar(filepath, nombreCertificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        ' If native signing throws, it is logged and the JKS signer is used
                        ' instead, with the same file as both input and output.
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        JFE.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ModGeneral.ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    ' Without native signing, the repository signer rewrites the file in place,
                    ' using the repository path from ModGeneral and the certificate user and
                    ' passwords from oGeneral.
                    JFE.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ModGeneral.ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If

                Return True
            Catch ex As Exception
                log.Error(ex.Message, ex)
                Return False
            End Try

        Catch ex As Exception
            ' Builds the caller's message from _strGrupo and the exception text. For a section
            ' failure the text already carries that section's own "|Grupo;" prefix.
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' objWriter is Nothing if the failure happened before or inside the writer
            ' constructor, so it is checked before closing.
            If objWriter IsNot Nothing Then
                objWriter.Close()
            End If
            ' Removes the partially written file so that callers never find an incomplete document
            ' under that name.
            If File.Exists(strRutaArchivo & "\" & strNombreArchivo) Then
                File.Delete(strRutaArchivo & "\" & strNombreArchivo)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always writes an ext:UBLExtensions element. It contains an empty
    ''' UBLExtension/ExtensionContent pair only when native signing applies to the given RUC;
    ''' otherwise the element is empty.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByVal writer As XmlTextWriter, ByVal ruc As String)
        _strGrupo = "p_Genera_UBLExtensions"
        Try

            With writer
                .WriteStartElement("ext:UBLExtensions")
                Dim nombreCertificado As String = ""
                If ConfigLog.UtilizaFirmaNativa(ruc, nombreCertificado) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the version IDs, the summary ID and two dates. The dates are built as year, two-digit
    ''' month and two-digit day joined by hyphens, so month 3 and day 5 end in "-03-05".
    ''' </summary>
    Private Sub p_Genera_Cabecera(ByVal writer As XmlTextWriter, ByVal dt As ENConsolidadoBoletas)
        _strGrupo = "p_Genera_Cabecera"
        Try
            With writer
                .WriteElementString("cbc:UBLVersionID", "2.0")
                .WriteElementString("cbc:CustomizationID", "1.0")
                ' CodigoGenerado is trimmed, so a Nothing value throws here and the error is
                ' reported under this section.
                p_WriteElementString(writer, dt.CodigoGenerado.Trim(), "cbc:ID", "SerieNumero", "M")
                ' ReferenceDate comes from FechaEmision and IssueDate from FechaGeneracion.
                ' Convert.ToDateTime throws on text it cannot parse.
                p_WriteElementString(writer, Convert.ToDateTime(dt.FechaEmision).Year & "-" & Convert.ToDateTime(dt.FechaEmision).ToString("MM") & "-" & Convert.ToDateTime(dt.FechaEmision).ToString("dd"), "cbc:ReferenceDate", "FechaEmision", "M")
                p_WriteElementString(writer, Convert.ToDateTime(dt.FechaGeneracion).Year & "-" & Convert.ToDateTime(dt.FechaGeneracion).ToString("MM") & "-" & Convert.ToDateTime(dt.FechaGeneracion).ToString("dd"), "cbc:IssueDate", "FechaEmision", "M")
            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the cac:Signature block with fixed IDs; only the party's cbc:ID comes from the
    ''' company RUC.
    ''' </summary>
    Private Sub p_Genera_Firma(ByVal writer As XmlTextWriter, ByVal dt As ENEmpresa)
        _strGrupo = "p_Genera_Firma"
        Try
            With writer
                .WriteStartElement("cac:Signature")
                .WriteElementString("cbc:ID", "IDSignKG")
                .WriteStartElement("cac:SignatoryParty")
                .WriteStartElement("cac:PartyIdentification")
                p_WriteElementString(writer, dt.Ruc, "cbc:ID", "Ruc", "M")
                .WriteEndElement()
                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                ' The party name is written as a CDATA section with fixed text.
                .WriteCData("SUNAT")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the issuer: RUC, document type code, and the business name as CDATA inside nested
    ''' Party and PartyLegalEntity elements. Each WriteStartElement is matched by one
    ''' WriteEndElement below.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByVal writer As XmlTextWriter, ByVal dt As ENEmpresa)
        _strGrupo = "p_Genera_DatosEmisor"
        Try
            With writer
                .WriteStartElement("cac:AccountingSupplierParty") ' Apertura Nodo Empresa
                p_WriteElementString(writer, dt.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                ' CodigoTipoDocumento is written directly, not through p_WriteElementString.
                .WriteElementString("cbc:AdditionalAccountID", dt.CodigoTipoDocumento)
                .WriteStartElement("cac:Party")
                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                p_WriteCData(writer, dt.RazonSocial, "RazonSocial", "M")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement() ' Fin Nodo Empresa

            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes one sac:SummaryDocumentsLine per detail item in list order. An empty list writes no
    ''' lines, and a Nothing list throws and is reported under this section.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByVal writer As XmlTextWriter, ByVal dtDetalle As List(Of ENConsolidadoBoletasDetalle))
        _strGrupo = "p_Genera_Detalles"
        Try
            With writer
                ' Inside each line: the line ID, document type, series, first and last numbers,
                ' total, and then the nested lists.
                For Each item In dtDetalle
                    .WriteStartElement("sac:SummaryDocumentsLine")

                    p_WriteElementString(writer, item.Item, "cbc:LineID", "NumeroOrden", "M")
                    p_WriteElementString(writer, item.CodigoTipoDocumento, "cbc:DocumentTypeCode", "CodigoTipoDocumento", "M")
                    p_WriteElementString(writer, item.Serie.ToString().Trim(), "sac:DocumentSerialID", "SerieDocumento", "M")
                    p_WriteElementString(writer, item.NumeroInicial.ToString().Trim(), "sac:StartDocumentNumberID", "NumeroSerieDesde", "M")
                    p_WriteElementString(writer, item.NumeroFinal.ToString().Trim(), "sac:EndDocumentNumberID", "NumeroSerieHasta", "M")
                    ' The currency attribute must be written before the amount text, because
                    ' attributes cannot follow content on the same element.
                    .WriteStartElement("sac:TotalAmount")
                    p_WriteAtributotString(writer, item.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' Rounds to two places, then formats with at least one integer digit and
                    ' exactly two decimals, so 0.5 becomes "0.50" and 1234.567 becomes "1234.57".
                    p_WriteValues(writer, Math.Round(item.Importe, 2).ToString("#0.00"), "ImporteTotalVenta", "M")
                    .WriteEndElement()

                    ' The three nested lists are written in this order inside each line, after the
                    ' total.
                    p_Genera_Detalles_Importes(writer, item.ConsolidadoBoletasDetalleImportes)
                    p_Genera_Detalles_OtrosCargos(writer, item.ConsolidadoBoletasDetalleOtrosCargos)
                    p_Genera_Detalles_Impuestos(writer, item.ConsolidadoBoletasDetalleImpuestos)

                    .WriteEndElement()
                Next

            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes a sac:BillingPayment for each amount whose Importe is positive. Zero or negative
    ''' amounts produce no element at all, so a list of zeros leaves the line without any
    ''' BillingPayment.
    ''' </summary>
    Private Sub p_Genera_Detalles_Importes(ByVal writer As XmlTextWriter, ByVal dtDetalle As List(Of ENConsolidadoBoletasDetalleAfectacionIgv))
        _strGrupo = "p_Genera_Detalles_Importes"
        Try
            With writer
                For Each item In dtDetalle
                    ' Only strictly positive amounts are written.
                    If item.Importe > 0 Then
                        .WriteStartElement("sac:BillingPayment")
                        .WriteStartElement("cbc:PaidAmount")
                        p_WriteAtributotString(writer, item.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(item.Importe, 2).ToString("#0.00"), "Total", "M")
                        .WriteEndElement()
                        p_WriteElementString(writer, item.CodigoTipoAfectacionIgv, "cbc:InstructionID", "CodigoTipoAfectacionIgv", "M")
                        .WriteEndElement()
                    End If
                Next
            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:AllowanceCharge for every item, whatever its amount. Indicador becomes
    ''' cbc:ChargeIndicator as given.
    ''' </summary>
    Private Sub p_Genera_Detalles_OtrosCargos(ByVal writer As XmlTextWriter, ByVal dtDetalle As List(Of ENConsolidadoBoletasDetalleOtrosCargos))
        _strGrupo = "p_Genera_Detalles_OtrosCargos"
        Try
            With writer
                For Each item In dtDetalle
                    .WriteStartElement("cac:AllowanceCharge")
                    p_WriteElementString(writer, item.Indicador, "cbc:ChargeIndicator", "Indicador", "M")
                    .WriteStartElement("cbc:Amount")
                    p_WriteAtributotString(writer, item.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(item.Importe, 2).ToString("#0.00"), "Total", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                Next
            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:TaxTotal for every tax item. The total amount goes through p_WriteValuesT and
    ''' the subtotal amount through p_WriteValues, each rounded to two decimals first.
    ''' </summary>
    Private Sub p_Genera_Detalles_Impuestos(ByVal writer As XmlTextWriter, ByVal dtDetalle As List(Of ENConsolidadoBoletasDetalleTributos))
        _strGrupo = "p_Genera_Detalles_Impuestos"
        Try
            With writer
                For Each item In dtDetalle
                    ' The first TaxAmount sits directly under TaxTotal; the second sits inside
                    ' TaxSubtotal, with the same currency.
                    .WriteStartElement("cac:TaxTotal")
                    .WriteStartElement("cbc:TaxAmount")

                    p_WriteAtributotString(writer, item.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValuesT(writer, Math.Round(item.ImporteTotal, 2).ToString("#0.00"), "ImporteTotal", "M")
                    .WriteEndElement()

                    ' TaxSubtotal nests TaxCategory and then TaxScheme. The three closes that
                    ' follow end TaxScheme, TaxCategory and TaxSubtotal, and the next one ends
                    ' TaxTotal.
                    .WriteStartElement("cac:TaxSubtotal")
                    .WriteStartElement("cbc:TaxAmount")
                    p_WriteAtributotString(writer, item.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(item.ImporteExplicito, 2).ToString("#0.00"), "ImporteExplicito", "M")
                    .WriteEndElement()

                    .WriteStartElement("cac:TaxCategory")
                    .WriteStartElement("cac:TaxScheme")
                    p_WriteElementString(writer, item.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                    p_WriteElementString(writer, item.DesTributo, "cbc:Name", "NombreTributo", "M")
                    p_WriteElementString(writer, item.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                    .WriteEndElement()
                Next
            End With
        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub


End Class

''' <summary>
''' Holds four string properties and has no logic of its own.
''' </summary>
Public Class General_Xml
    Property TipoDocumento As String
    Property TipoComprobante As String
    Property numero As String
    Property serie As String

End Class

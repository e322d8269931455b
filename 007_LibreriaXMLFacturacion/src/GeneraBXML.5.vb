' Builds a UBL Invoice XML file with an XmlTextWriter, then signs the file in place. Each private
' p_Genera_ routine appends one group of elements at the writer's current position, so the order
' of calls in GeneraArchivoXml sets the order of children under Invoice. Each routine first stores
' its own name in the shared _strGrupo field. It then wraps any failure in a new exception whose
' message carries that name, so GeneraArchivoXml can report which group failed. Once the root
' element is closed and the file is flushed and closed, it is signed either with FirmaXML or with
' SignatureBean.
Imports System.Xml
Imports org.evdaria.comprobanteelectronico.model.xml.ctr

Partial Public Class GeneraBXML

    ''' <summary>
    ''' Writes one cac:Detail for each detail line whose ComprobanteComercioExteriorDetalle list has
    ''' at least one entry, and only the first entry of that list is used. Lines with a Nothing or
    ''' empty list are skipped without writing anything.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle))
        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"

        Try
            With writer
                For i As Integer = 0 To comprobanteDetalles.Count - 1
                    ' The Nothing test must come before the Count test; reading Count on a Nothing
                    ' list would throw and abort the whole group.
                    If Not comprobanteDetalles(i).ComprobanteComercioExteriorDetalle Is Nothing Then
                        If comprobanteDetalles(i).ComprobanteComercioExteriorDetalle.Count <> 0 Then
                            Dim oComercioExterior As ENComercioExteriorDetalle = comprobanteDetalles(i).ComprobanteComercioExteriorDetalle(0)

                            .WriteStartElement("cac:Detail")
                            p_WriteElementString(writer, CStr(i + 1), "cbc:ID", "numero automatico", "C")
                            p_WriteElementString(writer, CStr(oComercioExterior.Paquetes), "cbc:Packages", "Paquetes", "C")

                            ' A weight block is written only when its unit is non-empty. Each
                            ' opened wrapper element is closed before the next block so that NetWT
                            ' and GrossWT stay siblings inside Detail.
                            If oComercioExterior.PesoNetoUnidad <> "" Then
                                .WriteStartElement("cac:NetWT")
                                p_WriteElementString(writer, oComercioExterior.PesoNetoUnidad, "cbc:UnitCode", "PesoNetoUnidad", "M")
                                p_WriteElementString(writer, CStr(oComercioExterior.PesoNeto), "cbc:Value", "PesoNeto", "M")
                                .WriteEndElement()
                            End If
                            If oComercioExterior.PesoBrutoUnidad <> "" Then
                                .WriteStartElement("cac:GrossWT")
                                p_WriteElementString(writer, oComercioExterior.PesoBrutoUnidad, "cbc:UnitCode", "PesoBrutoUnidad", "M")
                                p_WriteElementString(writer, CStr(oComercioExterior.PesoBruto), "cbc:Value", "PesoBruto", "M")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If
                    End If
                Next i
            End With
        Catch ex As Exception
            ' Only the inner exception's message is carried forward, in the form "|Grupo;name
            ' Motivo;message", and the caller reads the group name from it.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes two passes over the same dtTerminosFormaPago rows, each with its own counter. The
    ''' first pass writes cac:PaymentMeans and the second writes cac:PaymentTerms, so every
    ''' PaymentMeans element comes before every PaymentTerms element.
    ''' </summary>
    Private Sub p_Genera_TerminosFormaPago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TerminosFormaPago"

        Try
            With writer
                ' intCauta counts written elements rather than rows, so the IDs stay consecutive
                ' (1, 2, 3) even when rows in between are skipped.
                Dim intCauta As Integer = 1
                If Not comprobante.dtTerminosFormaPago Is Nothing Then
                    For i As Integer = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                        ' A row is skipped only when CodigoFormaPago, CodigoBanco and
                        ' NumerodeCheque are all empty and FechaVencimiento is not a date, unless
                        ' NombreBanco is non-empty, which forces the row in. For example, a row
                        ' with only NumerodeCheque "123" is written. The And and Or operators do
                        ' not short-circuit, so every named column is read for every row, and a
                        ' table lacking any of them throws. A DBNull cell turns into an empty
                        ' string through ToString.
                        If Not (comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoFormaPago").ToString = "" And IsDate(comprobante.dtTerminosFormaPago.Rows(i).Item("FechaVencimiento")) = False And comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoBanco").ToString = "" And Not (comprobante.dtTerminosFormaPago.Rows(i).Item("NumerodeCheque").ToString <> "")) Or comprobante.dtTerminosFormaPago.Rows(i).Item("NombreBanco").ToString <> "" Then
                            .WriteStartElement("cac:PaymentMeans")
                            p_WriteElementString(writer, CStr(intCauta), "cbc:ID", "ID", "C")
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoFormaPago").ToString, "cbc:PaymentMeansCode", "CodigoFormaPago", "C")

                            ' The IsDate guard keeps CDate from throwing on empty or non-date
                            ' cells. The date is written as yyyy-MM-dd whatever the cell's own
                            ' format is.
                            If IsDate(comprobante.dtTerminosFormaPago.Rows(i).Item("FechaVencimiento")) Then
                                p_WriteElementString(writer, CDate(comprobante.dtTerminosFormaPago.Rows(i).Item("FechaVencimiento")).ToString("yyyy-MM-dd"), "cbc:PaymentDueDate", "FechaVencimiento", "C")
                            End If

                            ' A DataRow cell with no value returns DBNull.Value rather than
                            ' Nothing, so this test passes for it and an empty string is handed
                            ' on. What is then written is up to p_WriteElementString.
                            If Not comprobante.dtTerminosFormaPago.Rows(i).Item("NotaInstruccion") Is Nothing Then
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("NotaInstruccion").ToString, "cbc:InstructionNote", "NotaInstruccion", "C")
                            End If

                            ' The account is written when there is a cheque number or a bank name.
                            ' PaymentNote is passed the cheque number even when only the bank name
                            ' is present.
                            If comprobante.dtTerminosFormaPago.Rows(i).Item("NumerodeCheque").ToString <> "" Or comprobante.dtTerminosFormaPago.Rows(i).Item("NombreBanco").ToString <> "" Then
                                .WriteStartElement("cac:PayerFinancialAccount")
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("NumerodeCheque").ToString, "cbc:PaymentNote", "NumerodeCheque", "C")

                                If comprobante.dtTerminosFormaPago.Rows(i).Item("NombreBanco").ToString <> "" Then
                                    .WriteStartElement("cac:FinancialInstitutionBranch")
                                    p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("NombreBanco").ToString, "cbc:Name", "NombreBanco", "C")
                                    .WriteEndElement()
                                End If

                                .WriteEndElement()
                            End If

                            ' The payee bank code sits three levels deep. The three
                            ' WriteEndElement calls close FinancialInstitution,
                            ' FinancialInstitutionBranch and PayeeFinancialAccount in that reverse
                            ' order.
                            If comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoBanco").ToString <> "" Then
                                .WriteStartElement("cac:PayeeFinancialAccount")

                                .WriteStartElement("cac:FinancialInstitutionBranch")
                                .WriteStartElement("cac:FinancialInstitution")
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoBanco").ToString, "cbc:ID", "CodigoBanco", "C")
                                .WriteEndElement()
                                .WriteEndElement()

                                .WriteEndElement()
                            End If

                            .WriteEndElement()
                            ' The counter grows only when an element was actually written.
                            intCauta = intCauta + 1
                        End If
                    Next i
                End If

                ' The reset makes PaymentTerms IDs start again at 1 instead of continuing from the
                ' PaymentMeans count.
                intCauta = 1
                If Not comprobante.dtTerminosFormaPago Is Nothing Then
                    For i As Integer = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                        ' A term is written when the row has a note or a days value. The row's
                        ' IdMens column goes into PaymentMeansID, which links the term to a
                        ' payment means.
                        If comprobante.dtTerminosFormaPago.Rows(i).Item("Nota").ToString <> "" Or comprobante.dtTerminosFormaPago.Rows(i).Item("DiasVencimiento").ToString <> "" Then
                            .WriteStartElement("cac:PaymentTerms")
                            p_WriteElementString(writer, CStr(intCauta), "cbc:ID", "ID", "C")
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("IdMens").ToString, "cbc:PaymentMeansID", "CodigoFormaPago", "C")
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("Nota").ToString, "cbc:Note", "Nota", "C")
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("DiasVencimiento").ToString, "cbc:ReferenceEventCode", "DiasVencimiento", "C")

                            ' cbc:Amount is written only when both Monto and Moneda pass
                            ' p_ValidaNuloVacio_Cadena. The currencyID attribute has to be written
                            ' before p_WriteValues adds the element's text, because an XmlWriter
                            ' cannot add attributes after content.
                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("Monto").ToString) Then
                                If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("Monto").ToString) And p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("Moneda").ToString) Then
                                    .WriteStartElement("cbc:Amount")
                                    p_WriteAtributotString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("Moneda").ToString, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("Monto").ToString, "Monto", "C")
                                    .WriteEndElement()
                                End If
                            End If

                            .WriteEndElement()
                            intCauta = intCauta + 1
                        End If
                    Next i
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PaymentExchangeRate for each TipoCambio entry. The rate element is left out
    ''' when the rate is zero or negative. Otherwise it is rounded to three decimals with the
    ''' current culture's separator; for example, 3.7456 becomes "3.746".
    ''' </summary>
    Private Sub p_Genera_TipoCambio(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoCambio"

        Try
            If Not comprobante.TipoCambio Is Nothing Then
                For i As Integer = 0 To comprobante.TipoCambio.Count - 1
                    With writer
                        .WriteStartElement("cac:PaymentExchangeRate")
                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")
                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")
                        If comprobante.TipoCambio(i).TipoCambio > 0 Then
                            p_WriteElementString(writer, comprobante.TipoCambio(i).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")
                        End If
                        .WriteEndElement()
                    End With
                Next i
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps consignee addresses and parties, followed by one cac:Despatch for each sender entry,
    ''' inside a single cac:Delivery element.
    ''' </summary>
    Private Sub p_Genera_ConsignatarioRemitente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ConsignatarioRemitente"

        ' Returns before the Try when both lists are Nothing. In that case no element is written
        ' and _strGrupo still names this routine.
        If comprobante.Consignatario Is Nothing And comprobante.Remitente Is Nothing Then Return

        ' The flag stays False when both lists are empty. This keeps an empty cac:Delivery element
        ' out of the output.
        Dim blnGrabarDelivery As Boolean = False
        If Not comprobante.Consignatario Is Nothing Then
            If comprobante.Consignatario.Count > 0 Then blnGrabarDelivery = True
        End If
        If Not comprobante.Remitente Is Nothing Then
            If comprobante.Remitente.Count > 0 Then blnGrabarDelivery = True
        End If
        Try
            If blnGrabarDelivery Then
                With writer
                    .WriteStartElement("cac:Delivery")
                    If Not comprobante.Consignatario Is Nothing Then
                        For i As Integer = 0 To comprobante.Consignatario.Count - 1
                            ' The address element opens when at least one address field passes
                            ' p_ValidaNuloVacio. Each field is then handed to p_WriteElementString
                            ' on its own. Urbanizacion is written as CDATA, so its text needs no
                            ' escaping.
                            If p_ValidaNuloVacio(comprobante.Consignatario(i).Ubigeo) Or p_ValidaNuloVacio(comprobante.Consignatario(i).Direccion) Or p_ValidaNuloVacio(comprobante.Consignatario(i).Urbanizacion) Or p_ValidaNuloVacio(comprobante.Consignatario(i).Provincia) Or p_ValidaNuloVacio(comprobante.Consignatario(i).Departamento) Or p_ValidaNuloVacio(comprobante.Consignatario(i).Distrito) Or p_ValidaNuloVacio(comprobante.Consignatario(i).CodigoPais) Then
                                .WriteStartElement("cac:DeliveryAddress")
                                p_WriteElementString(writer, comprobante.Consignatario(i).Ubigeo, "cbc:ID", "Ubigeo", "C")
                                p_WriteElementString(writer, comprobante.Consignatario(i).Direccion, "cbc:StreetName", "MonedaOrigen", "C")
                                If p_ValidaNuloVacio_Cadena(comprobante.Consignatario(i).Urbanizacion) Then
                                    .WriteStartElement("cbc:CitySubdivisionName")
                                    p_WriteCData(writer, comprobante.Consignatario(i).Urbanizacion, "Urbanizacion", "C")
                                    .WriteEndElement()
                                End If
                                p_WriteElementString(writer, comprobante.Consignatario(i).Provincia, "cbc:CityName", "Provincia", "C")
                                p_WriteElementString(writer, comprobante.Consignatario(i).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, comprobante.Consignatario(i).Distrito, "cbc:District", "Distrito", "C")
                                If p_ValidaNuloVacio(comprobante.Consignatario(i).CodigoPais) Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, comprobante.Consignatario(i).CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If

                            ' DeliveryParty opens when there is a name or a phone. The cac:Contact
                            ' group, with code, name and phone, is written only when the phone
                            ' passes the check.
                            If p_ValidaNuloVacio(comprobante.Consignatario(i).RazonSocial) Or p_ValidaNuloVacio(comprobante.Consignatario(i).Telefono) Then
                                .WriteStartElement("cac:DeliveryParty")
                                If p_ValidaNuloVacio(comprobante.Consignatario(i).RazonSocial) Then
                                    .WriteStartElement("cac:PartyLegalEntity")
                                    .WriteStartElement("cbc:RegistrationName")
                                    p_WriteCData(writer, comprobante.Consignatario(i).RazonSocial, "RazonSocial", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio(comprobante.Consignatario(i).Telefono) Then
                                    .WriteStartElement("cac:Contact")
                                    p_WriteElementString(writer, comprobante.Consignatario(i).Codigo, "cbc:ID", "Codigo", "C")
                                    p_WriteElementString(writer, comprobante.Consignatario(i).Nombre, "cbc:Name", "Nombre", "C")
                                    p_WriteElementString(writer, comprobante.Consignatario(i).Telefono, "cbc:Telephone", "Telefono", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If
                        Next i
                    End If

                    If Not comprobante.Remitente Is Nothing Then
                        For i As Integer = 0 To comprobante.Remitente.Count - 1
                            ' cac:Despatch is opened for every sender entry, even one with no
                            ' usable fields, so an empty entry still yields an empty Despatch
                            ' element.
                            .WriteStartElement("cac:Despatch")
                            If p_ValidaNuloVacio(comprobante.Remitente(i).Ubigeo) Or p_ValidaNuloVacio(comprobante.Remitente(i).Direccion) Or p_ValidaNuloVacio(comprobante.Remitente(i).Urbanizacion) Or p_ValidaNuloVacio(comprobante.Remitente(i).Provincia) Or p_ValidaNuloVacio(comprobante.Remitente(i).Departamento) Or p_ValidaNuloVacio(comprobante.Remitente(i).Distrito) Or p_ValidaNuloVacio(comprobante.Remitente(i).CodigoPais) Then
                                .WriteStartElement("cac:DespatchAddress")
                                p_WriteElementString(writer, comprobante.Remitente(i).Ubigeo, "cbc:ID", "Ubigeo", "C")
                                p_WriteElementString(writer, comprobante.Remitente(i).Direccion, "cbc:StreetName", "Direccion", "C")
                                If p_ValidaNuloVacio(comprobante.Remitente(i).Urbanizacion) Then
                                    .WriteStartElement("cbc:CitySubdivisionName")
                                    p_WriteCData(writer, comprobante.Remitente(i).Urbanizacion, "Urbanizacion", "C")
                                    .WriteEndElement()
                                End If
                                p_WriteElementString(writer, comprobante.Remitente(i).Provincia, "cbc:CityName", "Provincia", "C")
                                p_WriteElementString(writer, comprobante.Remitente(i).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, comprobante.Remitente(i).Distrito, "cbc:District", "Distrito", "C")
                                If p_ValidaNuloVacio(comprobante.Remitente(i).CodigoPais) Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, comprobante.Remitente(i).CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio(comprobante.Remitente(i).RazonSocial) Or p_ValidaNuloVacio(comprobante.Remitente(i).Telefono) Then
                                .WriteStartElement("cac:DespatchParty")
                                If p_ValidaNuloVacio(comprobante.Remitente(i).RazonSocial) Then
                                    .WriteStartElement("cac:PartyLegalEntity")
                                    .WriteStartElement("cbc:RegistrationName")
                                    p_WriteCData(writer, comprobante.Remitente(i).RazonSocial, "RazonSocial", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                ' DespatchParty is closed here. As a result, cac:Contact becomes a
                                ' sibling of DespatchParty inside Despatch, and it is still
                                ' written only under the name-or-phone condition above.
                                .WriteEndElement()

                                If p_ValidaNuloVacio(comprobante.Remitente(i).Telefono) Then
                                    .WriteStartElement("cac:Contact")
                                    p_WriteElementString(writer, comprobante.Remitente(i).Telefono, "cbc:Telephone", "Telefono", "C")
                                    .WriteEndElement()
                                End If
                            End If
                            .WriteEndElement()
                        Next i
                    End If
                    ' Closes cac:Delivery after both lists have been written.
                    .WriteEndElement()
                End With
            End If

        Catch ex As Exception
            ' This routine's message uses the tag "|Proc;" where the other routines use "|Grupo;".
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once the file is written and signed. If generation fails, it sets strMsgError
    ''' and returns False. If signing fails, it only logs the error and returns False, leaving
    ''' strMsgError untouched.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String, ByVal oGeneral As General, ByVal strRutaLog As String, ByVal strCertificado As String, ByRef strMsgError As String) As Boolean
        Dim writer As XmlTextWriter = Nothing 'el escritor

        _strGrupo = "GeneraArchivoXml"
        Try

            ' MkDir creates the folder when it is missing. The file path is then built by joining
            ' the folder and the file name with a backslash.
            If Not System.IO.Directory.Exists(strRutaArchivo) Then
                MkDir(strRutaArchivo)
            End If

            'Creacion del archivo XML 
            writer = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)
            ' Indented output adds whitespace between elements. The signing step works on the file
            ' exactly as it is written here.
            writer.Formatting = Formatting.Indented


            writer.WriteStartDocument()
            ' The namespace declarations are written as plain attributes on the root. The cac,
            ' cbc, ext and sac prefixes used by the group routines rely on these declarations.
            writer.WriteStartElement("Invoice")
            writer.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
            writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            writer.WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            writer.WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            writer.WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            writer.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            writer.WriteAttributeString("xmlns:schemaLocation", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2 ..\xsd\maindoc\UBLPE-Invoice-1.0.xsd")

            ' The order of the calls below is the order of the children under Invoice, so
            ' reordering them changes the document's structure.
            p_Genera_UBLExtensions(writer, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc)

            p_Genera_DatosComprobante(writer, oGeneral.oENComprobante)

            p_Genera_OrderReference(writer, oGeneral.oENComprobante)

            p_Genera_DatosGuiaRemision(writer, oGeneral.oENComprobante.ComprobanteGuia)

            p_Genera_DatosDocumentoAdicionalReferencia(writer, oGeneral.oENComprobante.ComprobanteOtrosDocumentos)

            p_Genera_DatosReferenciaFirma(writer, oGeneral.oENEmpresa)

            p_Genera_DatosEmisor(writer, oGeneral.oENEmpresa, oGeneral.oENComprobante)

            p_Genera_DatosCliente(writer, oGeneral.oENComprobante)

            p_Genera_DatosVendedor(writer, oGeneral.oENComprobante)

            ' Called before the payment routines, so cac:Delivery comes before cac:PaymentMeans
            ' and cac:PaymentTerms.
            p_Genera_ConsignatarioRemitente(writer, oGeneral.oENComprobante)


            p_Genera_TerminosFormaPago(writer, oGeneral.oENComprobante)

            p_Genera_Prepago(writer, oGeneral.oENComprobante, oGeneral.oENEmpresa)

            p_Genera_ImpuestoGlobales(writer, oGeneral.oENComprobante.ComprobanteImpuestos, oGeneral.oENComprobante)

            p_Genera_Totales(writer, oGeneral.oENComprobante)

            p_Genera_Detalles(writer, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)


            ' The root is closed, and then the writer is flushed and closed. This releases the
            ' file before either signer opens it by path.
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Flush()
            writer.Close()

            ' strCertificadoUT is passed to ConfigLog.UtilizaFirmaNativa together with the
            ' company's Ruc, and the same variable is later passed to FirmaXML.Firmar.
            Dim objSign As New SignatureBean
            Try
                Dim strCertificadoUT = ""
                Dim useNativeSigner = ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, strCertificadoUT)

                ' If native signing throws, the error is logged and the code falls back to
                ' SignatureBean. SignatureBean receives the same path as both input and output, so
                ' the file is signed in place.
                If useNativeSigner Then
                    Dim xmlFile = strRutaArchivo & "\" & strNombreArchivo
                    Try
                        FirmaXML.Firmar(xmlFile, strCertificadoUT)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        objSign.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    objSign.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If
                ' Success is reported only after one of the signers has returned without throwing.
                Return True
            Catch ex As Exception
                ' Signing failures stop here. They are logged and the method returns False without
                ' reaching the outer catch and without setting strMsgError.
                log.Error(ex.Message, ex)
                Return False
            End Try
        Catch ex As Exception
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' Only generation failures reach this point, because every signing error is caught
            ' inside. Closing the writer releases the file handle, and the partly written file
            ' stays on disk.
            If writer IsNot Nothing Then writer.Close()
            Return False
        End Try
    End Function

End Class

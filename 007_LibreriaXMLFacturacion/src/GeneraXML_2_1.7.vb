' Writes parts of a UBL 2.1 electronic invoice into an XmlTextWriter that the caller supplies. The
' parts are the header data, despatch guide references, related-document and prepayment
' references, and the signature reference block. Each method writes straight into that writer, so
' the caller sets the order of the sections and must already have the enclosing element open. When
' a method finishes normally, every element it opened is closed again. Each method first stores
' its own name in the shared field _strGrupo, and on failure rethrows with a message built as
' "|Proc;" + that name + " Motivo;" + the original message.
Option Strict Off
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization

Partial Public Class GeneraXML_2_1

#Region "Declaracion"

#End Region

    ''' <summary>
    ''' Writes the header elements in the order they appear in the XML: version IDs, document
    ''' number, issue date and time, due date, type code, notes and currency. Optional parts are
    ''' skipped when their source data is missing or fails the class's validation helpers.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)

        ' Set before any writing, so that an exception raised anywhere below names this method in
        ' the rethrown message.
        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer
                .WriteElementString("cbc:UBLVersionID", "2.1") 'Fijo
                .WriteElementString("cbc:CustomizationID", "2.0") 'fijo
                ' The document ID joins series and number with a hyphen, so Serie "F001" and
                ' Numero "123" give "F001-123".
                Call p_WriteElementString(writer, comprobante.Serie & "-" & comprobante.Numero, "cbc:ID", "SerieNumero", "M")
                Call p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")

                'Obligatorio Para Stecs La hora de emisión del comprobante en formato 24 horas (hh:mm:ss):
                If p_ValidaNuloVacio(comprobante.HoraEmision) Then
                    ' CDate converts the stored hour before it is reformatted as a 24-hour clock,
                    ' so an input of "14:05" is written as "14:05:00".
                    Call p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
                End If

                Dim listaFormaPago As List(Of ENFormaPago)
                If comprobante.FormaPago IsNot Nothing Then

                    listaFormaPago = New List(Of ENFormaPago)
                    Dim ListaNullo As Boolean = False
                    ' The string "0001-01-01" is how an unset Date (Date.MinValue) formats, so
                    ' this keeps only payment forms that carry a real due date.
                    listaFormaPago = comprobante.FormaPago.Where(Function(ePar As ENFormaPago) ePar.FechaVencimiento.ToString("yyyy-MM-dd") <> "0001-01-01").ToList

                    If listaFormaPago.Count = 0 Then
                        ListaNullo = True
                    End If

                    ' When at least one payment form has a due date, only the first one in list
                    ' order is written as the single cbc:DueDate; any later dates are ignored.
                    If ListaNullo = False Then

                        'Para Indicar la Fecha de Vencimiento del comprobante
                        For i As Integer = 0 To 0
                            If listaFormaPago(0).FechaVencimiento.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                Call p_WriteElementString(writer, listaFormaPago(0).FechaVencimiento.ToString("yyyy-MM-dd"), "cbc:DueDate", "FechaVencimiento", "C")
                            End If
                        Next

                    End If
                End If

                If p_ValidaNuloVacio_Cadena(comprobante.TipoComprobante) Then
                    ' Attributes must be written after WriteStartElement and before the element's
                    ' text, which is why the value is written last, after all attributes. The
                    ' listID attribute carries the operation type, not the document type.
                    .WriteStartElement("cbc:InvoiceTypeCode")
                    Call p_WriteAtributotString(writer, comprobante.TipoOperacion, "listID", "TipoOperacion", "M")
                    Call p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                    Call p_WriteAtributotString(writer, "Tipo de Documento", "listName", "listName", "M")
                    Call p_WriteAtributotString(writer, "Tipo de Operacion", "name", "name", "M")
                    Call p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "listURI", "M")
                    Call p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo51", "listSchemeURI", "listSchemeURI", "M")
                    Call p_WriteValues(writer, comprobante.TipoComprobante, "TipoComprobante", "M")
                    .WriteEndElement() 'cbc:InvoiceTypeCode
                End If

                Dim listPropiedades As List(Of ENComprobantePropiedadesAdicionales)
                If comprobante.ComprobantePropiedadesAdicionales IsNot Nothing Then
                    listPropiedades = New List(Of ENComprobantePropiedadesAdicionales)
                    Dim ListaNullo As Boolean = False
                    ' Only properties with both a code and a value are kept; each one becomes its
                    ' own cbc:Note, with the code in languageLocaleID and the value as the text.
                    listPropiedades = comprobante.ComprobantePropiedadesAdicionales.Where(Function(ePar As ENComprobantePropiedadesAdicionales) p_ValidaNuloVacio(ePar.Codigo) And p_ValidaNuloVacio(ePar.Valor)).ToList
                    If listPropiedades.Count = 0 Then
                        ListaNullo = True
                    End If
                    If ListaNullo = False Then
                        For Each item In listPropiedades
                            .WriteStartElement("cbc:Note")
                            Call p_WriteAtributotString(writer, item.Codigo, "languageLocaleID", "languageLocaleID", "M")
                            Call p_WriteValues(writer, item.Valor, "Valor", "M")
                            .WriteEndElement() 'cbc:Note
                        Next
                    End If
                End If

                ' Written unconditionally, even when no other optional header data exists, with
                ' comprobante.Moneda (for example "PEN") as the text.
                .WriteStartElement("cbc:DocumentCurrencyCode")
                Call p_WriteAtributotString(writer, "ISO 4217 Alpha", "listID", "listID", "M")
                Call p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "listAgencyName", "M")
                Call p_WriteAtributotString(writer, "Currency", "listName", "listName", "M")
                Call p_WriteValues(writer, comprobante.Moneda, "Moneda", "M")
                .WriteEndElement() 'cbc:DocumentCurrencyCode
            End With

        Catch ex As Exception
            ' Only the original message text is carried into the new exception; the original
            ' exception object is not attached to it.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Emits one cac:DespatchDocumentReference for each guide that has both a reference type and a
    ''' number. A Nothing list writes nothing, and entries that fail the check are skipped silently.
    ''' </summary>
    Private Sub p_Genera_DatosGuiaRemision(ByRef writer As System.Xml.XmlTextWriter, listaGuiaRemision As List(Of ENComprobanteGuia))
        _strGrupo = "p_Genera_DatosGuiaRemision"
        Try

            If listaGuiaRemision IsNot Nothing Then
                For Each edcr In listaGuiaRemision
                    With writer
                        ' Both the type and the number are needed to write the reference. The ID
                        ' is always Serie & "-" & Numero, so Serie "T001" and Numero "123" give
                        ' "T001-123".
                        If p_ValidaNuloVacio(edcr.TipoDocReferencia) And p_ValidaNuloVacio(edcr.Numero) Then
                            .WriteStartElement("cac:DespatchDocumentReference")
                            Call p_WriteElementString(writer, edcr.Serie & "-" & edcr.Numero, "cbc:ID", "NumeroGuia", "M")
                            ' An unset Date formats as "0001-01-01", so the issue date is left out
                            ' rather than written as year 1.
                            If edcr.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                Call p_WriteElementString(writer, edcr.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(edcr.TipoDocReferencia) Then
                                .WriteStartElement("cbc:DocumentTypeCode")
                                Call p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                Call p_WriteAtributotString(writer, "Tipo de Documento", "listName", "listName", "M")
                                Call p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "listURI", "M")
                                Call p_WriteValues(writer, edcr.TipoDocReferencia, "TipoDocReferencia", "M")
                                .WriteEndElement() 'cbc:DocumentTypeCode
                            End If
                            .WriteEndElement() 'cac:DespatchDocumentReference
                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the cac:AdditionalDocumentReference elements. Related documents come first, followed
    ''' by the comprobante's prepayments. Both groups use the same element name, so their order in
    ''' the output follows the order of these two blocks.
    ''' </summary>
    Private Sub p_Genera_DatosDocumentoAdicionalReferencia(ByRef writer As System.Xml.XmlTextWriter, listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos), comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosDocumentoAdicionalReferencia"
        Try


            If listaOtrosDocumentos IsNot Nothing Then
                For Each edcr In listaOtrosDocumentos
                    With writer
                        ' With a series present, the ID is "Serie-Numero" (Serie "F001", Numero
                        ' "45" gives "F001-45"). Without a series, the ElseIf branch writes the
                        ' number alone ("45"). Entries lacking either the type or the number
                        ' produce no element.
                        If p_ValidaNuloVacio(edcr.TipoDocReferencia) And p_ValidaNuloVacio(edcr.Numero) And p_ValidaNuloVacio(edcr.Serie) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            .WriteStartElement("cbc:ID")
                            Call p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "schemeName", "M")
                            Call p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                            Call p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "schemeURI", "M")
                            Call p_WriteValues(writer, edcr.Serie & "-" & edcr.Numero, "Serie-Numero", "M")
                            .WriteEndElement()
                            Call p_WriteElementString(writer, edcr.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement()
                        ElseIf p_ValidaNuloVacio(edcr.TipoDocReferencia) And p_ValidaNuloVacio(edcr.Numero) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            .WriteStartElement("cbc:ID")
                            Call p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "schemeName", "M")
                            Call p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                            Call p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "schemeURI", "M")
                            Call p_WriteValues(writer, edcr.Numero, "Numero", "M")
                            .WriteEndElement()
                            Call p_WriteElementString(writer, edcr.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement()
                        End If
                    End With
                Next
            End If

            Dim listaPrepago As List(Of ENPrepago)
            If comprobante.Prepago IsNot Nothing Then
                listaPrepago = New List(Of ENPrepago)
                Dim ListaNullo As Boolean = True
                ' A prepayment is kept when it has a Codigo or a CodigoInstruccion, or when it has
                ' both the issuer RUC and the identity document type. Anything else is dropped
                ' before numbering starts.
                listaPrepago = comprobante.Prepago.Where(Function(ePar As ENPrepago) (p_ValidaNuloVacio(ePar.Codigo) OrElse p_ValidaNuloVacio(ePar.CodigoInstruccion)) OrElse (p_ValidaNuloVacio(ePar.RucEmisor) And p_ValidaNuloVacio(ePar.TipoDocumentoIdentidad))).ToList
                If listaPrepago.Count > 0 Then
                    ListaNullo = False
                End If

                If ListaNullo = False Then
                    ' The counter runs only over the filtered list, so the numbers written in
                    ' DocumentStatusCode have no gaps. For example, with three prepayments where
                    ' the second is empty, the two written ones get 1 and 2.
                    Dim cont As Integer = 1
                    For Each item In listaPrepago
                        With writer
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            ' cbc:ID and cbc:DocumentTypeCode are each optional here, so a kept
                            ' prepayment may produce a reference holding only its status code.
                            If p_ValidaNuloVacio_Cadena(item.CodigoInstruccion) Then
                                Call p_WriteElementString(writer, item.CodigoInstruccion, "cbc:ID", "Web", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(item.Codigo) Then
                                .WriteStartElement("cbc:DocumentTypeCode") 'Obligatorio
                                Call p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                Call p_WriteAtributotString(writer, "Documento Relacionado", "listName", "listName", "M")
                                Call p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "listURI", "Codigo", "M")
                                Call p_WriteValues(writer, item.Codigo, "Codigo", "M")
                                .WriteEndElement()
                            End If
                            ' Always written for every kept prepayment, and written before the
                            ' issuer party, so each reference carries its sequence number.
                            .WriteStartElement("cbc:DocumentStatusCode")
                            Call p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                            Call p_WriteAtributotString(writer, "Anticipo", "listName", "listName", "M")
                            Call p_WriteValues(writer, CStr(cont), "Codigo", "M")
                            .WriteEndElement()
                            cont = cont + 1
                            ' The issuer block needs both the RUC and its document type, because
                            ' the type goes into the schemeID attribute of the same cbc:ID whose
                            ' text is the RUC.
                            If p_ValidaNuloVacio_Cadena(item.RucEmisor) And p_ValidaNuloVacio_Cadena(item.TipoDocumentoIdentidad) Then
                                .WriteStartElement("cac:IssuerParty")
                                .WriteStartElement("cac:PartyIdentification")
                                .WriteStartElement("cbc:ID")
                                Call p_WriteAtributotString(writer, item.TipoDocumentoIdentidad, "schemeID", "schemeID", "M")
                                Call p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                                Call p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                Call p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI", "M")
                                Call p_WriteValues(writer, item.RucEmisor, "RucEmisor", "M")
                                ' These three WriteEndElement calls close cbc:ID,
                                ' cac:PartyIdentification and cac:IssuerParty, in reverse order of
                                ' opening. The final one after End If closes
                                ' cac:AdditionalDocumentReference.
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End With
                    Next
                End If
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the cac:Signature block. Apart from the company RUC, every value in it is a fixed
    ''' literal: the "IDSignKG" signature ID, the "SUNAT" party name and the "signatureKG" URI.
    ''' </summary>
    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As System.Xml.XmlTextWriter, empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosReferenciaFirma"
        Try
            With writer
                .WriteStartElement("cac:Signature")
                .WriteElementString("cbc:ID", "IDSignKG")

                .WriteStartElement("cac:SignatoryParty")

                .WriteStartElement("cac:PartyIdentification")
                Call p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")
                .WriteEndElement() 'cac:PartyIdentification

                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                ' WriteCData emits the name as a CDATA section instead of escaped element text.
                .WriteCData("SUNAT") 'Dato Fijo
                .WriteEndElement() 'cbc:Name
                .WriteEndElement() 'cac:PartyName

                .WriteEndElement() 'cac:SignatoryParty

                ' The external reference URI is the fixed string "signatureKG", written the same
                ' way for every document regardless of the company passed in.
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                .WriteEndElement() 'cac:ExternalReference
                .WriteEndElement() 'cac:DigitalSignatureAttachment

                .WriteEndElement() 'cac:Signature
            End With

        Catch ex As Exception
            ' Same wrapping as the other methods; _strGrupo names this method because it was set
            ' at the top of its Try block.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

End Class

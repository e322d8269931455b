' Writes sections of a UBL 2.1 invoice through an XmlTextWriter: the header fields, despatch guide
' references, related-document and prepayment references, and the signature reference block. Each
' method writes inside whatever element is currently open on the writer and closes every element
' it opens, so the caller controls where each section lands. Values go through the shared helpers
' p_WriteElementString, p_WriteAtributotString and p_WriteValues, which take the value, the XML
' name, a label and an "M" or "C" flag. Each method first stores its own name in the shared
' _strGrupo field, so its error message can say which section failed.
Imports System.Xml
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Xml.XPath

Partial Public Class GeneraBXML_2_1

#Region "XML (Generar y Validar)"
    ''' <summary>
    ''' Writes the header: fixed version IDs, the ID as "Serie-Numero" (Serie "F001" and Numero
    ''' "123" give "F001-123"), the dates, the type code, the notes and the currency.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer
                'Comprobante Version 2.1
                .WriteElementString("cbc:UBLVersionID", "2.1")

                .WriteElementString("cbc:CustomizationID", "2.0")

                p_WriteElementString(writer, comprobante.Serie & "-" & comprobante.Numero, "cbc:ID", "SerieNumero", "M")

                p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")

                ' IssueTime is written only when p_ValidaNuloVacio accepts HoraEmision. CDate
                ' converts it and the 24-hour format turns 3:05:09 PM into "15:05:09". A value
                ' CDate cannot convert throws and is wrapped by the Catch below.
                If p_ValidaNuloVacio(comprobante.HoraEmision) Then
                    p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
                End If

                ' Only the first FormaPago entry supplies the due date; later entries are ignored
                ' here.
                If comprobante.FormaPago IsNot Nothing Then
                    If comprobante.FormaPago.Count > 0 Then
                        Dim dtFormaPago As ENFormaPago = comprobante.FormaPago(0)
                        Dim FechaVencimiento As String = dtFormaPago.FechaVencimiento.ToString("yyyy-MM-dd")

                        ' An unset Date formats as "0001-01-01", so that value means "no due date"
                        ' and DueDate is left out.
                        If FechaVencimiento <> "0001-01-01" Then
                            p_WriteElementString(writer, dtFormaPago.FechaVencimiento.ToString("yyyy-MM-dd"), "cbc:DueDate", "FechaVencimiento", "C")
                        End If

                    End If
                End If

                ' All attributes must be written before p_WriteValues writes the element text,
                ' because an XmlWriter cannot add attributes after content. The listID comes from
                ' TipoOperacion and the element text from TipoComprobante.
                .WriteStartElement("cbc:InvoiceTypeCode")

                p_WriteAtributotString(writer, comprobante.TipoOperacion, "listID", "TipoOperacion", "M")
                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                p_WriteAtributotString(writer, "Tipo de Documento", "listName", "Tipo de Documento", "M")
                p_WriteAtributotString(writer, "Tipo de Operacion", "name", "Tipo de Operacion", "M")
                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "M")
                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo51", "listSchemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo51", "M")
                p_WriteValues(writer, comprobante.TipoComprobante, "TipoComprobante", "M")

                .WriteEndElement() 'InvoiceTypeCode

                'Propiedades Adicionales
                If Not comprobante.ComprobantePropiedadesAdicionales Is Nothing Then
                    If comprobante.ComprobantePropiedadesAdicionales.Count > 0 Then
                        For Each propiedadAdicional As ENComprobantePropiedadesAdicionales In comprobante.ComprobantePropiedadesAdicionales
                            With writer
                                ' A Note is written only when both Codigo and Valor pass
                                ' p_ValidaNuloVacio_Cadena. Both are trimmed, so " 1000 " is
                                ' written as "1000".
                                If p_ValidaNuloVacio_Cadena(propiedadAdicional.Codigo) And p_ValidaNuloVacio_Cadena(propiedadAdicional.Valor) Then
                                    .WriteStartElement("cbc:Note")

                                    p_WriteAtributotString(writer, propiedadAdicional.Codigo.Trim, "languageLocaleID", "Codigo de la leyenda", "C")
                                    p_WriteValues(writer, propiedadAdicional.Valor.Trim, "Texto de la leyenda", "C")

                                    .WriteEndElement() 'cbc:Note
                                End If
                            End With
                        Next
                    End If
                End If

                'Moneda
                .WriteStartElement("cbc:DocumentCurrencyCode")

                p_WriteAtributotString(writer, "ISO 4217 Alpha", "listID", "ISO 4217 Alpha", "M")
                p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "United Nations Economic Commission for Europe", "M")
                p_WriteAtributotString(writer, "Currency", "listName", "Currency", "M")
                p_WriteValues(writer, comprobante.Moneda, "Moneda", "M")

                .WriteEndElement() 'DocumentCurrencyCode

            End With
        Catch ex As Exception
            ' Only the caught exception's message is carried into the new exception, prefixed with
            ' "|Grupo;" and the section name, then " Motivo;". A failure here reads
            ' "|Grupo;p_Genera_DatosComprobante Motivo;<message>".
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one DespatchDocumentReference per qualifying guide. A Nothing list writes nothing.
    ''' </summary>
    Private Sub p_Genera_DatosGuiaRemision(ByRef writer As XmlTextWriter, ByVal listaGuiaRemision As List(Of ENComprobanteGuia))
        _strGrupo = "p_Genera_DatosGuiaRemision"
        Try
            If Not listaGuiaRemision Is Nothing Then
                For Each GuiaRemision As ENComprobanteGuia In listaGuiaRemision
                    With writer
                        ' The reference is written only when both the document type and the number
                        ' are present. Its ID is always "Serie-Numero".
                        If p_ValidaNuloVacio(GuiaRemision.TipoDocReferencia) And p_ValidaNuloVacio(GuiaRemision.Numero) Then

                            .WriteStartElement("cac:DespatchDocumentReference")

                            p_WriteElementString(writer, GuiaRemision.Serie & "-" & GuiaRemision.Numero, "cbc:ID", "NumeroGuia", "M")

                            ' As in the header, an unset Fecha ("0001-01-01") means the guide's
                            ' IssueDate is omitted.
                            If GuiaRemision.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                p_WriteElementString(writer, GuiaRemision.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                            End If

                            ' DocumentTypeCode is written only when the type is present.
                            If p_ValidaNuloVacio_Cadena(GuiaRemision.TipoDocReferencia) Then
                                .WriteStartElement("cbc:DocumentTypeCode")

                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Tipo de Documento", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "listURI", "M")
                                p_WriteValues(writer, GuiaRemision.TipoDocReferencia, "TipoDocReferencia", "M")

                                .WriteEndElement() 'cbc:DocumentTypeCode
                            End If

                            .WriteEndElement() 'cac:DespatchDocumentReference

                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes AdditionalDocumentReference elements, first for the related documents and then for
    ''' the prepayments. The empresa fallback is used only for the prepayment issuer.
    ''' </summary>
    Private Sub p_Genera_DatosDocumentoAdicionalReferencia(ByRef writer As XmlTextWriter, ByVal listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos), ByVal comprobante As ENComprobante, ByVal empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosDocumentoAdicionalReferencia"
        Try
            With writer
                If Not listaOtrosDocumentos Is Nothing Then
                    For Each OtroDocumento As ENComprobantesOtrosDocumentos In listaOtrosDocumentos
                        ' Entries with a type, number and series get the ID "Serie-Numero". Serie
                        ' "001" and Numero "456" give "001-456".
                        If p_ValidaNuloVacio(OtroDocumento.TipoDocReferencia) And _
                        p_ValidaNuloVacio(OtroDocumento.Numero) And p_ValidaNuloVacio(OtroDocumento.Serie) Then

                            .WriteStartElement("cac:AdditionalDocumentReference")

                            .WriteStartElement("cbc:ID")

                            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                            p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "Documentos Relacionados", "M")
                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "M")
                            p_WriteValues(writer, OtroDocumento.Serie & "-" & OtroDocumento.Numero, "NumeroGuia", "M")
                            .WriteEndElement() 'cbc:ID

                            p_WriteElementString(writer, OtroDocumento.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")

                            .WriteEndElement() 'cac:AdditionalDocumentReference
                        ElseIf p_ValidaNuloVacio(OtroDocumento.TipoDocReferencia) And _
                        p_ValidaNuloVacio(OtroDocumento.Numero) Then

                            .WriteStartElement("cac:AdditionalDocumentReference")

                            .WriteStartElement("cbc:ID")

                            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                            p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "Documentos Relacionados", "M")
                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "M")
                            p_WriteValues(writer, OtroDocumento.Numero, "NumeroGuia", "M")
                            .WriteEndElement() 'cbc:ID

                            p_WriteElementString(writer, OtroDocumento.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")

                            .WriteEndElement() 'cac:AdditionalDocumentReference
                        End If
                    Next
                End If

                ' i numbers the prepayment references that are actually written, starting at 1.
                If Not comprobante.Prepago Is Nothing Then
                    Dim i As Integer = 1
                    For Each Prepago As ENPrepago In comprobante.Prepago
                        Dim htIdent As Boolean = p_ValidaNuloVacio_Cadena(Prepago.CodigoInstruccion)
                        Dim htDocRel As Boolean = p_ValidaNuloVacio_Cadena(Prepago.Codigo)
                        Dim htNumeroRuc As Boolean = p_ValidaNuloVacio_Cadena(Prepago.RucEmisor)
                        Dim htTipoDocIdent As Boolean = p_ValidaNuloVacio_Cadena(Prepago.TipoDocumentoIdentidad)

                        ' When HayUnVerdadero returns False for the four flags, nothing is written
                        ' for this prepayment and i stays unchanged. So with entries A, B and C
                        ' where only B is rejected, A and C get status codes 1 and 2.
                        If HayUnVerdadero(htIdent, htDocRel, htNumeroRuc, htTipoDocIdent) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")

                            ' Inside the reference, cbc:ID appears only with CodigoInstruccion and
                            ' DocumentTypeCode only with Codigo. DocumentStatusCode and
                            ' IssuerParty are written for every reference that is opened.
                            If htIdent Then
                                p_WriteElementString(writer, Prepago.CodigoInstruccion, "cbc:ID", "CodigoInstruccion", "M")
                            End If
                            If htDocRel Then
                                .WriteStartElement("cbc:DocumentTypeCode")

                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                                p_WriteAtributotString(writer, "Documento Relacionado", "listName", "Documento Relacionado", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "M")
                                p_WriteValues(writer, Prepago.Codigo, "Codigo", "M")

                                .WriteEndElement() 'cbc:DocumentTypeCode
                            End If

                            ' The DocumentStatusCode text is the running counter i, converted with
                            ' CStr.
                            .WriteStartElement("cbc:DocumentStatusCode")

                            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                            p_WriteAtributotString(writer, "Anticipo", "listName", "Anticipo", "M")
                            p_WriteValues(writer, CStr(i), "Codigo", "M")

                            .WriteEndElement() 'cbc:DocumentStatusCode

                            ' i is incremented only after a reference has been written, which
                            ' keeps the numbering consecutive across skipped entries.
                            i = i + 1

                            ' The prepayment's own RUC and identity type are used only when both
                            ' are present. If either is missing, the branch below takes the
                            ' company's CodigoTipoDocumento and Ruc instead, so the issuer is
                            ' never left empty.
                            If htNumeroRuc And htTipoDocIdent Then
                                .WriteStartElement("cac:IssuerParty")
                                .WriteStartElement("cac:PartyIdentification")
                                .WriteStartElement("cbc:ID")

                                p_WriteAtributotString(writer, Prepago.TipoDocumentoIdentidad, "schemeID", "TipoDocumentoIdentidad", "M")
                                p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento de Identidad", "M")
                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                                p_WriteValues(writer, Prepago.RucEmisor, "RucEmisor", "M")

                                .WriteEndElement() 'cbc:ID
                                .WriteEndElement() 'cac:PartyIdentification
                                .WriteEndElement() 'cac:IssuerParty
                            Else
                                .WriteStartElement("cac:IssuerParty")
                                .WriteStartElement("cac:PartyIdentification")
                                .WriteStartElement("cbc:ID")

                                p_WriteAtributotString(writer, empresa.CodigoTipoDocumento, "schemeID", "TipoDocumentoIdentidad", "M")
                                p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento de Identidad", "M")
                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                                p_WriteValues(writer, empresa.Ruc, "RucEmisor", "M")

                                .WriteEndElement() 'cbc:ID
                                .WriteEndElement() 'cac:PartyIdentification
                                .WriteEndElement() 'cac:IssuerParty
                            End If

                            .WriteEndElement() 'cac:AdditionalDocumentReference
                        End If
                    Next
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the cac:Signature reference block. It uses the fixed ID "IDSignKG" and the fixed URI
    ''' "signatureKG", while only the signatory's ID comes from empresa.Ruc.
    ''' </summary>
    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosReferenciaFirma"
        Try
            With writer
                .WriteStartElement("cac:Signature")
                .WriteElementString("cbc:ID", "IDSignKG")

                ' SignatoryParty holds PartyIdentification and PartyName as siblings. The end
                ' calls that follow must close them in reverse order of opening.
                .WriteStartElement("cac:SignatoryParty")
                .WriteStartElement("cac:PartyIdentification")

                p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")

                .WriteEndElement() 'cac:PartyIdentification

                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                ' WriteCData wraps the name in a CDATA section instead of escaping it as plain
                ' text.
                .WriteCData("SUNAT")
                .WriteEndElement() 'cbc:Name

                .WriteEndElement() 'PartyName
                .WriteEndElement() 'SignatoryParty

                ' DigitalSignatureAttachment wraps ExternalReference, which holds the URI. Both
                ' are closed before the outer Signature element.
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")

                .WriteElementString("cbc:URI", "signatureKG")

                .WriteEndElement() 'cac:ExternalReference
                .WriteEndElement() 'cac:DigitalSignatureAttachment

                .WriteEndElement() 'cac:Signature
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

End Class

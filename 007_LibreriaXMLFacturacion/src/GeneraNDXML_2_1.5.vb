' Writes the header part of a UBL 2.1 debit-note XML document through a shared XmlTextWriter:
' document identity and dates, notes and currency, discrepancy reasons with their supporting text,
' billing references, the signature reference block, and the supplier party with its seller
' contacts. Each method writes a self-contained group of elements and closes every element it
' opens, so callers can chain them in the order the document needs. All methods record their own
' name in the shared _strGrupo field on entry and rethrow any failure as "|Grupo;<name>
' Motivo;<message>", so the message names the group that failed.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports log4net

Partial Public Class GeneraNDXML_2_1

#Region "Cabecera"
#Region "Modulo"
    ''' <summary>
    ''' Writes the leading UBL elements in a fixed order: fixed version and customization values,
    ''' the document ID, the dates, optional notes and the currency code. The ID joins Serie and
    ''' Numero with a hyphen, so Serie "F001" and Numero "123" give "F001-123"; the issue date is
    ''' formatted as yyyy-MM-dd.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer
                .WriteElementString("cbc:UBLVersionID", "2.1")
                .WriteElementString("cbc:CustomizationID", "2.0")

                p_WriteElementString(writer, comprobante.Serie & "-" & comprobante.Numero, "cbc:ID", "SerieNumero", "M")
                p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")
                ' The issue time is written only when HoraEmision passes p_ValidaNuloVacio; CDate
                ' must be able to convert it, otherwise the conversion exception is wrapped by the
                ' catch below.
                If (p_ValidaNuloVacio(comprobante.HoraEmision) = True) Then
                    p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
                End If
                If comprobante.ComprobantePropiedadesAdicionales IsNot Nothing Then
                    ' Only properties whose Codigo and Valor both pass p_ValidaNuloVacio become
                    ' notes; when none pass, valor stays True and no cbc:Note is written.
                    Dim lis = (From ePar In comprobante.ComprobantePropiedadesAdicionales Where p_ValidaNuloVacio(ePar.Codigo) = True And p_ValidaNuloVacio(ePar.Valor) = True).ToList
                    Dim valor As Boolean = False
                    If lis.Count = 0 Then
                        valor = True
                    End If

                    If valor = False Then
                        For Each ePar In lis
                            .WriteStartElement("cbc:Note")
                            ' The attribute has to be written before the text value, because
                            ' XmlWriter rejects attributes once element content has started; the
                            ' same order holds for every attribute-then-value pair in this file.
                            p_WriteAtributotString(writer, ePar.Codigo, "languageLocaleID", "languageLocaleID", "M")
                            p_WriteValues(writer, ePar.Valor, "Valor", "M")
                            .WriteEndElement()
                        Next
                    End If

                End If

                ' The currency element carries fixed code-list attributes, and only the Moneda
                ' value changes from document to document.
                .WriteStartElement("cbc:DocumentCurrencyCode")
                p_WriteAtributotString(writer, "ISO 4217 Alpha", "listID", "ISO 4217 Alpha", "M")
                p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "United Nations Economic Commission for Europe", "M")
                p_WriteAtributotString(writer, "Currency", "listName", "Currency", "M")
                p_WriteValues(writer, comprobante.Moneda, "Moneda", "M")
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' The group reported is whatever _strGrupo holds when the exception is caught.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:DiscrepancyResponse per reason, each holding the referenced document ID, the
    ''' reason code and its supporting descriptions; a null or empty list writes nothing.
    ''' </summary>
    Private Sub p_Genera_MotivoEmision(ByRef writer As XmlTextWriter, comprobanteMotivos As List(Of ENComprobanteMotivoDocumento))
        _strGrupo = "p_Genera_MotivoEmision"

        Try

            If (comprobanteMotivos IsNot Nothing) Then
                If (comprobanteMotivos.Count > 0) Then
                    For Each cM In comprobanteMotivos
                        With writer
                            .WriteStartElement("cac:DiscrepancyResponse")
                            ' The bare number is used only when SerieDocRef is null, empty or
                            ' whitespace and NumeroDocRef has at least one character. For example,
                            ' Serie "" with Numero "45" gives "45", while Serie "F001" with Numero
                            ' "45" gives "F001-45"; a null NumeroDocRef falls to the joined form.
                            If ((String.IsNullOrEmpty(cM.SerieDocRef) = True OrElse String.IsNullOrWhiteSpace(cM.SerieDocRef) = True) AndAlso (String.IsNullOrEmpty(cM.NumeroDocRef) = False OrElse String.IsNullOrWhiteSpace(cM.NumeroDocRef) = False)) Then
                                p_WriteElementString(writer, cM.NumeroDocRef, "cbc:ReferenceID", "SerieNumero", "M")
                            Else
                                p_WriteElementString(writer, cM.SerieDocRef & "-" & cM.NumeroDocRef, "cbc:ReferenceID", "SerieNumero", "M")
                            End If

                            ' The reason code is written with fixed code-list attributes followed
                            ' by CodigoMotivoEmision as its text.
                            .WriteStartElement("cbc:ResponseCode")
                            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                            p_WriteAtributotString(writer, "Tipo de nota de debito", "listName", "Tipo de nota de debito", "M")
                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo10", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo09", "M")
                            p_WriteValues(writer, cM.CodigoMotivoEmision, "CodigoMotivoEmision", "M")
                            .WriteEndElement()

                            ' This call overwrites _strGrupo, so it is set back right after it.
                            ' A failure inside it is still wrapped twice with the same group:
                            ' "|Grupo;p_Genera_MotivoEmisionSustentos
                            ' Motivo;|Grupo;p_Genera_MotivoEmisionSustentos Motivo;<message>".
                            p_Genera_MotivoEmisionSustentos(writer, cM.Sustentos)
                            _strGrupo = "p_Genera_MotivoEmision"
                            ' Closes the cac:DiscrepancyResponse opened at the top of this
                            ' iteration.
                            .WriteEndElement()
                        End With
                    Next

                End If
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cbc:Description per supporting text, with the text placed in a CDATA section.
    ''' Unlike the other list methods, this one does not check for null: a null list makes For Each
    ''' throw, and that exception is wrapped here and again by the caller.
    ''' </summary>
    Private Sub p_Genera_MotivoEmisionSustentos(ByRef writer As XmlTextWriter, comprobanteSustentos As List(Of ENComprobanteMotivoDocumentoSustento))
        _strGrupo = "p_Genera_MotivoEmisionSustentos"
        Try
            For Each cS In comprobanteSustentos
                With writer
                    .WriteStartElement("cbc:Description")
                    p_WriteCData(writer, cS.Sustento, "Sustento", "M")
                    .WriteEndElement()
                End With
            Next
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:BillingReference per referenced document. An entry is skipped only when
    ''' Serie, Numero and TipoComprobante all fail p_ValidaNuloVacio; a null or empty list writes
    ''' nothing.
    ''' </summary>
    Private Sub p_Genera_ReferenciaFactura(ByRef writer As XmlTextWriter, listaNotaCreditoDocRef As List(Of ENComprobanteNotaDocRef))
        _strGrupo = "p_Genera_ReferenciaFactura"
        Try
            If (listaNotaCreditoDocRef IsNot Nothing) Then
                If (listaNotaCreditoDocRef.Count > 0) Then

                    For Each nCDR In listaNotaCreditoDocRef
                        With writer
                            If (p_ValidaNuloVacio(nCDR.Serie) = True) Or (p_ValidaNuloVacio(nCDR.Numero) = True) Or (p_ValidaNuloVacio(nCDR.TipoComprobante) = True) Then
                                .WriteStartElement("cac:BillingReference")
                                .WriteStartElement("cac:InvoiceDocumentReference")
                                ' When Serie is null, empty or whitespace the ID is just Numero,
                                ' for example "000123"; otherwise it is joined as "F001-000123".
                                If (String.IsNullOrEmpty(nCDR.Serie) = True OrElse String.IsNullOrWhiteSpace(nCDR.Serie) = True) Then
                                    p_WriteElementString(writer, nCDR.Numero, "cbc:ID", "SerieNumero", "M")
                                Else
                                    p_WriteElementString(writer, nCDR.Serie & "-" & nCDR.Numero, "cbc:ID", "SerieNumero", "M")
                                End If

                                ' The reference date is left out when it fails the check or when
                                ' it converts to DateTime's minimum date, 0001-01-01, so a default
                                ' date produces no cbc:IssueDate.
                                If (p_ValidaNuloVacio(nCDR.FechaDocRef) = True) Then
                                    If CDate(nCDR.FechaDocRef).ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                        p_WriteElementString(writer, nCDR.FechaDocRef, "cbc:IssueDate", "FechaDocRef", "C")
                                    End If
                                End If

                                ' The document type code uses fixed code-list attributes and
                                ' carries TipoComprobante as its text.
                                .WriteStartElement("cbc:DocumentTypeCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                                p_WriteAtributotString(writer, "Tipo de Documento", "listName", "Tipo de Documento", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "M")
                                p_WriteValues(writer, nCDR.TipoComprobante, "CodigoTipoDocumento", "M")
                                ' The three closes end, in order, DocumentTypeCode,
                                ' InvoiceDocumentReference and BillingReference.
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                        End With
                    Next
                End If
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

#Region "Empresa"

    ''' <summary>
    ''' Writes the cac:Signature block, whose ID and external URI are constant strings and whose
    ''' only variable data is the company Ruc. The signatory name is always the CDATA text "SUNAT".
    ''' </summary>
    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosReferenciaFirma"

        Try
            With writer
                .WriteStartElement("cac:Signature")
                .WriteElementString("cbc:ID", "IDSignKG")
                .WriteStartElement("cac:SignatoryParty")
                .WriteStartElement("cac:PartyIdentification")
                p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")
                ' Closes PartyIdentification; the next element opens PartyName as a sibling inside
                ' SignatoryParty.
                .WriteEndElement()
                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                .WriteCData("SUNAT")
                .WriteEndElement()
                .WriteEndElement()
                ' Closes SignatoryParty, so DigitalSignatureAttachment becomes the next child of
                ' cac:Signature.
                .WriteEndElement()
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                .WriteEndElement()
                .WriteEndElement()
                ' Closes cac:Signature; seven elements are opened and seven closed in this method.
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:AccountingSupplierParty. It contains the cac:Party, holding the website,
    ''' identification, trade name, legal entity, address and contact, followed by one
    ''' cac:SellerContact per seller of the comprobante. Most of the optional parts are written only
    ''' when their source fields pass the null-or-empty helpers.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, empresa As ENEmpresa, comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosEmisor"

        Try
            With writer
                .WriteStartElement("cac:AccountingSupplierParty")
                .WriteStartElement("cac:Party")

                If (p_ValidaNuloVacio_Cadena(empresa.Web) = True) Then
                    p_WriteElementString(writer, empresa.Web, "cbc:WebsiteURI", "Web", "C")
                End If

                .WriteStartElement("cac:PartyIdentification")

                ' The Ruc is written as the ID text, and the document type code from the company
                ' goes into its schemeID attribute.
                .WriteStartElement("cbc:ID")
                p_WriteAtributotString(writer, empresa.CodigoTipoDocumento, "schemeID", "CodigoTipoDocumento", "M")
                p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento de Identidad", "M")
                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                p_WriteValues(writer, empresa.Ruc, "Ruc", "M")
                .WriteEndElement()

                .WriteEndElement()

                ' PartyName is written only when NombreComercial passes the check, so an empty
                ' trade name leaves no empty Name element.
                If (p_ValidaNuloVacio(empresa.NombreComercial) = True) Then
                    .WriteStartElement("cac:PartyName")
                    .WriteStartElement("cbc:Name")
                    p_WriteCData(writer, empresa.NombreComercial, "NombreComercial", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If


                .WriteStartElement("cac:PartyLegalEntity")

                .WriteStartElement("cbc:RegistrationName")
                ' RazonSocial goes through p_QuitarSaltoDeLinea before being written as CDATA.
                p_WriteCData(writer, p_QuitarSaltoDeLinea(empresa.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()

                'Mejoramiento para no mostrar el tag "RegistrationAddress" cuando no vengan los datos
                If (p_ValidaNuloVacio(empresa.CodDistrito) = True) _
                    Or (p_ValidaNuloVacio(empresa.Calle) = True) _
                    Or (p_ValidaNuloVacio(empresa.Urbanizacion) = True) _
                    Or (p_ValidaNuloVacio(empresa.Provincia) = True) _
                    Or (p_ValidaNuloVacio(empresa.Departamento) = True) _
                    Or (p_ValidaNuloVacio(empresa.Distrito) = True) _
                    Or (p_ValidaNuloVacio(empresa.CodPais) = True) _
                    Or (p_ValidaNuloVacio(empresa.CodPais) = True) Then
                    ' Once any address field is present, the ID and AddressTypeCode are both
                    ' written, even if CodDistrito or CodigoEstablecimientoSUNAT is itself empty.
                    .WriteStartElement("cac:RegistrationAddress")
                    .WriteStartElement("cbc:ID")
                    p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                    p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                    p_WriteValues(writer, empresa.CodDistrito, "CodDistrito", "M")
                    .WriteEndElement()
                    .WriteStartElement("cbc:AddressTypeCode")
                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                    p_WriteAtributotString(writer, "Establecimientos anexos", "listName", "Establecimientos anexos", "M")
                    p_WriteValues(writer, empresa.CodigoEstablecimientoSUNAT, "CodigoEstablecimientoSUNAT", "M")
                    .WriteEndElement()
                    ' Without CodPais the address holds only the ID and AddressTypeCode. With it,
                    ' each named part is added when its own value passes the check, and
                    ' cac:Country is then written.
                    If (p_ValidaNuloVacio(empresa.CodPais) = True) Then

                        If (p_ValidaNuloVacio_Cadena(empresa.Urbanizacion) = True) Then
                            .WriteStartElement("cbc:CitySubdivisionName")
                            p_WriteCData(writer, empresa.Urbanizacion, "Urbanizacion", "C")
                            .WriteEndElement()
                        End If

                        If (p_ValidaNuloVacio_Cadena(empresa.Provincia) = True) Then
                            .WriteStartElement("cbc:CityName")
                            p_WriteCData(writer, empresa.Provincia, "Provincia", "C")
                            .WriteEndElement()
                        End If

                        If (p_ValidaNuloVacio_Cadena(empresa.Departamento) = True) Then
                            .WriteStartElement("cbc:CountrySubentity")
                            p_WriteCData(writer, empresa.Departamento, "Departamento", "C")
                            .WriteEndElement()
                        End If

                        If (p_ValidaNuloVacio_Cadena(empresa.Distrito) = True) Then
                            .WriteStartElement("cbc:District")
                            p_WriteCData(writer, empresa.Distrito, "Distrito", "C")
                            .WriteEndElement()
                        End If

                        If (p_ValidaNuloVacio_Cadena(empresa.Calle) = True) Then
                            .WriteStartElement("cac:AddressLine")
                            .WriteStartElement("cbc:Line")
                            p_WriteCData(writer, empresa.Calle, "Calle", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        ' The country code element uses fixed ISO 3166-1 list attributes and
                        ' carries CodPais as its text.
                        .WriteStartElement("cac:Country")
                        .WriteStartElement("cbc:IdentificationCode")
                        p_WriteAtributotString(writer, "ISO 3166-1", "listID", "ISO 3166-1", "M")
                        p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "United Nations Economic Commission for Europe", "M")
                        p_WriteAtributotString(writer, "Country", "listName", "Country", "M")
                        p_WriteValues(writer, empresa.CodPais, "CodPais", "C")
                        .WriteEndElement()
                        .WriteEndElement()

                    End If

                    ' Closes cac:RegistrationAddress.
                    .WriteEndElement()
                End If

                ' Closes cac:PartyLegalEntity, whether or not an address was written.
                .WriteEndElement()

                ' cac:Contact is written only if at least one of Telefono, Fax or Correo is
                ' present, and inside it each present value gets its own element.
                If (p_ValidaNuloVacio_Cadena(empresa.Telefono) = True) _
                    Or (p_ValidaNuloVacio_Cadena(empresa.Fax) = True) _
                    Or (p_ValidaNuloVacio_Cadena(empresa.Correo) = True) Then
                    .WriteStartElement("cac:Contact")

                    If (p_ValidaNuloVacio_Cadena(empresa.Telefono) = True) Then
                        p_WriteElementString(writer, empresa.Telefono, "cbc:Telephone", "Telefono", "C")
                    End If

                    If (p_ValidaNuloVacio_Cadena(empresa.Fax) = True) Then
                        p_WriteElementString(writer, empresa.Fax, "cbc:Telefax", "Fax", "C")
                    End If

                    If (p_ValidaNuloVacio_Cadena(empresa.Correo) = True) Then
                        p_WriteElementString(writer, empresa.Correo, "cbc:ElectronicMail", "Correo", "C")
                    End If

                    .WriteEndElement()
                End If

                ' Closes cac:Party, so the seller contacts below become siblings of Party inside
                ' AccountingSupplierParty rather than children of it.
                .WriteEndElement()

                ' Sellers are visited in list order by index. A seller whose Codigo, Nombre,
                ' Telefono and Correo all fail the check produces no cac:SellerContact, and each
                ' present field is written on its own.
                If comprobante.Vendedor IsNot Nothing Then
                    For i As Integer = 0 To comprobante.Vendedor.Count - 1
                        If (p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) = True) OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) = True Then
                            .WriteStartElement("cac:SellerContact")
                            If (p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) = True) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Codigo, "cbc:ID", "Codigo", "C")
                            End If
                            If (p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) = True) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Nombre, "cbc:Name", "Nombre", "C")
                            End If

                            If (p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) = True) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Telefono, "cbc:Telephone", "Telefono", "C")
                            End If

                            If (p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) = True) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Correo, "cbc:ElectronicMail", "Correo", "C")
                            End If
                            .WriteEndElement()
                        End If

                    Next
                End If
                ' Closes cac:AccountingSupplierParty opened at the start of this method.
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#End Region

End Class

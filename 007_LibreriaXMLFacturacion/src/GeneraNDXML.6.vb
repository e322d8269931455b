' Serializes parts of an electronic tax document into prefixed "cac:"/"cbc:" XML elements through
' a shared XmlTextWriter: discrepancy responses with their supporting descriptions, billing
' references to other documents, the signature reference block, the issuer party and the customer
' party. Each method writes one complete element subtree at the writer's current position and
' closes every element it opens, so the caller decides the order and the parent element. Before
' doing any work, each method stores its own name in the shared _strGrupo field. Any exception is
' rethrown as a plain Exception whose message is "|Grupo;" + that name + " Motivo;" + the original
' message. Most values pass through the helpers p_WriteElementString and p_WriteCData, which
' receive the value, the element name, a field label and a one-letter flag.
Imports System.Xml

Partial Public Class GeneraNDXML

#Region "Genera Archivo Facturación"
    ''' <summary>
    ''' Writes one cac:DiscrepancyResponse per motive, each holding a ReferenceID, a ResponseCode
    ''' and one Description per supporting text. A Nothing or empty list writes nothing at all.
    ''' </summary>
    Private Sub p_Genera_MotivoEmision(ByRef writer As XmlTextWriter, ByVal comprobanteMotivos As List(Of ENComprobanteMotivoDocumento))
        ' _strGrupo is shared across these methods and only labels the wrapped error message; it
        ' does not affect the XML.
        _strGrupo = "p_Genera_MotivoEmision"

        Try

            If comprobanteMotivos IsNot Nothing Then
                If comprobanteMotivos.Count > 0 Then
                    For Each Item As ENComprobanteMotivoDocumento In comprobanteMotivos
                        With writer
                            .WriteStartElement("cac:DiscrepancyResponse")
                            ' Builds the reference from the series and number. A blank series with
                            ' a non-empty number writes the number alone, so Serie "" and Numero
                            ' "123" gives "123". Every other combination joins them with a hyphen,
                            ' so "F001" and "123" gives "F001-123". If both are blank, the Else
                            ' branch produces just "-", because VB concatenates Nothing as an
                            ' empty string.
                            If (String.IsNullOrEmpty(Item.SerieDocRef) OrElse String.IsNullOrWhiteSpace(Item.SerieDocRef)) AndAlso (Not String.IsNullOrEmpty(Item.NumeroDocRef) OrElse Not String.IsNullOrWhiteSpace(Item.NumeroDocRef)) Then
                                p_WriteElementString(writer, Item.NumeroDocRef, "cbc:ReferenceID", "SerieNumero", "M")
                            Else
                                p_WriteElementString(writer, Item.SerieDocRef & "-" & Item.NumeroDocRef, "cbc:ReferenceID", "SerieNumero", "M")
                            End If

                            p_WriteElementString(writer, Item.CodigoMotivoEmision, "cbc:ResponseCode", "CodigoMotivoNotaCredito", "M")

                            ' The Description children are written inside the still-open
                            ' DiscrepancyResponse, so this call must come before the
                            ' WriteEndElement below.
                            p_Genera_MotivoEmisionSustentos(writer, Item.Sustentos)
                            ' The nested call overwrote _strGrupo with its own name. Restoring it
                            ' means a failure in the rest of this iteration is reported under this
                            ' method.
                            _strGrupo = "p_Genera_MotivoEmision"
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
    ''' Writes one cbc:Description per entry, with the text emitted as CDATA by p_WriteCData. The
    ''' list is iterated without a null check, so a Nothing list raises inside the Try and comes
    ''' back wrapped, while an empty list writes nothing.
    ''' </summary>
    Private Sub p_Genera_MotivoEmisionSustentos(ByRef writer As XmlTextWriter, ByVal comprobanteSustentos As List(Of ENComprobanteMotivoDocumentoSustento))
        _strGrupo = "p_Genera_MotivoEmisionSustentos"

        Try


            For Each Item As ENComprobanteMotivoDocumentoSustento In comprobanteSustentos
                With writer
                    .WriteStartElement("cbc:Description")
                    p_WriteCData(writer, Item.Sustento, "Sustento", "M")
                    .WriteEndElement()
                End With
            Next

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:BillingReference/cac:InvoiceDocumentReference pair per referenced document
    ''' that passes the check below. Entries that fail the check are skipped without any output or
    ''' error.
    ''' </summary>
    Private Sub p_Genera_ReferenciaFactura(ByRef writer As XmlTextWriter, ByVal listaNotaCreditoDocRef As List(Of ENComprobanteNotaDocRef))
        _strGrupo = "p_Genera_ReferenciaFactura"
        Try
            If listaNotaCreditoDocRef IsNot Nothing AndAlso listaNotaCreditoDocRef.Count > 0 Then
                For Each item As ENComprobanteNotaDocRef In listaNotaCreditoDocRef
                    With writer
                        ' Or is not short-circuiting, so p_ValidaNuloVacio runs on both the
                        ' concatenated series+number and the document type. The block is written
                        ' when either call returns True.
                        If p_ValidaNuloVacio(item.Serie & item.Numero) Or p_ValidaNuloVacio(item.TipoComprobante) Then
                            .WriteStartElement("cac:BillingReference")
                            .WriteStartElement("cac:InvoiceDocumentReference")
                            ' Unlike the discrepancy reference, this check looks only at the
                            ' series. A blank series writes Numero alone, and otherwise the value
                            ' is "Serie-Numero", for example "B002-45".
                            If String.IsNullOrEmpty(item.Serie) OrElse String.IsNullOrWhiteSpace(item.Serie) Then
                                p_WriteElementString(writer, item.Numero, "cbc:ID", "SerieNumero", "M")
                            Else
                                p_WriteElementString(writer, item.Serie & "-" & item.Numero, "cbc:ID", "SerieNumero", "M")
                            End If
                            ' IssueDate is optional and is written only when FechaDocRef is set.
                            ' It still sits between ID and DocumentTypeCode, so element order is
                            ' kept when it is present.
                            If item.FechaDocRef IsNot Nothing Then
                                p_WriteElementString(writer, item.FechaDocRef, "cbc:IssueDate", "FechaDocRef", "C")
                            End If
                            p_WriteElementString(writer, item.TipoComprobante, "cbc:DocumentTypeCode", "CodigoTipoDocumento", "M")
                            ' Two closes are needed here: first InvoiceDocumentReference, then
                            ' BillingReference, matching the two starts above.
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the fixed cac:Signature block. Only the RUC comes from the company; the ID, the party
    ''' name and the external URI are literal values written straight to the writer.
    ''' </summary>
    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosReferenciaFirma"

        Try
            With writer
                .WriteStartElement("cac:Signature")
                .WriteElementString("cbc:ID", "IDSignKG")
                .WriteStartElement("cac:SignatoryParty")
                .WriteStartElement("cac:PartyIdentification")
                p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")
                .WriteEndElement()
                .WriteStartElement("cac:PartyName")
                ' The party name is written as CDATA directly on the writer rather than through
                ' p_WriteCData, so it bypasses whatever handling that helper applies.
                .WriteStartElement("cbc:Name")
                .WriteCData("SUNAT")
                ' These three closes end cbc:Name, cac:PartyName and cac:SignatoryParty, in that
                ' order.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                ' These three closes end cac:ExternalReference, cac:DigitalSignatureAttachment and
                ' finally cac:Signature.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()

            End With

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds cac:AccountingSupplierParty from the company record. It holds the RUC, the document
    ''' type, a cac:Party with the optional website, trade name, address, legal entity and contact,
    ''' and then one cac:SellerContact per seller taken from the document.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosEmisor"
        Try
            With writer
                .WriteStartElement("cac:AccountingSupplierParty")
                p_WriteElementString(writer, empresa.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                ' The document type code goes straight to the writer instead of through
                ' p_WriteElementString, so the helper's label and flag handling does not apply to
                ' it.
                .WriteElementString("cbc:AdditionalAccountID", empresa.CodigoTipoDocumento)
                .WriteStartElement("cac:Party")
                ' Child order inside cac:Party is fixed by the sequence of these blocks:
                ' WebsiteURI, PartyName, PostalAddress, PartyLegalEntity, Contact. Reordering them
                ' changes the output.
                If p_ValidaNuloVacio_Cadena(empresa.Web) Then
                    p_WriteElementString(writer, empresa.Web, "cbc:WebsiteURI", "Web", "C")
                End If
                If p_ValidaNuloVacio(empresa.NombreComercial) Then
                    .WriteStartElement("cac:PartyName")
                    .WriteStartElement("cbc:Name")
                    p_WriteCData(writer, empresa.NombreComercial, "NombreComercial", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                ' Or evaluates all seven checks, and the address block opens when any one passes.
                ' Once it is open, ubigeo, province, department, district and the cac:Country
                ' wrapper are always passed to p_WriteElementString; only street and urbanization
                ' are gated individually.
                If p_ValidaNuloVacio(empresa.CodDistrito) Or p_ValidaNuloVacio(empresa.Calle) Or p_ValidaNuloVacio(empresa.Urbanizacion) Or p_ValidaNuloVacio(empresa.Provincia) Or p_ValidaNuloVacio(empresa.Departamento) Or p_ValidaNuloVacio(empresa.Distrito) Or p_ValidaNuloVacio(empresa.CodPais) Then
                    .WriteStartElement("cac:PostalAddress")
                    p_WriteElementString(writer, empresa.CodDistrito, "cbc:ID", "CodigoUbigeo", "C")
                    If p_ValidaNuloVacio_Cadena(empresa.Calle) Then
                        .WriteStartElement("cbc:StreetName")
                        p_WriteCData(writer, empresa.Calle, "Calle", "C")
                        .WriteEndElement()
                    End If
                    If p_ValidaNuloVacio_Cadena(empresa.Urbanizacion) Then
                        .WriteStartElement("cbc:CitySubdivisionName")
                        p_WriteCData(writer, empresa.Urbanizacion, "Urbanizacion", "C")
                        .WriteEndElement()
                    End If
                    p_WriteElementString(writer, empresa.Provincia, "cbc:CityName", "Provincia", "C")
                    p_WriteElementString(writer, empresa.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                    p_WriteElementString(writer, empresa.Distrito, "cbc:District", "Distrito", "C")
                    .WriteStartElement("cac:Country")
                    p_WriteElementString(writer, empresa.CodPais, "cbc:IdentificationCode", "CodigoPais", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                ' cac:PartyLegalEntity is always written. The company name is passed through
                ' p_QuitarSaltoDeLinea before being emitted as CDATA.
                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                p_WriteCData(writer, p_QuitarSaltoDeLinea(empresa.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()
                If p_ValidaNuloVacio_Cadena(empresa.CodigoEstablecimientoSUNAT) Then
                    .WriteStartElement("cac:RegistrationAddress")
                    .WriteStartElement("cbc:AddressTypeCode")
                    ' Both attributes must be written before p_WriteValues adds the element's
                    ' content. XmlWriter cannot add attributes to an element once content has been
                    ' written.
                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                    p_WriteAtributotString(writer, "Establecimientos anexos", "listName", "PE:INEI", "M")
                    p_WriteValues(writer, empresa.CodigoEstablecimientoSUNAT, "CodigoEstablecimientoSUNAT", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                ' Closes cac:PartyLegalEntity. The RegistrationAddress opened above is already
                ' closed inside its own If.
                .WriteEndElement()
                ' cac:Contact appears only when at least one of telephone, fax or email is
                ' present. Each of those is then checked again, so an absent value leaves out its
                ' own child.
                If p_ValidaNuloVacio_Cadena(empresa.Telefono) Or p_ValidaNuloVacio_Cadena(empresa.Fax) Or p_ValidaNuloVacio_Cadena(empresa.Correo) Then
                    .WriteStartElement("cac:Contact")
                    If p_ValidaNuloVacio_Cadena(empresa.Telefono) Then
                        p_WriteElementString(writer, empresa.Telefono, "cbc:Telephone", "Telefono", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(empresa.Fax) Then
                        p_WriteElementString(writer, empresa.Fax, "cbc:Telefax", "Fax", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(empresa.Correo) Then
                        p_WriteElementString(writer, empresa.Correo, "cbc:ElectronicMail", "Correo", "C")
                    End If
                    .WriteEndElement()
                End If
                ' Closes cac:Party. The seller contacts below are written as siblings of Party,
                ' directly under AccountingSupplierParty.
                .WriteEndElement()
                If comprobante.Vendedor IsNot Nothing Then
                    For i As Integer = 0 To comprobante.Vendedor.Count - 1
                        ' A seller is emitted only if at least one of code, name, telephone or
                        ' email passes the check. OrElse stops at the first field that passes, so
                        ' sellers with all four fields empty produce no element.
                        If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) Then
                            .WriteStartElement("cac:SellerContact")
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Codigo, "cbc:ID", "Codigo", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Nombre, "cbc:Name", "Nombre", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Telefono, "cbc:Telephone", "Telefono", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Correo, "cbc:ElectronicMail", "Correo", "C")
                            End If
                            .WriteEndElement()
                        End If
                    Next
                End If
                ' Closes cac:AccountingSupplierParty, which was opened at the start of the method.
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds cac:AccountingCustomerParty from the document. Only the first entry of Receptor
    ''' supplies address, registration and contact details; any further entries are ignored.
    ''' bContacto carries a decision from inside cac:Party to the cac:AccountingContact block
    ''' written after Party is closed.
    ''' </summary>
    Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosCliente"

        Try

            With writer
                .WriteStartElement("cac:AccountingCustomerParty")

                p_WriteElementString(writer, comprobante.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                p_WriteElementString(writer, comprobante.TipoDocumentoIdentidad, "cbc:AdditionalAccountID", "CodigoTipoDocIdentidad", "M")

                .WriteStartElement("cac:Party")
                If Not comprobante.Receptor Is Nothing Then
                    If Not comprobante.Receptor.Count < 1 Then
                        ' AndAlso binds tighter than Or, so this reads as seven "not Nothing and
                        ' not empty" pairs joined by Or, and all the pairs are evaluated. A
                        ' whitespace-only value counts as present here. Route, segment, zone and
                        ' region do not take part in this test, so setting only those writes no
                        ' address.
                        If comprobante.Receptor(0).Ubigeo IsNot Nothing AndAlso comprobante.Receptor(0).Ubigeo <> "" Or comprobante.Receptor(0).Calle IsNot Nothing AndAlso comprobante.Receptor(0).Calle <> "" Or comprobante.Receptor(0).Urbanizacion IsNot Nothing AndAlso comprobante.Receptor(0).Urbanizacion <> "" Or comprobante.Receptor(0).Provincia IsNot Nothing AndAlso comprobante.Receptor(0).Provincia <> "" Or comprobante.Receptor(0).Departamento IsNot Nothing AndAlso comprobante.Receptor(0).Departamento <> "" Or comprobante.Receptor(0).Distrito IsNot Nothing AndAlso comprobante.Receptor(0).Distrito <> "" Or comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "" Then
                            .WriteStartElement("cac:PostalAddress")
                            ' Ubigeo, Ruta, Segmento, Provincia, Zona, Departamento, Region and
                            ' Distrito are passed to p_WriteElementString without their own check.
                            ' Street and urbanization are gated.
                            p_WriteElementString(writer, comprobante.Receptor(0).Ubigeo, "cbc:ID", "Codigo Ubigeo", "C")
                            If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Calle) Then
                                .WriteStartElement("cbc:StreetName")
                                p_WriteCData(writer, comprobante.Receptor(0).Calle, "comprobante.Receptor(0).Calle", "C")
                                .WriteEndElement()
                            End If

                            p_WriteElementString(writer, comprobante.Receptor(0).Ruta, "cbc:AdditionalStreetName", "Ruta", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Segmento, "cbc:BlockName", "Segmento", "C")

                            If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Urbanizacion) Then
                                .WriteStartElement("cbc:CitySubdivisionName")
                                p_WriteCData(writer, comprobante.Receptor(0).Urbanizacion, "Urbanizacion", "C")
                                .WriteEndElement()
                            End If

                            p_WriteElementString(writer, comprobante.Receptor(0).Provincia, "cbc:CityName", "Provincia", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Zona, "cbc:PostalZone", "Zona", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Region, "cbc:Region", "Region", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Distrito, "cbc:District", "Distrito", "C")
                            ' cac:Country is opened only when CodPais has a value. This differs
                            ' from the issuer address, where the Country wrapper is always
                            ' written.
                            If comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "" Then
                                .WriteStartElement("cac:Country")
                                p_WriteElementString(writer, comprobante.Receptor(0).CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If
                    End If
                End If
                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                p_WriteCData(writer, p_QuitarSaltoDeLinea(comprobante.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()
                ' This check tests only for Nothing, so an empty CodigoCliente string still
                ' reaches p_WriteElementString.
                If comprobante.CodigoCliente IsNot Nothing Then
                    p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")
                End If
                If Not comprobante.Receptor Is Nothing Then
                    If Not comprobante.Receptor.Count < 1 Then
                        ' Same precedence as the address test: the registration scheme opens when
                        ' Codigo or Categoria is non-null and non-empty. Once it is open, both
                        ' values are passed on unconditionally.
                        If comprobante.Receptor(0).Codigo IsNot Nothing AndAlso comprobante.Receptor(0).Codigo <> "" Or comprobante.Receptor(0).Categoria IsNot Nothing AndAlso comprobante.Receptor(0).Categoria <> "" Then
                            .WriteStartElement("cac:CorporateRegistrationScheme")
                            p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If
                .WriteEndElement()
                ' This flag records, while Receptor has already been checked for null and count,
                ' whether any contact field is present. The AccountingContact block later reads
                ' Receptor(0) only when the flag is True, so that index is known to exist there.
                Dim bContacto As Boolean = False
                If Not comprobante.Receptor Is Nothing Then
                    If Not comprobante.Receptor.Count < 1 Then
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) Then
                            bContacto = True
                        End If
                        ' This cac:Contact holds only the receptor telephone and is written inside
                        ' cac:Party. The other contact fields go to cac:AccountingContact after
                        ' Party is closed.
                        If comprobante.Receptor(0).Telefono IsNot Nothing AndAlso comprobante.Receptor(0).Telefono <> "" Then
                            .WriteStartElement("cac:Contact")
                            p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If
                ' Closes cac:Party. AccountingContact is a sibling of Party under
                ' AccountingCustomerParty.
                .WriteEndElement()
                ' The block is written when the document email is present or when any receptor
                ' contact field exists. For example, with only CorreoElectronico set, bContacto is
                ' False and the block contains just ElectronicMail.
                If (p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) OrElse bContacto = True) Then
                    .WriteStartElement("cac:AccountingContact")

                    ' With contact data, the children follow the fixed order ID, Name, Telephone,
                    ' Telefax, ElectronicMail, Note. The email appears here in its ordered
                    ' position rather than first.
                    If bContacto = True Then
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) Then
                            .WriteStartElement("cbc:ID")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoCodigo, "comprobante.Receptor(0).ContactoCodigo", "M")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) Then
                            .WriteStartElement("cbc:Name")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoNombre, "comprobante.Receptor(0).ContactoNombre", "M")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) Then
                            .WriteStartElement("cbc:Telephone")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoTelefono, "comprobante.Receptor(0).ContactoTelefono", "M")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) Then
                            .WriteStartElement("cbc:Telefax")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoFax, "comprobante.Receptor(0).ContactoFax", "M")
                            .WriteEndElement()
                        End If
                        If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) Then
                            .WriteStartElement("cbc:Note")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoNota, "comprobante.Receptor(0).ContactoNota", "M")
                            .WriteEndElement()
                        End If
                    End If

                    ' This branch and the one above are mutually exclusive, so ElectronicMail is
                    ' written at most once.
                    If Not bContacto = True Then
                        If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If
                    End If
                    .WriteEndElement()
                End If
                ' Closes cac:AccountingCustomerParty. Every start in this method has a matching
                ' end on each path, which keeps the caller's open element unchanged.
                .WriteEndElement()
            End With

        Catch ex As Exception
            ' Same wrapping as the other writers. A failure in a helper is reported under
            ' "p_Genera_DatosCliente", because this method never calls another method that changes
            ' _strGrupo.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region
End Class

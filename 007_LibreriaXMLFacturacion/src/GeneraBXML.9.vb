' Builds three parts of a UBL XML document by writing straight to a caller-supplied XmlTextWriter.
' The first part is the issuer block (AccountingSupplierParty), built from the company and the
' invoice. The second is the customer block (AccountingCustomerParty), built from the invoice and
' the first entry of its Receptor list. The third is the document-level charges, discounts and tax
' totals. Each procedure expects the writer to be inside an open parent element and closes every
' element it opens on the normal path, so the calling code decides where each block lands.
' Optional groups are written only when at least one of their fields passes the p_ValidaNuloVacio
' helpers, and every procedure records its name in the shared _strGrupo field for its error
' message.
Imports log4net
Imports System.Xml
Imports Libreria.XML.Facturacion.GeneraBXML

Partial Public Class GeneraBXML

#Region "PROCEDIMIENTOS PRIVADOS"

    ''' <summary>
    ''' Writes the issuer as account ID and type, then a Party holding the optional website, trade
    ''' name and address, the legal entity and an optional contact. After Party closes, it writes
    ''' one SellerContact per salesperson.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa, ByVal comprobante As ENComprobante)
        ' _strGrupo is class-level state overwritten on entry so the catch below names this
        ' procedure; it is not restored on exit, so the next procedure called replaces it.
        _strGrupo = "p_Genera_DatosEmisor"
        Try
            With writer

                ' UBL content models are ordered sequences, so the order of the writes below is
                ' the order of the output; moving a call moves its element.
                .WriteStartElement("cac:AccountingSupplierParty") 'Inicio Emisor

                ' The RUC goes through p_WriteElementString with no guard, so whether an empty RUC
                ' still yields an element is decided inside that helper.
                p_WriteElementString(writer, empresa.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                .WriteElementString("cbc:AdditionalAccountID", empresa.CodigoTipoDocumento)

                .WriteStartElement("cac:Party") 'Inicio Party

                ' The website is written only when p_ValidaNuloVacio_Cadena accepts it. No empty
                ' WebsiteURI is forced into the output.
                If p_ValidaNuloVacio_Cadena(empresa.Web) Then p_WriteElementString(writer, empresa.Web, "cbc:WebsiteURI", "Web", "C")

                'PartyName
                If p_ValidaNuloVacio(empresa.NombreComercial) Then
                    ' The start and end elements are written here, and p_WriteCData only fills the
                    ' content between them; the pair must stay balanced or later elements nest
                    ' wrongly.
                    .WriteStartElement("cac:PartyName")
                    .WriteStartElement("cbc:Name")
                    p_WriteCData(writer, empresa.NombreComercial, "NombreComercial", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                'Direccion del emisor completa
                If p_ValidaNuloVacio(empresa.CodDistrito) Or _
                   p_ValidaNuloVacio(empresa.Calle) Or _
                   p_ValidaNuloVacio(empresa.Urbanizacion) Or _
                   p_ValidaNuloVacio(empresa.Provincia) Or _
                   p_ValidaNuloVacio(empresa.Departamento) Or _
                   p_ValidaNuloVacio(empresa.Distrito) Or _
                   p_ValidaNuloVacio(empresa.CodPais) Then

                    ' PostalAddress opens when any of seven fields passes p_ValidaNuloVacio.
                    ' Inside it, only Calle and Urbanizacion have their own guard, and Country is
                    ' always written once the address opens, even when CodPais is blank. Example:
                    ' with only Provincia set, the output is PostalAddress with CityName and
                    ' Country, plus whatever the unguarded helpers emit for the blank fields.
                    .WriteStartElement("cac:PostalAddress")
                    ' The district code, Provincia, Departamento and Distrito are passed
                    ' unguarded, so p_WriteElementString alone decides how a blank value is
                    ' handled.
                    p_WriteElementString(writer, empresa.CodDistrito, "cbc:ID", "CodigoUbigeo", "C")
                    'CData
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
                    .WriteStartElement("cac:Country") 'Inicio Country
                    p_WriteElementString(writer, empresa.CodPais, "cbc:IdentificationCode", "CodigoPais", "C")
                    .WriteEndElement() 'Fin Country
                    .WriteEndElement()
                End If

                'PartyLegalEntity
                .WriteStartElement("cac:PartyLegalEntity")
                ' RegistrationName is always written for the issuer. The legal name is passed
                ' through p_QuitarSaltoDeLinea before p_WriteCData receives it.
                .WriteStartElement("cbc:RegistrationName")
                p_WriteCData(writer, p_QuitarSaltoDeLinea(empresa.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()

                If p_ValidaNuloVacio_Cadena(empresa.CodigoEstablecimientoSUNAT) Then
                    ' RegistrationAddress is written only when an establishment code exists. It
                    ' sits inside PartyLegalEntity, which is why that element is closed only after
                    ' this block.
                    .WriteStartElement("cac:RegistrationAddress")
                    .WriteStartElement("cbc:AddressTypeCode")
                    ' Both attributes must be written right after WriteStartElement and before
                    ' p_WriteValues adds text; an XmlWriter cannot add attributes to an element
                    ' whose content has started.
                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                    p_WriteAtributotString(writer, "Establecimientos anexos", "listName", "PE:INEI", "M")
                    p_WriteValues(writer, empresa.CodigoEstablecimientoSUNAT, "CodigoEstablecimientoSUNAT", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                .WriteEndElement() 'cac:PartyLegalEntity

                If p_ValidaNuloVacio_Cadena(empresa.Telefono) Or _
                   p_ValidaNuloVacio_Cadena(empresa.Fax) Or _
                   p_ValidaNuloVacio_Cadena(empresa.Correo) Then

                    ' Contact is opened only when at least one of phone, fax or mail is present,
                    ' so it is never written empty. Each child then repeats its own check, so only
                    ' the present values appear.
                    .WriteStartElement("cac:Contact")
                    If p_ValidaNuloVacio_Cadena(empresa.Telefono) Then p_WriteElementString(writer, empresa.Telefono, "cbc:Telephone", "Telefono", "C")
                    If p_ValidaNuloVacio_Cadena(empresa.Fax) Then p_WriteElementString(writer, empresa.Fax, "cbc:Telefax", "Fax", "C")
                    If p_ValidaNuloVacio_Cadena(empresa.Correo) Then p_WriteElementString(writer, empresa.Correo, "cbc:ElectronicMail", "Correo", "C")
                    .WriteEndElement()

                End If

                ' Party closes here, so each SellerContact below is a direct child of
                ' AccountingSupplierParty and a sibling of Party.
                .WriteEndElement() 'cac:Party


                'SellerContact
                If comprobante.Vendedor IsNot Nothing Then
                    ' Every salesperson with at least one of Codigo, Nombre, Telefono or Correo
                    ' present adds one SellerContact. Entries with all four blank are skipped, and
                    ' a Nothing or empty list writes nothing.
                    For j As Int32 = 0 To comprobante.Vendedor.Count - 1
                        If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Codigo) Or _
                           p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Nombre) Or _
                           p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Telefono) Or _
                           p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Correo) Then

                            .WriteStartElement("cac:SellerContact")

                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Codigo) Then p_WriteElementString(writer, comprobante.Vendedor(j).Codigo, "cbc:ID", "Codigo", "C")
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Nombre) Then p_WriteElementString(writer, comprobante.Vendedor(j).Nombre, "cbc:Name", "Nombre", "C")
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Telefono) Then p_WriteElementString(writer, comprobante.Vendedor(j).Telefono, "cbc:Telephone", "Telefono", "C")
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(j).Correo) Then p_WriteElementString(writer, comprobante.Vendedor(j).Correo, "cbc:ElectronicMail", "Correo", "C")

                            .WriteEndElement()

                        End If
                    Next
                End If

                ' The closing call pairs with the AccountingSupplierParty start above; the three
                ' optional blocks in between each close their own elements.
                .WriteEndElement() 'cac:AccountingSupplierParty

            End With
        Catch ex As Exception
            ' The caller receives a plain Exception with the message "|Grupo;p_Genera_DatosEmisor
            ' Motivo;" followed by the original message. The original exception is not attached as
            ' InnerException.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the customer as an optional RUC and a required ID type, then a Party with address,
    ''' legal entity and phone, then an AccountingContact beside Party. Only Receptor(0) is read, so
    ''' any further entries are ignored.
    ''' </summary>
    Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosCliente"
        Try

            With writer

                .WriteStartElement("cac:AccountingCustomerParty") 'Inicio AccountingCustomerParty

                ' Unlike the issuer, the customer RUC is written only when present, while the
                ' identity document type is always passed on.
                If p_ValidaNuloVacio_Cadena(comprobante.Ruc) Then p_WriteElementString(writer, comprobante.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                p_WriteElementString(writer, comprobante.TipoDocumentoIdentidad, "cbc:AdditionalAccountID", "CodigoTipoDocIdentidad", "M")

                .WriteStartElement("cac:Party") 'Inicio Party
                ' receptorTieneContacto is set inside Party but read after Party closes, to choose
                ' the content of AccountingContact. It becomes True only when Receptor has an
                ' entry, which keeps the later Receptor(0) reads in bounds.
                Dim receptorTieneContacto As Boolean = False


                'Direccion Receptor
                If comprobante.Receptor IsNot Nothing Then
                    ' The Count check guards every Receptor(0) access in this block; a Nothing or
                    ' empty list skips the whole address.
                    If comprobante.Receptor.Count >= 1 Then
                        ' The test checks seven fields with IsNot Nothing AndAlso <> "", so a
                        ' value made of spaces counts as present. Ruta, Segmento, Zona and Region
                        ' are not part of the test. Example: a receptor with only Zona filled
                        ' writes no PostalAddress, and Zona is lost.
                        If (comprobante.Receptor(0).Ubigeo IsNot Nothing AndAlso comprobante.Receptor(0).Ubigeo <> "") Or _
                           (comprobante.Receptor(0).Calle IsNot Nothing AndAlso comprobante.Receptor(0).Calle <> "") Or _
                           (comprobante.Receptor(0).Urbanizacion IsNot Nothing AndAlso comprobante.Receptor(0).Urbanizacion <> "") Or _
                           (comprobante.Receptor(0).Provincia IsNot Nothing AndAlso comprobante.Receptor(0).Provincia <> "") Or _
                           (comprobante.Receptor(0).Departamento IsNot Nothing AndAlso comprobante.Receptor(0).Departamento <> "") Or _
                           (comprobante.Receptor(0).Distrito IsNot Nothing AndAlso comprobante.Receptor(0).Distrito <> "") Or _
                           (comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "") Then

                            .WriteStartElement("cac:PostalAddress")
                            ' The unguarded fields in this block are handed straight to
                            ' p_WriteElementString, and that helper decides whether a blank value
                            ' produces an empty element.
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
                            ' Unlike the issuer address, Country is written here only when CodPais
                            ' has a value.
                            If comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "" Then
                                .WriteStartElement("cac:Country")
                                p_WriteElementString(writer, comprobante.Receptor(0).CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If

                    End If
                End If


                'PartyLegalEntity
                .WriteStartElement("cac:PartyLegalEntity")
                ' RegistrationName is opened even when RazonSocial is blank, which yields an empty
                ' element in that case; only its content is guarded.
                .WriteStartElement("cbc:RegistrationName")
                If p_ValidaNuloVacio_Cadena(comprobante.RazonSocial) Then
                    p_WriteCData(writer, p_QuitarSaltoDeLinea(comprobante.RazonSocial), "RazonSocial", "M")
                End If
                .WriteEndElement()

                ' Only Nothing is excluded here, so an empty CodigoCliente still reaches
                ' p_WriteElementString.
                If comprobante.CodigoCliente IsNot Nothing Then p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")


                If comprobante.Receptor IsNot Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        If (comprobante.Receptor(0).Codigo IsNot Nothing AndAlso comprobante.Receptor(0).Codigo <> "") Or _
                           (comprobante.Receptor(0).Categoria IsNot Nothing AndAlso comprobante.Receptor(0).Categoria <> "") Then

                            ' CorporateRegistrationScheme stays inside PartyLegalEntity and is
                            ' written when Receptor(0) has a Codigo or a Categoria. Both are then
                            ' passed on, even if one of them is blank.
                            .WriteStartElement("cac:CorporateRegistrationScheme")
                            p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If


                .WriteEndElement() 'cac:PartyLegalEntity


                If comprobante.Receptor IsNot Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        ' This branch is empty on purpose: all five Contacto fields empty leaves
                        ' receptorTieneContacto False, and the Else sets it.
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) = False AndAlso _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) = False AndAlso _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) = False AndAlso _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) = False AndAlso _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) = False Then

                        Else
                            ' Any one of ContactoCodigo, ContactoNombre, ContactoTelefono,
                            ' ContactoFax or ContactoNota passing the check sets the flag.
                            receptorTieneContacto = True

                        End If

                        ' This Contact carries only Receptor(0).Telefono and lives inside Party.
                        ' The Contacto fields are written later, in AccountingContact.
                        If comprobante.Receptor(0).Telefono IsNot Nothing AndAlso comprobante.Receptor(0).Telefono <> "" Then
                            .WriteStartElement("cac:Contact")
                            p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If
                ' Party closes before AccountingContact, so that element becomes a sibling of
                ' Party inside AccountingCustomerParty.
                .WriteEndElement() 'Cierre del party


                ' AccountingContact appears when there is an invoice e-mail or any contact field.
                ' Example: with ContactoNombre and CorreoElectronico set, the output is Name then
                ' ElectronicMail; with only CorreoElectronico set, the second branch writes
                ' ElectronicMail alone.
                If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) OrElse receptorTieneContacto = True Then
                    .WriteStartElement("cac:AccountingContact")

                    If receptorTieneContacto = True Then
                        ' Receptor(0) is read without a Count check because a True flag implies
                        ' the list holds an entry.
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


                        ' The e-mail comes from the invoice, not from the receptor, and sits
                        ' between Telefax and Note. The two flag branches exclude each other, so
                        ' it is written at most once.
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

                    ' With no contact fields, the only child is the invoice e-mail; the outer
                    ' condition already ensured it is present.
                    If receptorTieneContacto = False Then
                        If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If

                    End If

                    .WriteEndElement()
                End If

                .WriteEndElement() 'Cierre del cac:AccountingCustomerParty

            End With

        Catch ex As Exception
            ' The message has the same "|Grupo;...Motivo;..." shape as in the issuer procedure,
            ' naming p_Genera_DatosCliente.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the document-level AllowanceCharge elements first, then whatever p_Genera_TipoCambio
    ''' writes, then one TaxTotal per qualifying tax entry. Every amount carries comprobante.Moneda
    ''' as its currencyID and is rounded to two decimals.
    ''' </summary>
    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, ByVal listaImpuestoGlobales As List(Of ENComprobanteImpuestos), ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ImpuestoGlobales"
        Try
            With writer
                ' A Nothing charge list skips the charges only; the exchange-rate call and the
                ' taxes still follow.
                If comprobante.DescuentoCargoCabecera IsNot Nothing Then
                    For Each item As ENDescuentoCargoCabecera In comprobante.DescuentoCargoCabecera
                        With writer
                            ' An item is written when any of IdComprobante, Monto or Indicador
                            ' passes p_ValidaNuloVacio. Or does not short-circuit, so all three
                            ' checks run.
                            If p_ValidaNuloVacio(item.IdComprobante) Or _
                               p_ValidaNuloVacio(item.Monto) Or _
                               p_ValidaNuloVacio(item.Indicador) Then
                                'Descuentos / Cargos
                                .WriteStartElement("cac:AllowanceCharge")
                                .WriteStartElement("cbc:ChargeIndicator")
                                ' Only Indicador = 1 gives "true"; 0 and any other value give
                                ' "false".
                                If item.Indicador = 1 Then
                                    p_WriteValues(writer, "true", "IndicadorDescuentoCargoCabecera", "M")
                                Else
                                    p_WriteValues(writer, "false", "IndicadorDescuentoCargoCabecera", "M")
                                End If
                                .WriteEndElement()
                                ' AllowanceChargeReason is written only when Descripcion is not
                                ' Nothing and its text is non-empty.
                                If item.Descripcion IsNot Nothing AndAlso item.Descripcion.ToString.Length > 0 Then
                                    .WriteStartElement("cbc:AllowanceChargeReason")
                                    p_WriteValues(writer, item.Descripcion, "MotivoDescuentoCargoCabecera", "C")
                                    .WriteEndElement()
                                End If
                                .WriteStartElement("cbc:Amount")
                                ' The currencyID attribute has to precede the amount text, for the
                                ' same XmlWriter reason as the attributes in the issuer block.
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoCabecera", "M")
                                ' By default, Math.Round with two digits rounds halves to even,
                                ' and "#0.00" keeps two decimals and at least one integer digit.
                                ' For example, 0.125 becomes "0.12", 3 becomes "3.00" and 0.5
                                ' becomes "0.50".
                                p_WriteValues(writer, Math.Round(item.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoCabecera", "M")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                        End With
                    Next
                End If
                ' The call sits here so its output lands after every AllowanceCharge and before
                ' any TaxTotal.
                Call p_Genera_TipoCambio(writer, comprobante)
                If listaImpuestoGlobales IsNot Nothing Then
                    ' The flags are reassigned at the top of each iteration, so no value carries
                    ' over from one tax entry to the next.
                    Dim blnExisteImporteExplicito As Boolean
                    Dim blnExisteImporteTributo As Boolean
                    Dim blnExisteCodigoTributo As Boolean
                    Dim blnExisteDesTributo As Boolean
                    Dim blnExisteCodigoUN As Boolean
                    Dim blnExisteValorMontoExplicito As Boolean
                    Dim blnExisteValorMontoTributo As Boolean

                    For Each Item As ENComprobanteImpuestos In listaImpuestoGlobales
                        blnExisteImporteExplicito = p_ValidaNuloVacio(Item.ImporteExplicito)
                        blnExisteImporteTributo = p_ValidaNuloVacio(Item.ImporteTributo)
                        blnExisteCodigoTributo = p_ValidaNuloVacio(Item.CodigoTributo)
                        blnExisteDesTributo = p_ValidaNuloVacio(Item.DesTributo)
                        blnExisteCodigoUN = p_ValidaNuloVacio(Item.CodigoUN)
                        blnExisteValorMontoExplicito = p_ValidaMontos(Item.ImporteExplicito)
                        blnExisteValorMontoTributo = p_ValidaMontos(Item.ImporteTributo)
                        ' An entry needs CodigoTributo, DesTributo and CodigoUN, or it is skipped
                        ' whatever its amounts.
                        If blnExisteCodigoTributo And blnExisteDesTributo And blnExisteCodigoUN Then
                            ' For taxes other than IGV, both amounts must also pass
                            ' p_ValidaMontos. String.Equals is case-sensitive, so "igv" follows
                            ' this path. DesTributo.ToString is reached only after the outer check
                            ' has passed.
                            If Not Item.DesTributo.ToString.Equals("IGV") And blnExisteValorMontoExplicito And blnExisteImporteExplicito And blnExisteValorMontoTributo And blnExisteImporteTributo Then
                                'Impuestos Globales
                                .WriteStartElement("cac:TaxTotal")
                                ' The outer TaxAmount takes ImporteTributo and the subtotal's
                                ' TaxAmount takes ImporteExplicito. Each entry gets its own
                                ' TaxTotal with a single TaxSubtotal, so entries are never summed.
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(Item.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                                .WriteEndElement() 'cbc:TaxAmount
                                .WriteStartElement("cac:TaxSubtotal")
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(Item.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                                .WriteEndElement() 'cbc:TaxAmount

                                ' Percent is written only for a positive Porcentaje, so zero or a
                                ' negative value omits it.
                                If Item.Porcentaje > 0 Then p_WriteElementString(writer, Item.Porcentaje, "cbc:Percent", "Porcentaje", "C") 'OSE - Nuevo - Para Retenciones y Detracciones


                                .WriteStartElement("cac:TaxCategory")
                                .WriteStartElement("cac:TaxScheme")
                                p_WriteElementString(writer, Item.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                                p_WriteElementString(writer, Item.DesTributo, "cbc:Name", "Descripcion", "M")
                                p_WriteElementString(writer, Item.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                .WriteEndElement() 'cac:TaxScheme
                                .WriteEndElement() 'cac:TaxCategory
                                .WriteEndElement() 'cac:TaxSubtotal
                                .WriteEndElement() 'cac:TaxTotal
                            ElseIf Item.DesTributo.ToString.Equals("IGV") And blnExisteImporteExplicito And blnExisteImporteTributo Then
                                'Impuestos Globales
                                .WriteStartElement("cac:TaxTotal")
                                ' The IGV branch writes the same structure but skips the
                                ' p_ValidaMontos checks. An IGV entry only needs both amounts to
                                ' pass p_ValidaNuloVacio.
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(Item.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                                .WriteEndElement() 'cbc:TaxAmount
                                .WriteStartElement("cac:TaxSubtotal")
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(Item.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                                .WriteEndElement() 'cbc:TaxAmount
                                If Item.Porcentaje > 0 Then p_WriteElementString(writer, Item.Porcentaje, "cbc:Percent", "Porcentaje", "C") 'OSE - Nuevo - Para Retenciones y Detracciones


                                .WriteStartElement("cac:TaxCategory")
                                .WriteStartElement("cac:TaxScheme")
                                p_WriteElementString(writer, Item.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                                p_WriteElementString(writer, Item.DesTributo, "cbc:Name", "Descripcion", "M")
                                p_WriteElementString(writer, Item.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                .WriteEndElement() 'cac:TaxScheme
                                .WriteEndElement() 'cac:TaxCategory
                                .WriteEndElement()
                                .WriteEndElement() 'cac:TaxTotal
                            End If
                        End If
                    Next
                End If
            End With
        Catch ex As Exception
            ' The message follows the same "|Grupo;...Motivo;..." shape, naming
            ' p_Genera_ImpuestoGlobales. Elements opened before the failure remain open in the
            ' writer.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

End Class

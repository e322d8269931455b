' Writes the issuer, customer and other-involved-party blocks of a UBL-style electronic receipt,
' as cac/cbc elements on an XmlTextWriter that the caller has already positioned. Each method
' opens and closes its own elements, so the writer ends at the same depth it had on entry.
' p_Genera_DatosCliente calls p_Genera_DatosOtroInvolucrado while PartyLegalEntity is open, which
' places ShareholderParty inside it. Optional elements appear only when their values pass
' p_ValidaNuloVacio, p_ValidaNuloVacio_Cadena or direct empty/Nothing tests. Each method stores
' its own name in the shared _strGrupo field before it starts, and rethrows any failure with that
' name in the message.
Imports log4net
Imports System.Xml
Imports ProyPruebaFirma_v1.Libreria.Firma
Imports System.Math
Imports Libreria.XML.Facturacion.ModUtil

Partial Public Class GeneraBXML_2_1

#Region "Cabecera del Comprobante"
    ''' <summary>
    ''' Writes cac:AccountingSupplierParty for the issuer from empresa, and adds the agent and
    ''' seller contacts taken from comprobante. Inside the block, Party is closed before the
    ''' SellerContact elements, so the seller contacts are its siblings rather than its children.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, _
                                     ByVal empresa As ENEmpresa, _
                                     ByVal comprobante As ENComprobante)
        ' The catch at the end of the method reads _strGrupo, so it has to be set before any
        ' writing.
        _strGrupo = "p_Genera_DatosEmisor"

        Try

            With (writer)
                .WriteStartElement("cac:AccountingSupplierParty")
                .WriteStartElement("cac:Party")
                ' WebsiteURI is the first child of Party, ahead of PartyIdentification, and
                ' appears only when Web passes the string check.
                If p_ValidaNuloVacio_Cadena(empresa.Web) Then
                    p_WriteElementString(writer, empresa.Web, "cbc:WebsiteURI", "Web", "C")
                End If

                .WriteStartElement("cac:PartyIdentification")
                .WriteStartElement("cbc:ID")

                ' These attributes are written before p_WriteValues because an XmlWriter accepts
                ' attributes only until content is written into the open element. The issuer's ID
                ' takes its scheme from CodigoTipoDocumento and its value from Ruc.
                p_WriteAtributotString(writer, empresa.CodigoTipoDocumento, "schemeID", "CodigoTipoDocumento", "M")
                p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento de Identidad", "M")
                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                p_WriteValues(writer, empresa.Ruc, "Ruc", "M")

                .WriteEndElement()
                .WriteEndElement()

                ' PartyName is written only when NombreComercial passes the check, and the name
                ' goes out as CDATA.
                If p_ValidaNuloVacio(empresa.NombreComercial) Then
                    .WriteStartElement("cac:PartyName")
                    .WriteStartElement("cbc:Name")
                    p_WriteCData(writer, empresa.NombreComercial, "NombreComercial", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                ' RegistrationName is always written. RazonSocial is passed through
                ' p_QuitarSaltoDeLinea before it goes out as CDATA.
                p_WriteCData(writer, p_QuitarSaltoDeLinea(empresa.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()

                ' RegistrationAddress opens when any of the listed fields passes the check.
                ' Whichever field triggered it, the block then always carries an ID from
                ' CodDistrito and an AddressTypeCode from CodigoEstablecimientoSUNAT.
                If p_ValidaNuloVacio(empresa.CodDistrito) Or _
                   p_ValidaNuloVacio(empresa.Calle) Or _
                   p_ValidaNuloVacio(empresa.Urbanizacion) Or _
                   p_ValidaNuloVacio(empresa.Provincia) Or _
                   p_ValidaNuloVacio(empresa.Departamento) Or _
                   p_ValidaNuloVacio(empresa.Distrito) Or _
                   p_ValidaNuloVacio(empresa.CodPais) Or _
                   p_ValidaNuloVacio(empresa.CodPais) Then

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

                    ' The place-name lines and Country all need CodPais. For example, with
                    ' CodDistrito set and CodPais empty, RegistrationAddress holds only ID and
                    ' AddressTypeCode.
                    If p_ValidaNuloVacio(empresa.CodPais) Then

                        If p_ValidaNuloVacio_Cadena(empresa.Urbanizacion) Then
                            .WriteStartElement("cbc:CitySubdivisionName")
                            p_WriteCData(writer, empresa.Urbanizacion, "Urbanizacion", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(empresa.Provincia) Then
                            .WriteStartElement("cbc:CityName")
                            p_WriteCData(writer, empresa.Provincia, "Provincia", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(empresa.Departamento) Then
                            .WriteStartElement("cbc:CountrySubentity")
                            p_WriteCData(writer, empresa.Departamento, "Departamento", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(empresa.Distrito) Then
                            .WriteStartElement("cbc:District")
                            p_WriteCData(writer, empresa.Distrito, "Distrito", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(empresa.Calle) Then
                            .WriteStartElement("cac:AddressLine")
                            .WriteStartElement("cbc:Line")
                            p_WriteCData(writer, empresa.Calle, "Calle", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        ' Country is written whenever CodPais passes, after the optional place
                        ' lines, and its list attributes are fixed labels.
                        .WriteStartElement("cac:Country")
                        .WriteStartElement("cbc:IdentificationCode")
                        p_WriteAtributotString(writer, "ISO 3166-1", "listID", "ISO 3166-1", "M")
                        p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "United Nations Economic Commission for Europe", "M")
                        p_WriteAtributotString(writer, "Country", "listName", "Country", "M")
                        p_WriteValues(writer, empresa.CodPais, "CodPais", "C")
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                    ' This closes RegistrationAddress. The following end closes PartyLegalEntity,
                    ' which was opened before the address check.
                    .WriteEndElement()
                End If
            
                .WriteEndElement()

                ' Contact is opened only when at least one of the three values is present, so an
                ' empty cac:Contact is never written. Each child then repeats its own check.
                If p_ValidaNuloVacio_Cadena(empresa.Telefono) Or _
                   p_ValidaNuloVacio_Cadena(empresa.Fax) Or _
                   p_ValidaNuloVacio_Cadena(empresa.Correo) Then
                    .WriteStartElement("cac:Contact")
                    If p_ValidaNuloVacio_Cadena(empresa.Telefono) Then p_WriteElementString(writer, empresa.Telefono, "cbc:Telephone", "Telefono", "C")
                    If p_ValidaNuloVacio_Cadena(empresa.Fax) Then p_WriteElementString(writer, empresa.Fax, "cbc:Telefax", "Fax", "C")
                    If p_ValidaNuloVacio_Cadena(empresa.Correo) Then p_WriteElementString(writer, empresa.Correo, "cbc:ElectronicMail", "Correo", "C")
                    .WriteEndElement()
                End If

                ' AgenteVenta is optional. Even when it is present, no AgentParty is written
                ' unless NumeroDocumento passes the check.
                If Not comprobante.AgenteVenta Is Nothing Then
                    ' Inside this With the leading dot refers to AgenteVenta, which is why the
                    ' writer calls below are spelled out in full.
                    With (comprobante.AgenteVenta)
                        If p_ValidaNuloVacio(.NumeroDocumento) Then
                            writer.WriteStartElement("cac:AgentParty")
                            writer.WriteStartElement("cac:PartyIdentification")
                            writer.WriteStartElement("cbc:ID")
                            ' Without a CodigoTipoDocumento, the ID carries the number alone, with
                            ' none of the four scheme attributes.
                            If p_ValidaNuloVacio(.CodigoTipoDocumento) Then
                                p_WriteAtributotString(writer, .CodigoTipoDocumento, "schemeID", "CodigoTipoDocumento", "M")
                                p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento de Identidad", "M")
                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                            End If
                            p_WriteValues(writer, .NumeroDocumento, "NumeroDocumento", "C")
                            ' These three ends close ID, PartyIdentification and AgentParty.
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        End If
                    End With
                End If
                
                ' This closes cac:Party, so the seller contacts below are siblings of Party inside
                ' AccountingSupplierParty.
                .WriteEndElement()
                If Not comprobante.Vendedor Is Nothing Then
                    ' A Nothing list writes nothing, and an empty list makes the loop run zero
                    ' times. Each seller with at least one of its four values gets its own
                    ' SellerContact. For example, two sellers with the second all blank produce a
                    ' single SellerContact.
                    For Jj As Integer = 0 To comprobante.Vendedor.Count - 1
                        With (comprobante.Vendedor(Jj))
                            If p_ValidaNuloVacio_Cadena(.Codigo) Or p_ValidaNuloVacio_Cadena(.Nombre) Or p_ValidaNuloVacio_Cadena(.Telefono) Or p_ValidaNuloVacio_Cadena(.Correo) Then
                                writer.WriteStartElement("cac:SellerContact")
                                If p_ValidaNuloVacio_Cadena(.Codigo) Then p_WriteElementString(writer, .Codigo, "cbc:ID", "Codigo", "C")
                                If p_ValidaNuloVacio_Cadena(.Nombre) Then p_WriteElementString(writer, .Nombre, "cbc:Name", "Nombre", "C")
                                If p_ValidaNuloVacio_Cadena(.Telefono) Then p_WriteElementString(writer, .Telefono, "cbc:Telephone", "Telefono", "C")
                                If p_ValidaNuloVacio_Cadena(.Correo) Then p_WriteElementString(writer, .Correo, "cbc:ElectronicMail", "Correo", "C")
                                writer.WriteEndElement()
                            End If
                        End With
                    Next
                End If
                ' This closes AccountingSupplierParty.
                .WriteEndElement()
            End With

        Catch ex As Exception
            ' A failure is rethrown as a new exception whose text is "|Grupo;", then the method
            ' name, then " Motivo;", then the original message. Only the message of the original
            ' exception is carried into the new one.
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Writes cac:AccountingCustomerParty from comprobante. Address, registration and contact data
    ''' are read only from the first Receptor item; any later items are not read here.
    ''' </summary>
    Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, _
                                      ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosCliente"

        Try
            With (writer)
                .WriteStartElement("cac:AccountingCustomerParty")
                .WriteStartElement("cac:Party")
                ' PartyIdentification needs both the type and the number. If either is missing,
                ' Party starts directly with the address or the legal entity.
                If p_ValidaNuloVacio_Cadena(comprobante.TipoDocumentoIdentidad) And _
                    p_ValidaNuloVacio_Cadena(comprobante.Ruc) Then

                    .WriteStartElement("cac:PartyIdentification")
                    .WriteStartElement("cbc:ID")
                    p_WriteAtributotString(writer, comprobante.TipoDocumentoIdentidad, "schemeID", "TipoDocumentoIdentidad", "M")
                    p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento de Identidad", "M")
                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                    p_WriteValues(writer, comprobante.Ruc, "Ruc", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                'Direccion del Cliente (Receptor)
                If Not comprobante.Receptor Is Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        ' Each test requires the text to be non-empty and not Nothing. In VB a
                        ' Nothing string compares equal to "", so the <> test returns False for it
                        ' without throwing. Ruta, Segmento, Zona and Region cannot open the block
                        ' on their own: with only Zona set, no PostalAddress is written.
                        If (comprobante.Receptor(0).Ubigeo <> "" And comprobante.Receptor(0).Ubigeo IsNot Nothing) Or _
                           (comprobante.Receptor(0).Calle <> "" And comprobante.Receptor(0).Calle IsNot Nothing) Or _
                           (comprobante.Receptor(0).Urbanizacion <> "" And comprobante.Receptor(0).Urbanizacion IsNot Nothing) Or _
                           (comprobante.Receptor(0).Provincia <> "" And comprobante.Receptor(0).Provincia IsNot Nothing) Or _
                           (comprobante.Receptor(0).Departamento <> "" And comprobante.Receptor(0).Departamento IsNot Nothing) Or _
                           (comprobante.Receptor(0).Distrito <> "" And comprobante.Receptor(0).Distrito IsNot Nothing) Or _
                           (comprobante.Receptor(0).CodPais <> "" And comprobante.Receptor(0).CodPais IsNot Nothing) Then

                            .WriteStartElement("cac:PostalAddress")
                            ' Ubigeo and the other plain children are handed to
                            ' p_WriteElementString with no check here. Calle and Urbanizacion, by
                            ' contrast, are checked first and written as CDATA.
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

                            ' Country is added only when a country code is present. Unlike the
                            ' issuer's Country, it carries no list attributes.
                            If (comprobante.Receptor(0).CodPais <> "" And comprobante.Receptor(0).CodPais IsNot Nothing) Then
                                .WriteStartElement("cac:Country")
                                p_WriteElementString(writer, comprobante.Receptor(0).CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If
                    End If
                End If

                ' RegistrationName is always opened. When RazonSocial fails the check, the element
                ' is written empty.
                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                If p_ValidaNuloVacio_Cadena(comprobante.RazonSocial) Then p_WriteCData(writer, p_QuitarSaltoDeLinea(comprobante.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()

                ' Only Nothing is tested here, so an empty CodigoCliente is still handed to
                ' p_WriteElementString.
                If comprobante.CodigoCliente IsNot Nothing Then
                    p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")
                End If

                If Not comprobante.Receptor Is Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        ' CorporateRegistrationScheme is written when either Codigo or Categoria
                        ' is non-empty, and both children are then passed on.
                        If (comprobante.Receptor(0).Codigo <> "" And comprobante.Receptor(0).Codigo IsNot Nothing) Or _
                           (comprobante.Receptor(0).Categoria <> "" And comprobante.Receptor(0).Categoria IsNot Nothing) Then

                            .WriteStartElement("cac:CorporateRegistrationScheme")
                            p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If

                'Otros Involucrados

                p_Genera_DatosOtroInvolucrado(writer, comprobante.OtroInvolucrado)

                ' The ShareholderParty block written by the call above lies inside
                ' PartyLegalEntity, and this end closes PartyLegalEntity.
                .WriteEndElement()

                'Contacto del Receptor
                Dim bolEscrito As Boolean = False

                If Not comprobante.Receptor Is Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        ' bolEscrito becomes True when any of ContactoCodigo, ContactoNombre,
                        ' ContactoTelefono, ContactoFax or ContactoNota passes the check. The
                        ' negated conjunction is False only when all four of the first fields
                        ' fail. For example, with only ContactoFax set, bolEscrito is True.
                        If Not (Not p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) _
                        AndAlso Not p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) _
                        AndAlso Not p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) _
                        AndAlso Not p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax)) _
                        OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) _
                        Then
                            bolEscrito = True
                        End If

                        ' The cac:Contact inside Party holds only the receptor's telephone. The
                        ' other contact fields go to AccountingContact after Party is closed.
                        If (comprobante.Receptor(0).Telefono <> "" And comprobante.Receptor(0).Telefono IsNot Nothing) Then
                            .WriteStartElement("cac:Contact")
                            p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If
                ' This closes cac:Party, so AccountingContact below is its sibling inside
                ' AccountingCustomerParty.
                .WriteEndElement()

                'Contacto del Contador
                If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Or _
                   bolEscrito Then
                    .WriteStartElement("cac:AccountingContact")
                    ' The children keep a fixed order: ID, Name, Telephone, Telefax,
                    ' ElectronicMail, Note. The customer e-mail therefore sits between Telefax and
                    ' Note, and reordering these blocks changes the output sequence.
                    If bolEscrito Then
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
                    ' With no receptor contact data, the block holds only the e-mail. The outer
                    ' condition guarantees that the e-mail is present in that case.
                    If Not bolEscrito Then
                        If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If
                    End If
                    .WriteEndElement()
                End If
                ' This closes AccountingCustomerParty.
                .WriteEndElement()
            End With

        Catch ex As Exception
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Writes a cac:ShareholderParty block for another involved party, or nothing at all when
    ''' otroInvolucrado is Nothing. The caller invokes it while PartyLegalEntity is open.
    ''' </summary>
    Private Sub p_Genera_DatosOtroInvolucrado(ByRef writer As XmlTextWriter, _
                                              ByVal otroInvolucrado As ENOtroInvolucrado)
        _strGrupo = "p_Genera_DatosOtroInvolucrado"

        Try
            If Not otroInvolucrado Is Nothing Then
                With (writer)
                    .WriteStartElement("cac:ShareholderParty")
                    .WriteStartElement("cac:Party")
                    ' Both the type and the number are required. This ID carries only schemeID,
                    ' without the name, agency and URI attributes given to the issuer's ID.
                    If p_ValidaNuloVacio_Cadena(otroInvolucrado.TipoDocumento) And _
                   p_ValidaNuloVacio_Cadena(otroInvolucrado.NumeroDocumento) Then

                        .WriteStartElement("cac:PartyIdentification")
                        .WriteStartElement("cbc:ID")
                        p_WriteAtributotString(writer, otroInvolucrado.TipoDocumento, "schemeID", "TipoDocumentoIdentidad", "M")
                        p_WriteValues(writer, otroInvolucrado.NumeroDocumento, "Ruc", "M")
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                    .WriteStartElement("cac:PartyLegalEntity")
                    .WriteStartElement("cbc:RegistrationName")
                    ' RegistrationName is written even when RazonSocial fails the check, and it is
                    ' empty in that case.
                    If p_ValidaNuloVacio_Cadena(otroInvolucrado.RazonSocial) Then p_WriteCData(writer, p_QuitarSaltoDeLinea(otroInvolucrado.RazonSocial), "RazonSocial", "M")
                    .WriteEndElement()

                    ' These three ends close PartyLegalEntity, Party and ShareholderParty, in that
                    ' order.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With

            End If
        Catch ex As Exception
            ' The caller also catches and wraps exceptions, so a failure here reaches the outside
            ' wrapped twice, with two "|Grupo;" prefixes in its message.
            Throw (New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message))
        End Try

    End Sub
#End Region


End Class

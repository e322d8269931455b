' Serializes the issuer and customer parties of an electronic invoice as UBL elements into a
' caller-supplied XmlTextWriter. p_Genera_DatosEmisor writes cac:AccountingSupplierParty from an
' ENEmpresa plus the agent and sellers held in the ENComprobante. p_Genera_DatosCliente writes
' cac:AccountingCustomerParty from the comprobante and its first Receptor, calling
' p_Genera_DatosOtroInvolucrado to nest a cac:ShareholderParty inside the customer's legal entity.
' Each method expects the writer to sit where its party element belongs and, on success, closes
' every element it opened; optional pieces are written only when their values pass the validation
' helpers, and each method stores its name in the shared _strGrupo field so a failure can be
' rewrapped with that name.
Imports System.Xml

Partial Public Class GeneraXML_2_1

#Region "Comun..."

   ''' <summary>
   ''' Writes cac:AccountingSupplierParty holding one cac:Party followed by zero or more
   ''' cac:SellerContact siblings; Empresa supplies the party data, and Comprobante supplies only
   ''' the optional agent and seller list.
   ''' </summary>
   Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, ByVal Empresa As ENEmpresa, ByVal Comprobante As ENComprobante)
      ' Set before any writing so the Catch below can name this step; the field is shared, so
      ' whichever method assigned it last is the name that gets reported.
      _strGrupo = "p_Genera_DatosEmisor"

      Try
         With writer
            .WriteStartElement("cac:AccountingSupplierParty")

            .WriteStartElement("cac:Party")
            ' WebsiteURI is the first child of cac:Party, ahead of PartyIdentification, so moving
            ' this line changes the element order of the output.
            If p_ValidaNuloVacio_Cadena(Empresa.Web) Then p_WriteElementString(writer, Empresa.Web, "cbc:WebsiteURI", "Web", "C")

            '*** PartyIdentification :::::::::::::
            .WriteStartElement("cac:PartyIdentification")
            .WriteStartElement("cbc:ID")
            ' Attributes have to be written right after WriteStartElement and before p_WriteValues
            ' adds the RUC text, because XmlTextWriter cannot add attributes once element content
            ' has started.
            p_WriteAtributotString(writer, Empresa.CodigoTipoDocumento, "schemeID", "CodigoTipoDocumento", "M")
            p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "CodigoTipoDocumento", "M")
            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
            ' Ruc is trimmed without a Nothing check, so a missing Ruc raises a
            ' NullReferenceException that the Catch rewraps.
            p_WriteValues(writer, Empresa.Ruc.Trim, "Ruc", "C")
            .WriteEndElement()
            .WriteEndElement()

            '*** PartyName :::::::::::::
            If p_ValidaNuloVacio(Empresa.NombreComercial) Then
               .WriteStartElement("cac:PartyName")
               .WriteStartElement("cbc:Name")
               p_WriteCData(writer, Empresa.NombreComercial, "NombreComercial", "C")
               .WriteEndElement()
               .WriteEndElement()
            End If

            '*** PartyLegalEntity
            .WriteStartElement("cac:PartyLegalEntity")
            .WriteStartElement("cbc:RegistrationName")
            ' RazonSocial passes through p_QuitarSaltoDeLinea before going into CDATA and is
            ' written unconditionally, so cbc:RegistrationName always appears.
            p_WriteCData(writer, p_QuitarSaltoDeLinea(Empresa.RazonSocial), "RazonSocial", "M")
            .WriteEndElement()

            ' RegistrationAddress stays open across the following blocks and is closed further
            ' down, just before PartyLegalEntity; every conditional block in between must stay
            ' balanced, or those two trailing end calls would close the wrong elements.
            .WriteStartElement("cac:RegistrationAddress")
            .WriteStartElement("cbc:ID")
            p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
            p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
            p_WriteValues(writer, Empresa.CodDistrito, "CodDistrito", "C")
            .WriteEndElement()

            ' AddressTypeCode follows the ubigeo ID and is left out entirely when
            ' CodigoEstablecimientoSUNAT is rejected.
            If p_ValidaNuloVacio_Cadena(Empresa.CodigoEstablecimientoSUNAT) Then
               .WriteStartElement("cbc:AddressTypeCode")
               p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
               p_WriteAtributotString(writer, "Establecimientos anexos", "listName", "PE:INEI", "M")
               p_WriteValues(writer, Empresa.CodigoEstablecimientoSUNAT, "CodigoEstablecimientoSUNAT", "C")
               .WriteEndElement()
            End If


            ' The rest of the address is written only when CodPais passes the check. For example,
            ' with Provincia set but CodPais empty, no CityName, District, AddressLine or Country
            ' is written, and RegistrationAddress holds only its ID and possibly AddressTypeCode.
            If p_ValidaNuloVacio_Cadena(Empresa.CodPais) Then
               If p_ValidaNuloVacio_Cadena(Empresa.Urbanizacion) Then
                  .WriteStartElement("cbc:CitySubdivisionName")
                  p_WriteCData(writer, Empresa.Urbanizacion, "Urbanizacion", "C")
                  .WriteEndElement()
               End If

               If p_ValidaNuloVacio_Cadena(Empresa.Provincia) Then
                  .WriteStartElement("cbc:CityName")
                  p_WriteCData(writer, Empresa.Provincia, "Provincia", "C")
                  .WriteEndElement()
               End If

               If p_ValidaNuloVacio_Cadena(Empresa.Departamento) Then
                  .WriteStartElement("cbc:CountrySubentity")
                  p_WriteCData(writer, Empresa.Departamento, "Departamento", "C")
                  .WriteEndElement()
               End If
            End If

            ' The same CodPais gate is repeated for each group; if these blocks are merged, the
            ' child order Urbanizacion, Provincia, Departamento, Distrito, Calle, Country must be
            ' kept.
            If p_ValidaNuloVacio_Cadena(Empresa.CodPais) Then
               If p_ValidaNuloVacio_Cadena(Empresa.Distrito) Then
                  .WriteStartElement("cbc:District")
                  p_WriteCData(writer, Empresa.Distrito, "Distrito", "C")
                  .WriteEndElement()
               End If
            End If


            If p_ValidaNuloVacio_Cadena(Empresa.CodPais) Then
               If p_ValidaNuloVacio_Cadena(Empresa.Calle) Then
                  .WriteStartElement("cac:AddressLine")
                  .WriteStartElement("cbc:Line")
                  p_WriteCData(writer, Empresa.Calle, "Calle", "C")
                  .WriteEndElement()
                  .WriteEndElement()
               End If
            End If

            If p_ValidaNuloVacio_Cadena(Empresa.CodPais) Then

               ' Country wraps IdentificationCode, so two end calls close it; the list attributes
               ' are fixed and only the code value comes from CodPais.
               .WriteStartElement("cac:Country")
               .WriteStartElement("cbc:IdentificationCode")
               p_WriteAtributotString(writer, "ISO 3166-1", "listID", "Ubigeos", "M")
               p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "listAgencyName", "M")
               p_WriteAtributotString(writer, "Country", "listName", "listName", "M")
               p_WriteValues(writer, Empresa.CodPais, "CodPais", "C")
               .WriteEndElement()
               .WriteEndElement()
            End If

            .WriteEndElement() 'cac:RegistrationAddress
            .WriteEndElement() 'cac:PartyLegalEntity

            ' Contact is opened only if at least one of the three values passes, which avoids an
            ' empty element; each child is then checked again on its own. It lands inside
            ' cac:Party, after PartyLegalEntity.
            If p_ValidaNuloVacio_Cadena(Empresa.Telefono) OrElse p_ValidaNuloVacio_Cadena(Empresa.Fax) _
                OrElse p_ValidaNuloVacio_Cadena(Empresa.Correo) Then
               .WriteStartElement("cac:Contact")
               If p_ValidaNuloVacio_Cadena(Empresa.Telefono) Then
                  p_WriteElementString(writer, Empresa.Telefono, "cbc:Telephone", "Telefono", "C")
               End If
               If p_ValidaNuloVacio_Cadena(Empresa.Fax) Then
                  p_WriteElementString(writer, Empresa.Fax, "cbc:Telefax", "Fax", "C")
               End If
               If p_ValidaNuloVacio_Cadena(Empresa.Correo) Then
                  p_WriteElementString(writer, Empresa.Correo, "cbc:ElectronicMail", "Correo", "C")
               End If

               .WriteEndElement() 'cac:Contact
            End If


            ' The agent block needs both the document type and the number to pass; And evaluates
            ' both checks every time, which is harmless here because AgenteVenta has already been
            ' tested against Nothing.
            If Not Comprobante.AgenteVenta Is Nothing Then
               If p_ValidaNuloVacio_Cadena(Comprobante.AgenteVenta.CodigoTipoDocumento) And p_ValidaNuloVacio_Cadena(Comprobante.AgenteVenta.NumeroDocumento) Then
                  .WriteStartElement("cac:AgentParty")
                  .WriteStartElement("cac:PartyIdentification")
                  .WriteStartElement("cbc:ID")
                  If p_ValidaNuloVacio_Cadena(Comprobante.AgenteVenta.CodigoTipoDocumento) Then
                     p_WriteAtributotString(writer, Comprobante.AgenteVenta.CodigoTipoDocumento, "schemeID", "schemeID", "M")
                     p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                  End If
                  p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                  p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI", "M")
                  p_WriteValues(writer, Comprobante.AgenteVenta.NumeroDocumento, "NumeroDocumento", "M")
                  .WriteEndElement()
                  .WriteEndElement()
                  .WriteEndElement()
               End If
            End If

            ' cac:Party is closed before the sellers, so each cac:SellerContact is a direct child
            ' of AccountingSupplierParty rather than of the party.
            .WriteEndElement() 'cac:Party

            If Not Comprobante.Vendedor Is Nothing Then
               ' Each Vendedor entry yields its own SellerContact; an entry whose four fields all
               ' fail the check is skipped, and an empty list writes nothing.
               For iPos As Integer = 0 To Comprobante.Vendedor.Count - 1
                  If p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Codigo) Or _
                     p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Nombre) Or _
                     p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Telefono) Or _
                     p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Correo) Then
                     .WriteStartElement("cac:SellerContact")
                     If p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Codigo) Then
                        p_WriteElementString(writer, Comprobante.Vendedor(iPos).Codigo, "cbc:ID", "Codigo", "C")
                     End If
                     If p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Nombre) Then
                        p_WriteElementString(writer, Comprobante.Vendedor(iPos).Nombre, "cbc:Name", "Nombre", "C")
                     End If
                     If p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Telefono) Then
                        p_WriteElementString(writer, Comprobante.Vendedor(iPos).Telefono, "cbc:Telephone", "Telefono", "C")
                     End If
                     If p_ValidaNuloVacio_Cadena(Comprobante.Vendedor(iPos).Correo) Then
                        p_WriteElementString(writer, Comprobante.Vendedor(iPos).Correo, "cbc:ElectronicMail", "Correo", "C")
                     End If
                     .WriteEndElement()
                  End If
               Next
            End If

            .WriteEndElement() 'cac:AccountingSupplierParty

         End With
      Catch ex As Exception
         ' The original exception is replaced by a plain Exception whose message reads
         ' |Proc;<step> Motivo;<original message>, so the inner exception's type and stack trace
         ' are not carried along.
         Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
      End Try
   End Sub

   ''' <summary>
   ''' Writes cac:AccountingCustomerParty: a cac:Party holding identification, postal address, legal
   ''' entity and telephone contact, followed by an optional cac:AccountingContact. Only Receptor(0)
   ''' is read; any further Receptor entries are ignored.
   ''' </summary>
   Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
      _strGrupo = "p_Genera_DatosCliente"
      ' Set while the party is being written and read after cac:Party is closed, so the
      ' AccountingContact decision can be made outside the Receptor checks.
      Dim bDatosContacto As Boolean
      Try

         With writer
            .WriteStartElement("cac:AccountingCustomerParty")

            .WriteStartElement("cac:Party")

            '*** PartyIdentification :::::::::::::
            If p_ValidaNuloVacio_Cadena(comprobante.TipoDocumentoIdentidad) And p_ValidaNuloVacio_Cadena(comprobante.Ruc) Then
               .WriteStartElement("cac:PartyIdentification")
               .WriteStartElement("cbc:ID")
               p_WriteAtributotString(writer, comprobante.TipoDocumentoIdentidad, "schemeID", "schemeID", "M")
               p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
               p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
               p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI", "M")
               p_WriteValues(writer, comprobante.Ruc.Trim, "TipoDocumentoIdentidad", "C")
               .WriteEndElement()
               .WriteEndElement()
            End If

            If Not comprobante.Receptor Is Nothing Then
               ' Not Count < 1 means at least one receptor exists; only index 0 is used below.
               If Not comprobante.Receptor.Count < 1 Then
                  ' These inline tests accept any value that is neither Nothing nor an empty
                  ' string, so a string of spaces counts as present. Ruta, Segmento, Zona and
                  ' Region are not in this list, so they cannot open PostalAddress on their own.
                  If (comprobante.Receptor(0).Ubigeo IsNot Nothing AndAlso comprobante.Receptor(0).Ubigeo <> "") _
                     Or (comprobante.Receptor(0).Calle IsNot Nothing AndAlso comprobante.Receptor(0).Calle <> "") _
                     Or (comprobante.Receptor(0).Urbanizacion IsNot Nothing AndAlso comprobante.Receptor(0).Urbanizacion <> "") _
                     Or (comprobante.Receptor(0).Provincia IsNot Nothing AndAlso comprobante.Receptor(0).Provincia <> "") _
                     Or (comprobante.Receptor(0).Departamento IsNot Nothing AndAlso comprobante.Receptor(0).Departamento <> "") _
                     Or (comprobante.Receptor(0).Distrito IsNot Nothing AndAlso comprobante.Receptor(0).Distrito <> "") _
                     Or (comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "") Then
                     .WriteStartElement("cac:PostalAddress")
                     ' Ubigeo, Ruta, Segmento, Provincia, Zona, Departamento, Region and Distrito
                     ' go straight to p_WriteElementString without a local check, so their
                     ' handling when empty rests on that helper; Calle and Urbanizacion are
                     ' checked here and written as CDATA.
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
                     If comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "" Then
                        .WriteStartElement("cac:Country")
                        p_WriteElementString(writer, comprobante.Receptor(0).CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                        .WriteEndElement() 'cac:Country
                     End If
                     .WriteEndElement()
                  End If
               End If
            End If

            ' PartyLegalEntity stays open through CodigoCliente, CorporateRegistrationScheme and
            ' the shareholder call, so all of them become its children.
            .WriteStartElement("cac:PartyLegalEntity")
            .WriteStartElement("cbc:RegistrationName")
            p_WriteCData(writer, p_QuitarSaltoDeLinea(comprobante.RazonSocial), "RazonSocial", "M")
            .WriteEndElement()

            ' Only Nothing is excluded here; an empty CodigoCliente still reaches
            ' p_WriteElementString.
            If comprobante.CodigoCliente IsNot Nothing Then
               p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")
            End If

            If Not comprobante.Receptor Is Nothing Then
               If Not comprobante.Receptor.Count < 1 Then
                  ' The scheme wrapper opens if either Codigo or Categoria is present, and both
                  ' children are then handed to p_WriteElementString.
                  If (comprobante.Receptor(0).Codigo IsNot Nothing AndAlso comprobante.Receptor(0).Codigo <> "") _
                     Or (comprobante.Receptor(0).Categoria IsNot Nothing AndAlso comprobante.Receptor(0).Categoria <> "") Then
                     .WriteStartElement("cac:CorporateRegistrationScheme")
                     p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                     p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                     .WriteEndElement() 'cac:CorporateRegistrationScheme
                  End If
               End If
            End If

            ' Must stay before the PartyLegalEntity end call so that ShareholderParty is nested
            ' inside it. The call also reassigns _strGrupo, so an exception raised later in this
            ' method is reported under the shareholder step's name.
            p_Genera_DatosOtroInvolucrado(writer, comprobante.OtroInvolucrado)

            .WriteEndElement() 'cac:PartyLegalEntity

            ' The contact fields here only decide whether AccountingContact is written after the
            ' party; Telefono, by contrast, goes into a cac:Contact inside the party.
            bDatosContacto = False
            If Not comprobante.Receptor Is Nothing Then
               If Not comprobante.Receptor.Count < 1 Then
                  If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) _
                     OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) _
                     OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) _
                     OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) _
                     OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) Then
                     bDatosContacto = True
                  End If

                  If comprobante.Receptor(0).Telefono IsNot Nothing AndAlso comprobante.Receptor(0).Telefono <> "" Then
                     .WriteStartElement("cac:Contact")
                     p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                     .WriteEndElement()
                  End If
               End If
            End If

            ' Closes cac:Party; the AccountingContact below is its sibling within
            ' AccountingCustomerParty.
            .WriteEndElement()

            ' bDatosContacto can only be True when Receptor(0) exists, so the Receptor(0) reads
            ' below need no further Nothing check. Example: with no contact fields and
            ' CorreoElectronico set, only cbc:ElectronicMail is written; with ContactoNombre and
            ' the email both set, Name comes first and ElectronicMail comes after Telefax and
            ' before Note.
            If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) OrElse bDatosContacto Then
               .WriteStartElement("cac:AccountingContact")
               If bDatosContacto Then
                  If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) = True Then
                     .WriteStartElement("cbc:ID")
                     p_WriteCData(writer, comprobante.Receptor(0).ContactoCodigo, "comprobante.Receptor(0).ContactoCodigo", "M")
                     .WriteEndElement()
                  End If

                  If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) = True Then
                     .WriteStartElement("cbc:Name")
                     p_WriteCData(writer, comprobante.Receptor(0).ContactoNombre, "comprobante.Receptor(0).ContactoNombre", "M")
                     .WriteEndElement()
                  End If
                  If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) = True Then
                     .WriteStartElement("cbc:Telephone")
                     p_WriteCData(writer, comprobante.Receptor(0).ContactoTelefono, "comprobante.Receptor(0).ContactoTelefono", "M")
                     .WriteEndElement()
                  End If
                  If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) = True Then
                     .WriteStartElement("cbc:Telefax")
                     p_WriteCData(writer, comprobante.Receptor(0).ContactoFax, "comprobante.Receptor(0).ContactoFax", "M")
                     .WriteEndElement()
                  End If
                  If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) = True Then
                     .WriteStartElement("cbc:ElectronicMail")
                     p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                     .WriteEndElement()
                  End If
                  If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) = True Then
                     .WriteStartElement("cbc:Note")
                     p_WriteCData(writer, comprobante.Receptor(0).ContactoNota, "comprobante.Receptor(0).ContactoNota", "M")
                     .WriteEndElement()
                  End If
               End If

               ' Covers the case where only CorreoElectronico is present; when bDatosContacto is
               ' True, the email has already been written in its ordered slot above and is not
               ' repeated.
               If bDatosContacto = False Then
                  If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                     .WriteStartElement("cbc:ElectronicMail")
                     p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                     .WriteEndElement()
                  End If
               End If

               .WriteEndElement()
            End If

            .WriteEndElement() 'cac:AccountingCustomerParty

         End With
      Catch ex As Exception
         Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
      End Try
   End Sub

   ''' <summary>
   ''' Writes cac:ShareholderParty with a nested party for the other involved person, or writes
   ''' nothing when otroInvolucrado is Nothing; the caller invokes it while cac:PartyLegalEntity is
   ''' open.
   ''' </summary>
   Private Sub p_Genera_DatosOtroInvolucrado(ByRef writer As XmlTextWriter, ByVal otroInvolucrado As ENOtroInvolucrado)
      _strGrupo = "p_Genera_DatosOtroInvolucrado"

      Try
         If Not otroInvolucrado Is Nothing Then
            With writer
               .WriteStartElement("cac:ShareholderParty")  ' <cac:ShareholderParty>
               .WriteStartElement("cac:Party")

               ' Identification needs both the type and the number; unlike the issuer and customer
               ' IDs, only schemeID is added, with no schemeName or agency attributes.
               If p_ValidaNuloVacio_Cadena(otroInvolucrado.TipoDocumento) And p_ValidaNuloVacio_Cadena(otroInvolucrado.NumeroDocumento) Then
                  .WriteStartElement("cac:PartyIdentification")
                  .WriteStartElement("cbc:ID")
                  p_WriteAtributotString(writer, otroInvolucrado.TipoDocumento, "schemeID", "TipoDocumentoIdentidad", "M")
                  p_WriteValues(writer, otroInvolucrado.NumeroDocumento, "Ruc", "M")
                  .WriteEndElement()
                  .WriteEndElement()
               End If

               ' PartyLegalEntity and RegistrationName are always opened once a shareholder
               ' exists, so a rejected RazonSocial leaves an empty cbc:RegistrationName rather
               ' than dropping the element.
               .WriteStartElement("cac:PartyLegalEntity")
               .WriteStartElement("cbc:RegistrationName")
               If p_ValidaNuloVacio_Cadena(otroInvolucrado.RazonSocial) Then
                  'Reemplazar los saltos de linea por espacios
                  p_WriteCData(writer, p_QuitarSaltoDeLinea(otroInvolucrado.RazonSocial), "RazonSocial", "M")
               End If
               .WriteEndElement()
               .WriteEndElement()
               .WriteEndElement() 'cac:Party
               .WriteEndElement() 'cac:ShareholderParty
            End With
         End If
      Catch ex As Exception
         ' Uses the |Grupo; prefix instead of |Proc;. When raised during the customer step, the
         ' message is wrapped again there, giving |Proc;p_Genera_DatosOtroInvolucrado
         ' Motivo;|Grupo;p_Genera_DatosOtroInvolucrado Motivo;<original message>.
         Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message())
      End Try
   End Sub

#End Region


End Class

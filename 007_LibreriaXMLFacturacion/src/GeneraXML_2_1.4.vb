' Writes the delivery and transport block of the UBL document as one cac:Delivery element, skipped
' entirely when the comprobante has no sender list, no usable delivery address and no guide
' information. Inside it come, in a fixed order, an optional cac:DeliveryLocation built from the
' first usable address, one cac:Despatch per sender, and a cac:Shipment built from
' InformacionGuia. The caller supplies an XmlTextWriter already positioned where this element
' belongs. Each start element is paired with an end element, so on success the writer is left at
' the depth it had on entry. Field presence is decided by the p_ValidaNuloVacio helpers, and the
' p_Write helpers emit attributes, text and CDATA.
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports log4net
Imports System.security.cryptography
Imports System.IO.Compression

Partial Public Class GeneraXML_2_1

#Region "Metodos_Generacion"

    ''' <summary>
    ''' Appends the cac:Delivery group for one comprobante to the shared writer. comprobante itself
    ''' is read without a Nothing check, so it must be set. The writer is only written to here,
    ''' never reassigned. Nothing is written when none of the three trigger conditions below holds.
    ''' </summary>
    Private Sub p_Genera_ConsignatarioRemitente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is a class field, not a local. It is set first so that the Catch below reports
        ' this group's name, and whichever generation method runs next overwrites it.
        _strGrupo = "p_Genera_ConsignatarioRemitente"
        ' The flag is raised by any of three sources: a non-empty Remitente list, at least one
        ' delivery address with a present field, or a non-Nothing InformacionGuia. Only the flag
        ' decides whether the outer cac:Delivery is opened.
        Dim _bValidaGrupo As Boolean = False

        ' An empty Remitente list does not raise the flag. The loop further down still iterates
        ' it, but with zero entries it writes nothing.
        If (comprobante.Remitente IsNot Nothing) Then
            If (comprobante.Remitente.Count > 0) Then
                _bValidaGrupo = True
            End If
        End If

        ' This filtered list exists only to decide the flag, and the same filter is run again
        ' inside the writer block. The two Where clauses must stay identical, or the flag and the
        ' written cac:DeliveryLocation could disagree.
        Dim objDireccionEntregaBienServicio As List(Of ENDireccionEntregaBienServicio)
        If (comprobante.DireccionEntregaBienServicio IsNot Nothing) Then
            objDireccionEntregaBienServicio = New List(Of ENDireccionEntregaBienServicio)
            If comprobante.DireccionEntregaBienServicio IsNot Nothing Then
                ' An entry is kept when at least one of its seven fields passes p_ValidaNuloVacio.
                ' An entry whose fields all fail is dropped. For example, with three entries where
                ' only the second has Calle set, the result holds one entry.
                objDireccionEntregaBienServicio = (From ePar In comprobante.DireccionEntregaBienServicio
                                         Where p_ValidaNuloVacio(ePar.Calle) OrElse _
                                         p_ValidaNuloVacio(ePar.CodDistrito) OrElse _
                                         p_ValidaNuloVacio(ePar.CodPais) OrElse _
                                         p_ValidaNuloVacio(ePar.Departamento) OrElse _
                                         p_ValidaNuloVacio(ePar.Distrito) OrElse _
                                         p_ValidaNuloVacio(ePar.Provincia) OrElse _
                                         p_ValidaNuloVacio(ePar.Urbanizacion)).ToList
            End If
            ' Following that example, a count of 1 raises the flag. A list whose entries all fail
            ' leaves the count at 0 and the flag unchanged.
            If (objDireccionEntregaBienServicio.Count > 0) Then
                _bValidaGrupo = True
            End If
        End If

        ' A non-Nothing InformacionGuia is enough by itself, even when all of its fields are
        ' empty. In that case cac:Shipment is still opened and closed below, possibly with no
        ' children.
        If (comprobante.InformacionGuia IsNot Nothing) Then
            _bValidaGrupo = True
        End If
        ' Any exception raised while writing is replaced by a new Exception carrying only its
        ' message text, prefixed with the group name. Elements opened before the failure are not
        ' closed here.
        Try
            If (_bValidaGrupo) Then
                With writer

                    ' The outer element, closed at the very end of the With block. Its children
                    ' are always emitted in this order: DeliveryLocation, then Despatch entries,
                    ' then Shipment.
                    .WriteStartElement("cac:Delivery")

                    If (comprobante.DireccionEntregaBienServicio IsNot Nothing) Then
                        Dim objDireccionEntrega As List(Of ENDireccionEntregaBienServicio)
                        objDireccionEntrega = New List(Of ENDireccionEntregaBienServicio)
                        Dim bValidaGrupo As Boolean = False

                        If comprobante.DireccionEntregaBienServicio IsNot Nothing Then
                            ' The same seven-field filter as above, re-evaluated so that only
                            ' entries with some present field reach the writer.
                            objDireccionEntrega = (From ePar In comprobante.DireccionEntregaBienServicio
                                                     Where p_ValidaNuloVacio(ePar.Calle) OrElse _
                                                     p_ValidaNuloVacio(ePar.CodDistrito) OrElse _
                                                     p_ValidaNuloVacio(ePar.CodPais) OrElse _
                                                     p_ValidaNuloVacio(ePar.Departamento) OrElse _
                                                     p_ValidaNuloVacio(ePar.Distrito) OrElse _
                                                     p_ValidaNuloVacio(ePar.Provincia) OrElse _
                                                     p_ValidaNuloVacio(ePar.Urbanizacion)).ToList
                        End If
                        If (objDireccionEntrega.Count > 0) Then
                            ' UBL allows one cac:Address in cac:DeliveryLocation, so only the
                            ' first kept entry is written.
                            .WriteStartElement("cac:DeliveryLocation")

                            For Each ePar In objDireccionEntrega.Take(1)
                                .WriteStartElement("cac:Address")
                                ' XmlTextWriter accepts attributes only before an element gets
                                ' content. The scheme attributes are therefore written immediately
                                ' after WriteStartElement, and the value comes last through
                                ' p_WriteValues.
                                If p_ValidaNuloVacio_Cadena(ePar.CodDistrito) Then
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Ubigeos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteValues(writer, ePar.CodDistrito, "CodDistrito", "M")
                                    .WriteEndElement()
                                End If

                                ' The child elements of cac:Address are written in a fixed
                                ' sequence: ID, CitySubdivisionName, CityName, CountrySubentity,
                                ' District, AddressLine, Country. Each child is emitted only when
                                ' its field passes p_ValidaNuloVacio_Cadena.
                                If p_ValidaNuloVacio_Cadena(ePar.Urbanizacion) Then
                                    p_WriteElementString(writer, ePar.Urbanizacion, "cbc:CitySubdivisionName", "Urbanizacion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ePar.Provincia) Then
                                    ' Provincia is emitted under cbc:CityName.
                                    p_WriteElementString(writer, ePar.Provincia, "cbc:CityName", "Urbanizacion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ePar.Departamento) Then
                                    p_WriteElementString(writer, ePar.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                End If


                                If p_ValidaNuloVacio_Cadena(ePar.Distrito) Then
                                    p_WriteElementString(writer, ePar.Distrito, "cbc:District", "Distrito", "C")
                                End If

                                ' The street is not a direct child. It is wrapped as
                                ' cac:AddressLine/cbc:Line.
                                If p_ValidaNuloVacio_Cadena(ePar.Calle) Then
                                    .WriteStartElement("cac:AddressLine")
                                    p_WriteElementString(writer, ePar.Calle, "cbc:Line", "Calle", "C")
                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(ePar.CodPais) Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, ePar.CodPais, "cbc:IdentificationCode", "Ubigeo", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement() 'cac:Address
                            Next
                            .WriteEndElement() 'cac:DeliveryLocation
                        End If
                    End If

                    ' One cac:Despatch is opened per Remitente entry, with no condition. An entry
                    ' with every field empty still produces an empty cac:Despatch element.
                    If (comprobante.Remitente IsNot Nothing) Then
                        For i = 0 To comprobante.Remitente.Count - 1
                            .WriteStartElement("cac:Despatch")

                            ' Or evaluates all seven checks, unlike OrElse. The outcome is the
                            ' same: the address block opens when any one field is present.
                            If p_ValidaNuloVacio(comprobante.Remitente.Item(i).Ubigeo) Or _
                                p_ValidaNuloVacio(comprobante.Remitente.Item(i).Direccion) Or _
                                p_ValidaNuloVacio(comprobante.Remitente.Item(i).Urbanizacion) Or _
                                p_ValidaNuloVacio(comprobante.Remitente.Item(i).Provincia) Or _
                                p_ValidaNuloVacio(comprobante.Remitente.Item(i).Departamento) Or _
                                p_ValidaNuloVacio(comprobante.Remitente.Item(i).Distrito) Or _
                                p_ValidaNuloVacio(comprobante.Remitente.Item(i).CodigoPais) Then

                                .WriteStartElement("cac:DespatchAddress")
                                ' Once the address block is open, Ubigeo, Direccion, Provincia,
                                ' Departamento and Distrito go to p_WriteElementString without
                                ' their own presence check. Only Urbanizacion and CodigoPais are
                                ' guarded individually.
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Ubigeo, "cbc:ID", "Ubigeo", "C")
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Direccion, "cbc:StreetName", "Direccion", "C")
                                ' Urbanizacion is written as CDATA rather than escaped text.
                                ' Characters such as & and < therefore reach the output unchanged
                                ' inside the CDATA section.
                                If p_ValidaNuloVacio(comprobante.Remitente.Item(i).Urbanizacion) Then
                                    .WriteStartElement("cbc:CitySubdivisionName")
                                    p_WriteCData(writer, comprobante.Remitente.Item(i).Urbanizacion, "Urbanizacion", "C")
                                    .WriteEndElement() 'cbc:CitySubdivisionName
                                End If
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Provincia, "cbc:CityName", "Provincia", "C")
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, comprobante.Remitente.Item(i).Distrito, "cbc:District", "Distrito", "C")
                                If (p_ValidaNuloVacio(comprobante.Remitente.Item(i).CodigoPais)) Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, comprobante.Remitente.Item(i).CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement() 'cac:DespatchAddress
                            End If

                            ' The party block opens when either the name or the phone is present.
                            ' If only Telefono is set, an empty cac:DespatchParty is written
                            ' before the contact.
                            If p_ValidaNuloVacio(comprobante.Remitente.Item(i).RazonSocial) Or _
                            p_ValidaNuloVacio(comprobante.Remitente.Item(i).Telefono) Then
                                .WriteStartElement("cac:DespatchParty")
                                If p_ValidaNuloVacio(comprobante.Remitente.Item(i).RazonSocial) Then
                                    .WriteStartElement("cac:PartyLegalEntity")
                                    .WriteStartElement("cbc:RegistrationName")
                                    ' RazonSocial, like Urbanizacion, goes out as CDATA inside
                                    ' cbc:RegistrationName.
                                    p_WriteCData(writer, comprobante.Remitente.Item(i).RazonSocial, "RazonSocial", "C")
                                    .WriteEndElement()
                                    .WriteEndElement() 'cac:PartyLegalEntity
                                End If
                                .WriteEndElement() 'cac:DespatchParty
                                ' DespatchParty has already been closed by this point. cac:Contact
                                ' is therefore written as a sibling of cac:DespatchParty inside
                                ' cac:Despatch.
                                If p_ValidaNuloVacio(comprobante.Remitente.Item(i).Telefono) Then
                                    .WriteStartElement("cac:Contact")
                                    p_WriteElementString(writer, comprobante.Remitente.Item(i).Telefono, "cbc:Telephone", "Telefono", "C")
                                    .WriteEndElement() 'cac:Contact
                                End If

                            End If

                            .WriteEndElement() 'cac:Despatch
                        Next
                    End If

                    ' cac:Shipment collects all guide data. Its children come in this order: ID
                    ' and weight, ShipmentStage, a nested cac:Delivery, TransportHandlingUnit
                    ' entries, then OriginAddress.
                    If (comprobante.InformacionGuia IsNot Nothing) Then
                        .WriteStartElement("cac:Shipment")

                        ' The outer test is the union of the two inner tests. It only avoids
                        ' checking them when neither the weight nor the transfer reason is
                        ' present.
                        If (comprobante.InformacionGuia.TotalPesoBruto > 0) OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.CodigoMotivoTraslado) Then
                            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.CodigoMotivoTraslado) Then
                                .WriteStartElement("cbc:ID")
                                ' The transfer reason code goes in cbc:ID, with fixed scheme
                                ' attributes pointing to catalogue 20.
                                p_WriteAtributotString(writer, "Motivo de Traslado", "schemeName", "CodigoMoneda", "M")
                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo20", "schemeURI", "schemeURI", "M")
                                p_WriteValues(writer, comprobante.InformacionGuia.CodigoMotivoTraslado, "CodigoMotivoTraslado", "M")
                                .WriteEndElement()
                            End If

                            ' A weight of zero or below writes no cbc:GrossWeightMeasure.
                            If (comprobante.InformacionGuia.TotalPesoBruto > 0) Then
                                .WriteStartElement("cbc:GrossWeightMeasure")
                                ' unitCode comes straight from UnidadPesoBruto, with no check of
                                ' its own.
                                p_WriteAtributotString(writer, comprobante.InformacionGuia.UnidadPesoBruto, "unitCode", "CodigoMoneda", "M")
                                ' Rounds to two decimals, then formats with at least one integer
                                ' digit and exactly two decimals. For example, 0.126 becomes
                                ' "0.13" and 1250.5 becomes "1250.50". No culture is passed, so
                                ' the current culture's decimal separator is used.
                                p_WriteValues(writer, Math.Round(comprobante.InformacionGuia.TotalPesoBruto, 2).ToString("#0.00"), "TotalPesoBruto", "M")
                                .WriteEndElement()
                            End If

                        End If


                        ' ShipmentStage opens when any stage field is present, when the carrier
                        ' RUC and its document code are both present, when a carrier name or MTC
                        ' record is present, or whenever Secundarios is not Nothing, even if that
                        ' list is empty. The primary driver's document fields are not part of this
                        ' test. A driver alone therefore does not open the stage.
                        If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.FechaInicio) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) _
                           OrElse (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo)) _
                           OrElse (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC))) _
                           OrElse comprobante.InformacionGuia.Secundarios IsNot Nothing Then

                            .WriteStartElement("cac:ShipmentStage")

                            ' Vehicle fields and Secundarios are left out here because they are
                            ' written after this block, inside the same ShipmentStage.
                            If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.FechaInicio) _
                             OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) _
                             OrElse (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo)) _
                             OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) _
                             OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC)) Then
                                ' The transport mode goes in cbc:TransportModeCode, with list
                                ' attributes pointing to catalogue 18.
                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte)) Then
                                    .WriteStartElement("cbc:TransportModeCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Modalidad de Transporte", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo18", "listURI", "listURI", "M")
                                    p_WriteValues(writer, comprobante.InformacionGuia.ModalidadTransporte, "ModalidadTransporte", "M")
                                    .WriteEndElement()
                                End If

                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.FechaInicio)) Then
                                    .WriteStartElement("cac:TransitPeriod")
                                    p_WriteElementString(writer, comprobante.InformacionGuia.FechaInicio, "cbc:StartDate", "FechaInicio", "C")
                                    .WriteEndElement()
                                End If

                                ' The carrier ID needs both TransportistaRuc and
                                ' TransportistaCodigo. For example, a RUC with an empty code and a
                                ' name present yields a cac:CarrierParty holding only
                                ' cac:PartyLegalEntity.
                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo)) Or _
                                (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC)) Then
                                    .WriteStartElement("cac:CarrierParty")

                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) AndAlso _
                                    p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo) Then
                                        .WriteStartElement("cac:PartyIdentification")
                                        .WriteStartElement("cbc:ID")
                                        ' TransportistaCodigo supplies the schemeID attribute,
                                        ' meaning the identity document type from catalogue 6. The
                                        ' RUC itself becomes the element text.
                                        p_WriteAtributotString(writer, comprobante.InformacionGuia.TransportistaCodigo, "schemeID", "schemeID ", "M")
                                        p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI", "M")
                                        p_WriteValues(writer, comprobante.InformacionGuia.TransportistaRuc, "TransportistaRuc", "M")
                                        .WriteEndElement()
                                        .WriteEndElement() 'cac:PartyIdentification
                                    End If

                                    ' Either the name or the MTC record opens the legal-entity
                                    ' element. Each field is then written only when present.
                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC) Then
                                        .WriteStartElement("cac:PartyLegalEntity")
                                        If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) Then
                                            p_WriteElementString(writer, comprobante.InformacionGuia.Transportista, "cbc:RegistrationName", "Transportista", "C")
                                        End If

                                        If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.RegistroMTC) Then
                                            p_WriteElementString(writer, comprobante.InformacionGuia.RegistroMTC, "cbc:CompanyID", "RegistroMTC", "C")
                                        End If
                                        .WriteEndElement() 'cac:PartyLegalEntity
                                    End If

                                    .WriteEndElement() 'cac:CarrierParty
                                End If

                            End If

                            ' Inside cac:TransportMeans, cbc:RegistrationNationalityID is written
                            ' before cac:RoadTransport. Either vehicle field alone opens the
                            ' element.
                            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) OrElse _
                             p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) Then
                                .WriteStartElement("cac:TransportMeans")
                                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) Then
                                    p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoConstanciaInscripcion, "cbc:RegistrationNationalityID", "VehiculoPlaca", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) Then
                                    .WriteStartElement("cac:RoadTransport")
                                    p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoPlaca, "cbc:LicensePlateID", "VehiculoPlaca", "C")
                                    .WriteEndElement() 'cac:RoadTransport
                                End If
                                .WriteEndElement() 'cac:TransportMeans
                            End If

                            ' InformacionGuia is already known to be non-Nothing inside this
                            ' block.
                            If comprobante.InformacionGuia IsNot Nothing Then
                                ' The primary driver is written only when both the document type
                                ' and the number are present. Either one alone is skipped without
                                ' notice.
                                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.CodigoTipoDocumento) AndAlso _
                                    p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NumeroDocumento) Then
                                    .WriteStartElement("cac:DriverPerson")
                                    .WriteStartElement("cbc:ID")
                                    ' The document type becomes the schemeID attribute and the
                                    ' number becomes the element text, using the same catalogue 6
                                    ' attributes as the carrier.
                                    p_WriteAtributotString(writer, comprobante.InformacionGuia.CodigoTipoDocumento, "schemeID", "CodigoMoneda", "M")
                                    p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI  ", "M")
                                    p_WriteValues(writer, comprobante.InformacionGuia.NumeroDocumento, "NumeroDocumento", "C")
                                    .WriteEndElement()
                                    .WriteEndElement() 'cac:DriverPerson
                                End If
                            End If

                            ' Each secondary entry adds its own cac:DriverPerson after the primary
                            ' driver, under the same both-fields rule. The same entries also
                            ' supply plates for TransportHandlingUnit further down.
                            If comprobante.InformacionGuia.Secundarios IsNot Nothing Then
                                For Each ePar In comprobante.InformacionGuia.Secundarios
                                    If p_ValidaNuloVacio_Cadena(ePar.CodigoTipoDocumento) AndAlso _
                                        p_ValidaNuloVacio_Cadena(ePar.NumeroDocumento) Then
                                        .WriteStartElement("cac:DriverPerson")
                                        .WriteStartElement("cbc:ID")
                                        p_WriteAtributotString(writer, ePar.CodigoTipoDocumento, "schemeID", "CodigoMoneda", "M")
                                        p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI  ", "M")
                                        p_WriteValues(writer, ePar.NumeroDocumento, "NumeroDocumento", "C")
                                        .WriteEndElement()
                                        .WriteEndElement() 'cac:DriverPerson
                                    End If
                                Next
                            End If

                            .WriteEndElement() 'cac:ShipmentStage
                        End If

                        ' This is a second cac:Delivery, nested inside cac:Shipment and separate
                        ' from the outer one. It opens when SubContratacion, converted with CStr,
                        ' passes the check, or when PuntoLlegada exists with any present field.
                        If p_ValidaNuloVacio_Cadena(CStr(comprobante.InformacionGuia.SubContratacion)) OrElse _
                        (comprobante.InformacionGuia.PuntoLlegada IsNot Nothing AndAlso _
                        (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) OrElse _
                           p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) OrElse _
                           p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) OrElse _
                           p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) OrElse _
                           p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) OrElse _
                           p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) OrElse _
                           p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion))) Then
                            .WriteStartElement("cac:Delivery")

                            If comprobante.InformacionGuia.PuntoLlegada IsNot Nothing Then
                                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) OrElse _
                                   p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) OrElse _
                                   p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) OrElse _
                                   p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) OrElse _
                                   p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) OrElse _
                                   p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) OrElse _
                                   p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion) Then
                                    ' Once the arrival address opens, cbc:ID and its scheme
                                    ' attributes are always written, even when Ubigeo is empty.
                                    ' The origin address below guards its ID instead.
                                    .WriteStartElement("cac:DeliveryAddress")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Ubigeos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteValues(writer, comprobante.InformacionGuia.PuntoLlegada.Ubigeo, "Ubigeo", "C")
                                    .WriteEndElement()

                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) Then
                                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Urbanizacion, "cbc:CitySubdivisionName", "Urbanizacion", "C")
                                    End If

                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) Then
                                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Provincia, "cbc:CityName", "Provincia", "C")
                                    End If

                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) Then
                                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                    End If

                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) Then
                                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Distrito, "cbc:District", "Distrito", "C")
                                    End If

                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion) Then
                                        .WriteStartElement("cac:AddressLine")
                                        ' The arrival street is wrapped as
                                        ' cac:AddressLine/cbc:Line, as in the other addresses.
                                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Direccion, "cbc:Line", "Name", "C")
                                        .WriteEndElement()
                                    End If

                                    If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) Then
                                        .WriteStartElement("cac:Country")
                                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.CodigoPais, "cbc:IdentificationCode", "Distrito", "C")
                                        .WriteEndElement()
                                    End If
                                    .WriteEndElement() 'cac:DeliveryAddress
                                End If
                            End If

                            ' A value above zero writes cac:DeliveryParty. A value equal to "1"
                            ' gives "true" and any other positive value gives "false". For
                            ' example, 1 yields true, 2 yields false, and 0 writes no
                            ' DeliveryParty.
                            If p_ValidaNuloVacio_Cadena(CStr(comprobante.InformacionGuia.SubContratacion)) Then
                                If comprobante.InformacionGuia.SubContratacion > 0 Then
                                    .WriteStartElement("cac:DeliveryParty")
                                    Dim strIsSubcontrata As String = IIf(comprobante.InformacionGuia.SubContratacion = "1", "true", "false")
                                    p_WriteElementString(writer, strIsSubcontrata, "cbc:MarkAttentionIndicator", "SubContratacion", "C")
                                    .WriteEndElement()
                                End If
                            End If

                            .WriteEndElement() 'cac:Delivery
                        End If


                        ' One cac:TransportHandlingUnit is written per secondary entry that has a
                        ' plate. These come after the nested cac:Delivery and before
                        ' cac:OriginAddress.
                        If comprobante.InformacionGuia.Secundarios IsNot Nothing Then
                            For Each ePar In comprobante.InformacionGuia.Secundarios
                                If p_ValidaNuloVacio_Cadena(ePar.VehiculoPlaca) Then
                                    .WriteStartElement("cac:TransportHandlingUnit")
                                    .WriteStartElement("cac:TransportEquipment")
                                    p_WriteElementString(writer, ePar.VehiculoPlaca, "cbc:ID", "Telefono", "C")
                                    .WriteEndElement() 'cac:TransportEquipment
                                    .WriteEndElement() 'cac:TransportHandlingUnit
                                End If
                            Next
                        End If


                        ' PuntoPartida becomes cac:OriginAddress, the last child of cac:Shipment.
                        ' It is written only when at least one of its seven fields is present.
                        If (comprobante.InformacionGuia.PuntoPartida IsNot Nothing) Then

                            If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion)) _
                           OrElse p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then

                                .WriteStartElement("cac:OriginAddress")

                                ' Unlike the arrival address, the origin ID is written only when
                                ' Ubigeo is present.
                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo)) Then
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Ubigeos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteValues(writer, comprobante.InformacionGuia.PuntoPartida.Ubigeo, "Ubigeo", "C")
                                    .WriteEndElement()
                                End If

                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion)) Then
                                    p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Urbanizacion, "cbc:CitySubdivisionName", "Urbanizacion", "C")
                                End If

                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia)) Then
                                    p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Provincia, "cbc:CityName", "Provincia", "C")
                                End If

                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento)) Then
                                    p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                End If

                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito)) Then
                                    p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Distrito, "cbc:District", "Distrito", "C")
                                End If

                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion)) Then
                                    .WriteStartElement("cac:AddressLine")
                                    ' The origin street uses the same cac:AddressLine/cbc:Line
                                    ' wrapping as the other addresses.
                                    p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Direccion, "cbc:Line", "Name", "C")
                                    .WriteEndElement()
                                End If

                                If (p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais)) Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.CodigoPais, "cbc:IdentificationCode", "Distrito", "C")
                                    .WriteEndElement() ' cac:Country
                                End If
                                .WriteEndElement() 'cac:OriginAddress
                            End If


                        End If

                        ' Closes cac:Shipment. This happens even when none of its optional
                        ' children were written.
                        .WriteEndElement() 'cac:Shipment
                    End If

                    ' Closes the outer cac:Delivery opened at the start of the With block.
                    .WriteEndElement() 'cac:Delivery
                End With
            End If
        Catch ex As Exception
            ' The rethrown message has the form "|Proc;p_Genera_ConsignatarioRemitente Motivo;"
            ' followed by the original message. The original exception object is not attached.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub


#End Region

End Class

' Writes the UBL XML fragments of a credit-note document. Each method appends one element group to
' the XmlTextWriter it is given, at the writer's current position: discrepancy reasons with their
' descriptions, references to the documents being credited, the signature reference block, the
' issuer party with its seller contacts, and the customer party. Every WriteStartElement in a
' method is matched by a WriteEndElement, so each method leaves the writer at the depth it
' received, and the caller decides where each group lands. Optional containers are opened only
' when at least one of their fields passes a presence check, so no empty container is written.
' Each method stores its own name in the shared field _strGrupo and turns any error into a new
' Exception whose message starts with "|Grupo;".
Option Strict Off
Option Explicit On


Imports System.Xml

Imports System.Xml.XPath


Imports Libreria.XML.General
Imports Libreria.XML.Firmado.General
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates

Partial Public Class GeneraNCXML

#Region "SubTotales"

    ''' <summary>
    ''' Writes one cac:DiscrepancyResponse for each reason entry, holding its reference, code and
    ''' descriptions. A list that is Nothing or empty writes nothing.
    ''' </summary>
    Private Sub p_Genera_MotivoEmision(ByRef writer As XmlTextWriter, comprobanteMotivos As List(Of ENComprobanteMotivoDocumento))
        _strGrupo = "p_Genera_MotivoEmision"

        Try
            If Not comprobanteMotivos Is Nothing AndAlso comprobanteMotivos.Count > 0 Then
                For Each motivoDoc As ENComprobanteMotivoDocumento In comprobanteMotivos

                    With writer
                        .WriteStartElement("cac:DiscrepancyResponse")
                        ' Joins series and number with a hyphen. For example, Serie "F001" and
                        ' Numero "45" give "F001-45". Neither part is checked here.
                        p_WriteElementString(writer, motivoDoc.SerieDocRef & "-" & motivoDoc.NumeroDocRef, "cbc:ReferenceID", "SerieNumero", "M")
                        p_WriteElementString(writer, motivoDoc.CodigoMotivoEmision, "cbc:ResponseCode", "CodigoMotivoNotaCredito", "M")
                        ' The descriptions must go inside the DiscrepancyResponse that is still
                        ' open, so this call has to come before the WriteEndElement below.
                        p_Genera_MotivoEmisionSustentos(writer, motivoDoc.Sustentos)
                        .WriteEndElement()
                    End With

                Next
            End If
        Catch ex As Exception
            ' The message becomes "|Grupo;p_Genera_MotivoEmision Motivo;" followed by the original
            ' message. The original exception is not passed on as an inner exception, so its type
            ' and stack trace are not carried.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cbc:Description per entry, with the text written as CDATA through p_WriteCData.
    ''' This list is not checked for Nothing: a Nothing list makes For Each throw, and the error
    ''' comes back in the wrapped "|Grupo;" message. An empty list writes no description.
    ''' </summary>
    Private Sub p_Genera_MotivoEmisionSustentos(ByRef writer As XmlTextWriter, comprobanteSustentos As List(Of ENComprobanteMotivoDocumentoSustento))
        _strGrupo = "p_Genera_MotivoEmisionSustentos"

        Try
            For Each sustento As ENComprobanteMotivoDocumentoSustento In comprobanteSustentos

                With writer
                    .WriteStartElement("cbc:Description")
                    p_WriteCData(writer, sustento.Sustento, "Sustento", "M")
                    .WriteEndElement()
                End With

            Next
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "Cuerpo"

    ''' <summary>
    ''' Writes one cac:BillingReference wrapping a cac:InvoiceDocumentReference for each referenced
    ''' document that passes the check below. Entries that fail the check are skipped without error,
    ''' and later entries are still processed.
    ''' </summary>
    Private Sub p_Genera_ReferenciaFactura(ByRef writer As XmlTextWriter, listaNotaCreditoDocRef As List(Of ENComprobanteNotaDocRef))
        _strGrupo = "p_Genera_ReferenciaFactura"

        Try
            If Not listaNotaCreditoDocRef Is Nothing AndAlso listaNotaCreditoDocRef.Count > 0 Then
                For Each facturaDocRef As ENComprobanteNotaDocRef In listaNotaCreditoDocRef
                    With writer
                        ' Serie and Numero are checked joined without the hyphen, so both empty
                        ' fails. Either check passing writes the reference, and Or
                        ' evaluates both calls.
                        If p_ValidaNuloVacio(facturaDocRef.Serie & facturaDocRef.Numero) = True Or p_ValidaNuloVacio(facturaDocRef.TipoComprobante) = True Then
                            .WriteStartElement("cac:BillingReference")
                            .WriteStartElement("cac:InvoiceDocumentReference")
                            ' The ID always joins Serie, "-" and Numero. When only TipoComprobante
                            ' passed the check, the ID comes out as just "-".
                            p_WriteElementString(writer, facturaDocRef.Serie & "-" & facturaDocRef.Numero, "cbc:ID", "SerieNumero", "M")
                            ' The issue date is left out only when FechaDocRef is Nothing.
                            If facturaDocRef.FechaDocRef IsNot Nothing Then
                                p_WriteElementString(writer, facturaDocRef.FechaDocRef, "cbc:IssueDate", "FechaDocRef", "C")
                            End If
                            p_WriteElementString(writer, facturaDocRef.TipoComprobante, "cbc:DocumentTypeCode", "CodigoTipoDocumento", "M")
                            ' Closes InvoiceDocumentReference first, then BillingReference.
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

#End Region

#Region "Datos Firma y Emisor"

    ''' <summary>
    ''' Writes the cac:Signature block. The signature ID "IDSignKG" and the URI "signatureKG" are
    ''' fixed literals, so anything that finds the signature by these values must use the same
    ''' strings. The company Ruc is the only input.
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
                ' Closes PartyIdentification so that PartyName becomes its sibling inside
                ' SignatoryParty.
                .WriteEndElement()
                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                ' The party name is a fixed literal written as CDATA; it is not taken from input.
                .WriteCData("SUNAT")
                ' These three ends close cbc:Name, PartyName and then SignatoryParty.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                ' These three ends close ExternalReference, DigitalSignatureAttachment and then
                ' cac:Signature itself.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:AccountingSupplierParty in this order: the account IDs; cac:Party with the
    ''' optional website, trade name, postal address, the legal entity and an optional contact; and,
    ''' after Party closes, one cac:SellerContact for each qualifying seller.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, empresa As ENEmpresa, comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosEmisor"

        Try
            With writer
                .WriteStartElement("cac:AccountingSupplierParty")
                p_WriteElementString(writer, empresa.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                ' Written directly by the writer rather than through p_WriteElementString, which
                ' the Ruc above uses.
                .WriteElementString("cbc:AdditionalAccountID", empresa.CodigoTipoDocumento)

                .WriteStartElement("cac:Party")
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

                ' The address opens if any of these seven fields passes, and Or evaluates all
                ' seven checks. Inside it, Calle and Urbanizacion are written only when present.
                ' The ubigeo code, province, department, district and country code always go
                ' through p_WriteElementString, and cac:Country is always opened within the
                ' address.
                If p_ValidaNuloVacio(empresa.CodDistrito) Or p_ValidaNuloVacio(empresa.Calle) Or p_ValidaNuloVacio(empresa.Urbanizacion) _
                Or p_ValidaNuloVacio(empresa.Provincia) Or p_ValidaNuloVacio(empresa.Departamento) Or p_ValidaNuloVacio(empresa.Distrito) _
                Or p_ValidaNuloVacio(empresa.CodPais) Then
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
                    ' Closes cac:Country, then cac:PostalAddress.
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                ' The legal name goes through p_QuitarSaltoDeLinea before being written as CDATA.
                ' This element is written on every call.
                p_WriteCData(writer, p_QuitarSaltoDeLinea(empresa.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()
                If p_ValidaNuloVacio_Cadena(empresa.CodigoEstablecimientoSUNAT) Then
                    .WriteStartElement("cac:RegistrationAddress")
                    .WriteStartElement("cbc:AddressTypeCode")
                    ' XmlWriter requires an element's attributes to be written before any of its
                    ' content. Both attribute calls must therefore come before p_WriteValues,
                    ' which writes the establishment code as the element's value.
                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                    p_WriteAtributotString(writer, "Establecimientos anexos", "listName", "PE:INEI", "M")
                    p_WriteValues(writer, empresa.CodigoEstablecimientoSUNAT, "CodigoEstablecimientoSUNAT", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                ' Closes cac:PartyLegalEntity; the RegistrationAddress above stays inside it.
                .WriteEndElement()

                ' The Contact container opens when at least one of phone, fax or email is present.
                ' Each child is then written only if its own value is present, so a phone alone
                ' gives a Contact with just cbc:Telephone.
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

                ' Closes cac:Party. The seller contacts below are siblings of Party inside
                ' AccountingSupplierParty.
                .WriteEndElement()

                'Datos del comprobante vendedor
                If Not comprobante.Vendedor Is Nothing Then
                    ' Each seller with at least one of code, name, phone or email gets its own
                    ' cac:SellerContact, in list order. Sellers with none of these are skipped,
                    ' and OrElse stops at the first field that is present.
                    For i As Integer = 0 To comprobante.Vendedor.Count - 1
                        If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) = True Then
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

                ' Closes cac:AccountingSupplierParty.
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:AccountingCustomerParty. Only the first Receptor entry is read, and any further
    ''' entries are ignored. A Receptor list that is Nothing or empty drops the address, the
    ''' registration scheme and the contact data, but the account IDs and the legal name are still
    ''' written.
    ''' </summary>
    Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosCliente"

        Try
            With writer
                .WriteStartElement("cac:AccountingCustomerParty")
                p_WriteElementString(writer, comprobante.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                p_WriteElementString(writer, comprobante.TipoDocumentoIdentidad, "cbc:AdditionalAccountID", "CodigoTipoDocIdentidad", "M")

                .WriteStartElement("cac:Party")

                If Not comprobante.Receptor Is Nothing Then
                    If Not comprobante.Receptor.Count < 1 Then
                        ' Presence is tested inline here as not Nothing and not "". Ruta,
                        ' Segmento, Zona and Region are not part of this test, so they reach the
                        ' output only when one of these seven fields is also set.
                        If (comprobante.Receptor(0).Ubigeo IsNot Nothing AndAlso comprobante.Receptor(0).Ubigeo <> "") Or
                        (comprobante.Receptor(0).Calle IsNot Nothing AndAlso comprobante.Receptor(0).Calle <> "") Or
                        (comprobante.Receptor(0).Urbanizacion IsNot Nothing AndAlso comprobante.Receptor(0).Urbanizacion <> "") Or
                        (comprobante.Receptor(0).Provincia IsNot Nothing AndAlso comprobante.Receptor(0).Provincia <> "") Or
                        (comprobante.Receptor(0).Departamento IsNot Nothing AndAlso comprobante.Receptor(0).Departamento <> "") Or
                        (comprobante.Receptor(0).Distrito IsNot Nothing AndAlso comprobante.Receptor(0).Distrito <> "") Or
                        (comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "") Then

                            .WriteStartElement("cac:PostalAddress")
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

                            ' Unlike the issuer address, cac:Country is written here only when the
                            ' country code is non-empty.
                            If (comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "") Then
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
                ' CodigoCliente is skipped only when it is Nothing; an empty string still reaches
                ' p_WriteElementString.
                If comprobante.CodigoCliente IsNot Nothing Then
                    p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")
                End If
                If Not comprobante.Receptor Is Nothing Then
                    If Not comprobante.Receptor.Count < 1 Then
                        If (comprobante.Receptor(0).Codigo IsNot Nothing AndAlso comprobante.Receptor(0).Codigo <> "") Or
                        (comprobante.Receptor(0).Categoria IsNot Nothing AndAlso comprobante.Receptor(0).Categoria <> "") Then
                            ' Opens when either the code or the category is non-empty. Both values
                            ' are then passed to the helper, whichever one triggered the block.
                            .WriteStartElement("cac:CorporateRegistrationScheme")
                            p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If
                ' Closes cac:PartyLegalEntity.
                .WriteEndElement()

                ' Records whether Receptor(0) has any of the five contact fields. The flag can
                ' become True only after the list was found non-empty, so the Receptor(0) reads in
                ' the AccountingContact block below need no check of their own.
                Dim flagDatosContacto As Boolean
                flagDatosContacto = False

                If Not comprobante.Receptor Is Nothing Then
                    If Not comprobante.Receptor.Count < 1 Then
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) Then
                            flagDatosContacto = True
                        End If
                        ' The receptor's phone goes into a cac:Contact inside Party. This is
                        ' separate from the contact data written into AccountingContact after
                        ' Party closes.
                        If (comprobante.Receptor(0).Telefono IsNot Nothing AndAlso comprobante.Receptor(0).Telefono <> "") Then
                            .WriteStartElement("cac:Contact")
                            p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If

                ' Closes cac:Party; AccountingContact below is its sibling.
                .WriteEndElement()

                ' AccountingContact opens when there is an email or any contact field. With
                ' contact fields, the email sits between cbc:Telefax and cbc:Note. With an email
                ' alone, the flag is False and the branch at the bottom writes a single
                ' cbc:ElectronicMail.
                If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) OrElse flagDatosContacto = True Then
                    .WriteStartElement("cac:AccountingContact")
                    If flagDatosContacto = True Then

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

                    ' Covers the email-only case. When the flag is True the email has already been
                    ' written above, so this branch must stay exclusive or the email would appear
                    ' twice.
                    If flagDatosContacto = False Then
                        If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If
                    End If

                    .WriteEndElement()
                End If

                ' Closes cac:AccountingCustomerParty.
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

End Class

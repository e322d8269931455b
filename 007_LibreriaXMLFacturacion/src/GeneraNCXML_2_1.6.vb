' Writes the reason-for-issue, referenced-document, signature and issuer sections of a credit-note
' XML document through a forward-only XmlTextWriter, so each method's output lands wherever the
' writer currently is and the order of calls fixes the order of sections. p_Genera_MotivoEmision
' hands the description lines of each reason to p_Genera_MotivoEmisionSustentos. Every method
' stores its own name in the shared field _strGrupo before working and, on any exception, rethrows
' a new Exception whose message carries that name; since nested calls overwrite _strGrupo, the
' name reported is the last one stored. Optional values go through p_ValidaNuloVacio or
' p_ValidaNuloVacio_Cadena, and their elements are written only when these checks pass.
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Partial Public Class GeneraNCXML_2_1

    'Variables de control de errores

#Region "Codigo con Motivo Emision"

    ''' <summary>
    ''' Generación de motivo de emision de documento 
    ''' </summary>
    Private Sub p_Genera_MotivoEmision(ByRef writer As XmlTextWriter, ByVal comprobanteMotivos As List(Of ENComprobanteMotivoDocumento))
        ' Stored in the shared _strGrupo so the Catch below can name the group; the call to
        ' p_Genera_MotivoEmisionSustentos inside the loop overwrites it.
        _strGrupo = "p_Genera_MotivoEmision"

        Try
            ' A Nothing or empty list writes nothing, not even an empty DiscrepancyResponse.
            If comprobanteMotivos IsNot Nothing Then
                If comprobanteMotivos.Count > 0 Then
                    For Each reg As ENComprobanteMotivoDocumento In comprobanteMotivos
                        With writer
                            ' One DiscrepancyResponse per reason entry; it stays open until the
                            ' sustentos are written, so their Description elements end up as its
                            ' children.
                            .WriteStartElement("cac:DiscrepancyResponse")
                            ' The reference joins series and number with a hyphen, e.g.
                            ' SerieDocRef F001 and NumeroDocRef 45 give F001-45.
                            p_WriteElementString(writer, reg.SerieDocRef & "-" & reg.NumeroDocRef, "cbc:ReferenceID", "SerieNumero", "M")
                            ' ResponseCode and its three catalog attributes are written only when
                            ' the reason code passes the check; otherwise the response holds only
                            ' ReferenceID and the descriptions.
                            If p_ValidaNuloVacio_Cadena(reg.CodigoMotivoEmision) Then
                                .WriteStartElement("cbc:ResponseCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Tipo de nota de credito", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo09", "listURI", "listURI", "M")
                                ' The value comes after the attributes because an XmlTextWriter
                                ' accepts attributes only before any content of the open element.
                                p_WriteValues(writer, reg.CodigoMotivoEmision, "CodigoMotivoEmision", "M")
                                .WriteEndElement()
                            End If
                            'Sustentos'
                            p_Genera_MotivoEmisionSustentos(writer, reg.Sustentos)
                            ' Closes the DiscrepancyResponse opened at the top of this iteration.
                            .WriteEndElement()
                        End With
                    Next
                End If
            End If
        Catch ex As Exception
            ' Only the message is carried into the new Exception, so the original exception type
            ' and stack trace are lost. When the error came from the sustentos call, _strGrupo
            ' already names that method and the prefix appears twice, e.g.
            ' |Grupo;p_Genera_MotivoEmisionSustentos Motivo;|Grupo;p_Genera_MotivoEmisionSustentos
            ' Motivo;...
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Generación del grupo de sustento 
    ''' </summary>
    Private Sub p_Genera_MotivoEmisionSustentos(ByRef writer As XmlTextWriter, ByVal comprobanteSustentos As List(Of ENComprobanteMotivoDocumentoSustento))
        ' Overwrites the group name set by the caller, and the caller's name is not restored on
        ' return.
        _strGrupo = "p_Genera_MotivoEmisionSustentos"

        Try
            ' This list is not checked for Nothing: a Nothing list makes For Each throw, and the
            ' Catch rewraps that. An empty list writes nothing.
            For Each reg As ENComprobanteMotivoDocumentoSustento In comprobanteSustentos
                With writer
                    ' Each sustento becomes its own cbc:Description, written as CDATA through
                    ' p_WriteCData, in list order.
                    .WriteStartElement("cbc:Description")
                    p_WriteCData(writer, reg.Sustento, "Sustento", "M")
                    .WriteEndElement()
                End With
            Next
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Generación de documentos relacionados con la nota de credito 
    ''' </summary>
    Private Sub p_Genera_ReferenciaFactura(ByRef writer As XmlTextWriter, ByVal listaNotaCreditoDocRef As List(Of ENComprobanteNotaDocRef))
        _strGrupo = "p_Genera_ReferenciaFactura"

        Try
            ' A Nothing or empty list produces no BillingReference.
            If listaNotaCreditoDocRef IsNot Nothing Then
                If listaNotaCreditoDocRef.Count > 0 Then
                    For Each reg As ENComprobanteNotaDocRef In listaNotaCreditoDocRef
                        With writer
                            ' With Or both checks always run, and the entry is written when either
                            ' the joined series and number or the type passes. If only the type
                            ' passes, the ID is still built with the hyphen, so empty Serie and
                            ' Numero give -.
                            If p_ValidaNuloVacio(reg.Serie & reg.Numero) Or p_ValidaNuloVacio(reg.TipoComprobante) Then
                                ' Two nested elements are opened here and both are closed at the
                                ' end of this If block.
                                .WriteStartElement("cac:BillingReference")
                                .WriteStartElement("cac:InvoiceDocumentReference")
                                p_WriteElementString(writer, reg.Serie & "-" & reg.Numero, "cbc:ID", "SerieNumero", "M")
                                If p_ValidaNuloVacio(reg.FechaDocRef) Then
                                    ' CDate throws for a value it cannot convert, which ends the
                                    ' whole method through the Catch. A date equal to 0001-01-01,
                                    ' the default Date value, counts as absent, and no IssueDate
                                    ' is written.
                                    If CDate(reg.FechaDocRef).ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                        ' The original FechaDocRef is passed, not the yyyy-MM-dd
                                        ' text built for the comparison.
                                        p_WriteElementString(writer, reg.FechaDocRef, "cbc:IssueDate", "FechaDocRef", "C")
                                    End If
                                End If
                                If p_ValidaNuloVacio_Cadena(reg.TipoComprobante) Then
                                    .WriteStartElement("cbc:DocumentTypeCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Tipo de Documento", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "listURI", "M")
                                    p_WriteValues(writer, reg.TipoComprobante, "TipoComprobante", "M")
                                    .WriteEndElement()
                                End If
                                ' Closes InvoiceDocumentReference and then BillingReference, the
                                ' reverse of the order they were opened.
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

    ''' <summary>
    ''' Generación del grupo DatosFirmadoDigitalmente
    ''' </summary>
    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosReferenciaFirma"

        Try
            With writer
                ' Every value in this block except the RUC is a constant, so the ID IDSignKG, the
                ' party name SUNAT and the URI signatureKG are the same for every document.
                .WriteStartElement("cac:Signature")
                .WriteElementString("cbc:ID", "IDSignKG")
                .WriteStartElement("cac:SignatoryParty")
                .WriteStartElement("cac:PartyIdentification")
                ' The RUC is passed as stored, without the Trim applied to it in
                ' p_Genera_DatosEmisor.
                p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")
                .WriteEndElement()
                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                ' Written straight to the writer as CDATA, bypassing the p_WriteCData helper used
                ' elsewhere.
                .WriteCData("SUNAT")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                .WriteEndElement()
                .WriteEndElement()
                ' Closes DigitalSignatureAttachment and then Signature. The number of
                ' WriteEndElement calls must match the elements opened, or later output nests
                ' under the wrong parent.
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Generación del grupo DatosEmisor
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosEmisor"

        Try
            With writer
                .WriteStartElement("cac:AccountingSupplierParty")
                .WriteStartElement("cac:Party")
                'Pagina Web de la empresa
                If p_ValidaNuloVacio_Cadena(empresa.Web) Then
                    p_WriteElementString(writer, empresa.Web, "cbc:WebsiteURI", "Web", "C")
                End If
                .WriteStartElement("cac:PartyIdentification")
                .WriteStartElement("cbc:ID")
                p_WriteAtributotString(writer, empresa.CodigoTipoDocumento, "schemeID", "CodigoTipoDocumento", "M")
                p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "CodigoTipoDocumento", "M")
                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                ' Trim is called directly on Ruc, so a Nothing Ruc raises a NullReferenceException
                ' that reaches the Catch below.
                p_WriteValues(writer, empresa.Ruc.Trim, "Ruc", "C")
                .WriteEndElement()  ' /cbc:ID
                .WriteEndElement()  ' /cac:PartyIdentification
                ' This check uses p_ValidaNuloVacio, not the _Cadena variant used for the other
                ' issuer fields.
                If p_ValidaNuloVacio(empresa.NombreComercial) Then
                    .WriteStartElement("cac:PartyName")
                    .WriteStartElement("cbc:Name")
                    p_WriteCData(writer, empresa.NombreComercial, "NombreComercial", "C")
                    .WriteEndElement()  ' /cbc:Name
                    .WriteEndElement()  ' /cac:PartyName
                End If
                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                ' The legal name passes through p_QuitarSaltoDeLinea before it is written, unlike
                ' the other CDATA fields.
                p_WriteCData(writer, p_QuitarSaltoDeLinea(empresa.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()  '/cbc:RegistrationName
                .WriteStartElement("cac:RegistrationAddress")
                ' The ubigeo ID with its district code is always written, even when the address
                ' details below are skipped.
                .WriteStartElement("cbc:ID")
                p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                p_WriteValues(writer, empresa.CodDistrito, "CodDistrito", "C")
                .WriteEndElement() '/cbc.ID
                ' AddressTypeCode appears only when an establishment code passes the check.
                If p_ValidaNuloVacio_Cadena(empresa.CodigoEstablecimientoSUNAT) Then
                    .WriteStartElement("cbc:AddressTypeCode")
                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                    p_WriteAtributotString(writer, "Establecimientos anexos", "listName", "PE:INEI", "M")
                    p_WriteValues(writer, empresa.CodigoEstablecimientoSUNAT, "CodigoEstablecimientoSUNAT", "C")
                    .WriteEndElement()  '/cbc:AddressTypeCode
                End If
                ' Every address detail from here through Country depends on CodPais. With an empty
                ' country code, Urbanizacion, Provincia, Departamento, Distrito and Calle are
                ' dropped even if filled in; for example, Calle set with CodPais empty gives no
                ' AddressLine.
                If p_ValidaNuloVacio_Cadena(empresa.CodPais) Then
                    If p_ValidaNuloVacio_Cadena(empresa.Urbanizacion) Then
                        .WriteStartElement("cbc:CitySubdivisionName")
                        p_WriteCData(writer, empresa.Urbanizacion, "Urbanizacion", "C")
                        .WriteEndElement() '/cbc:CitySubdivisionName 
                    End If
                    If p_ValidaNuloVacio_Cadena(empresa.Provincia) Then
                        .WriteStartElement("cbc:CityName")
                        p_WriteCData(writer, empresa.Provincia, "Provincia", "C")
                        .WriteEndElement() '/cbc:CityName
                    End If
                    If p_ValidaNuloVacio_Cadena(empresa.Departamento) Then
                        .WriteStartElement("cbc:CountrySubentity")
                        p_WriteCData(writer, empresa.Departamento, "Departamento", "C")
                        .WriteEndElement() '/cbc:CountrySubentity
                    End If
                End If
                If p_ValidaNuloVacio_Cadena(empresa.CodPais) Then
                    If p_ValidaNuloVacio_Cadena(empresa.Distrito) Then
                        .WriteStartElement("cbc:District")
                        p_WriteCData(writer, empresa.Distrito, "Distrito", "C")
                        .WriteEndElement() '/cbc:District
                    End If
                End If
                If p_ValidaNuloVacio_Cadena(empresa.CodPais) Then
                    If p_ValidaNuloVacio_Cadena(empresa.Calle) Then
                        .WriteStartElement("cac:AddressLine")
                        .WriteStartElement("cbc:Line")
                        p_WriteCData(writer, empresa.Calle, "Calle", "C")
                        .WriteEndElement()  '/cbc:Line
                        .WriteEndElement()  '/cac:Address Line
                    End If
                End If
                ' Country is the last child of RegistrationAddress and is written only when
                ' CodPais passes the check.
                If p_ValidaNuloVacio_Cadena(empresa.CodPais) Then
                    .WriteStartElement("cac:Country")
                    .WriteStartElement("cbc:IdentificationCode")
                    p_WriteAtributotString(writer, "ISO 3166-1", "listID", "Ubigeos", "M")
                    p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "listAgencyName", "M")
                    p_WriteAtributotString(writer, "Country", "listName", "listName", "M")
                    p_WriteValues(writer, empresa.CodPais, "CodPais", "C")
                    .WriteEndElement()  '/cbc:IdentificationCode"
                    .WriteEndElement()  '/cac:Country
                End If
                ' Closes RegistrationAddress and then PartyLegalEntity.
                .WriteEndElement()  '/cac:RegistrationAddress
                .WriteEndElement()  '/cac:PartyLegalEntity
                ' OrElse guards against an empty Contact element: it is opened only when at least
                ' one of telephone, fax or email passes, and each child is checked again inside.
                If p_ValidaNuloVacio_Cadena(empresa.Telefono) OrElse p_ValidaNuloVacio_Cadena(empresa.Fax) OrElse p_ValidaNuloVacio_Cadena(empresa.Correo) Then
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
                    .WriteEndElement() '/cac:Contact 
                End If
                ' Party closes here, so any SellerContact elements become siblings of Party inside
                ' AccountingSupplierParty rather than part of it.
                .WriteEndElement()  '/cac:Party

                ' A Nothing seller list is skipped.
                If comprobante.Vendedor IsNot Nothing Then
                    For i As Integer = 0 To comprobante.Vendedor.Count - 1
                        ' Each seller entry gets its own SellerContact, and an entry whose four
                        ' fields all fail the check is skipped. Or evaluates all four checks every
                        ' time.
                        If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) Then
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
                            .WriteEndElement() '/cac:SellerContact
                        End If
                    Next
                End If
                .WriteEndElement() '/cac:AccountingSupplierParty
            End With
        Catch ex As Exception
            ' This message starts with |Proc; instead of the |Grupo; used by the other methods in
            ' this file.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

End Class

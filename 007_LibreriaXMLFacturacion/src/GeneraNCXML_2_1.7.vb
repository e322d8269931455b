' Writes the customer block of an electronic tax document into an XmlTextWriter that the caller
' already has open, as part of a partial class whose other pieces supply the helper writers and
' the _strGrupo field. The single routine reads one ENComprobante and the first entry of its
' Receptor list, then emits nested elements in a fixed order: identification, postal address,
' legal entity, phone contact, and finally an accounting contact placed after the party closes.
' Every element it opens is closed before it returns. Failures are rethrown with the routine name
' attached so callers can tell which section broke.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports Libreria.XML.Facturacion.GeneraComprobanteXML_Constants
Imports System.Xml.Schema
Partial Public Class GeneraNCXML_2_1

#Region "Generacion de XML"
    ''' <summary>
    ''' Writes everything from cac:AccountingCustomerParty down, leaving the writer at the same
    ''' depth it had on entry. Only Receptor(0) is read; any further entries in the list are
    ''' ignored.
    ''' </summary>
    Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Recorded first so the catch block can name this routine in its message.
        Me._strGrupo = "p_Genera_DatosCliente"
        Try
            With writer
                ' True when any contact detail besides the bare email must go into
                ' cac:AccountingContact; decided inside the party and used after the party closes.
                Dim blnUAdd As Boolean
                '*********************************************************************
                '* <cac:AccountingCustomerParty>
                .WriteStartElement("cac:AccountingCustomerParty")
                '* <cac:Party>
                .WriteStartElement("cac:Party")
                '* <cac:PartyIdentification>
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoDocumentoIdentidad) And ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Ruc) Then
                    ' Written only when both the document type and the Ruc pass the null/empty
                    ' check, so a customer missing either one gets no PartyIdentification at all.
                    .WriteStartElement("cac:PartyIdentification")
                    .WriteStartElement("cbc:ID")
                    p_WriteAtributotString(writer, comprobante.TipoDocumentoIdentidad, "schemeID", "schemeID", "M")
                    p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "schemeName", "M")
                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI", "M")
                    ' The Ruc is trimmed before it becomes the text of cbc:ID, after the scheme
                    ' attributes above have been written on that element.
                    p_WriteValues(writer, comprobante.Ruc.Trim(), "TipoDocumentoIdentidad", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                ' This guard keeps the Receptor(0) accesses below from running on a null or empty
                ' list.
                If Not comprobante.Receptor Is Nothing AndAlso comprobante.Receptor.Count >= 1 Then
                    ' VB compares a Nothing string as equal to "", so each `<> ""` test is already
                    ' False for Nothing and the non-short-circuit And raises no error. Ruta,
                    ' Segmento, Zona and Region are written inside the block but cannot open it
                    ' alone: a receptor with only Ruta set gets no PostalAddress.
                    If (comprobante.Receptor(0).Ubigeo <> "" And Not comprobante.Receptor(0).Ubigeo Is Nothing) Or (comprobante.Receptor(0).Calle <> "" And Not comprobante.Receptor(0).Calle Is Nothing) Or _
                        (comprobante.Receptor(0).Urbanizacion <> "" And Not comprobante.Receptor(0).Urbanizacion Is Nothing) Or (comprobante.Receptor(0).Provincia <> "" And Not comprobante.Receptor(0).Provincia Is Nothing) Or _
                        (comprobante.Receptor(0).Departamento <> "" And Not comprobante.Receptor(0).Departamento Is Nothing) Or (comprobante.Receptor(0).Distrito <> "" And Not comprobante.Receptor(0).Distrito Is Nothing) Or _
                        (comprobante.Receptor(0).CodPais <> "" And Not comprobante.Receptor(0).CodPais Is Nothing) Then
                        '* <cac:PostalAddress>
                        .WriteStartElement("cac:PostalAddress")
                        p_WriteElementString(writer, comprobante.Receptor(0).Ubigeo, "cbc:ID", "Codigo Ubigeo", "C")
                        ' Street and urbanization go through explicit CDATA wrappers, so address
                        ' text with markup characters is kept as written.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Calle) Then
                            .WriteStartElement("cbc:StreetName")
                            p_WriteCData(writer, comprobante.Receptor(0).Calle, "comprobante.Receptor(0).Calle", "C")
                            .WriteEndElement()
                        End If
                        p_WriteElementString(writer, comprobante.Receptor(0).Ruta, "cbc:AdditionalStreetName", "Ruta", "C")
                        p_WriteElementString(writer, comprobante.Receptor(0).Segmento, "cbc:BlockName", "Segmento", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Urbanizacion) Then
                            .WriteStartElement("cbc:CitySubdivisionName")
                            p_WriteCData(writer, comprobante.Receptor(0).Urbanizacion, "Urbanizacion", "C")
                            .WriteEndElement()
                        End If
                        p_WriteElementString(writer, comprobante.Receptor(0).Provincia, "cbc:CityName", "Provincia", "C")
                        p_WriteElementString(writer, comprobante.Receptor(0).Zona, "cbc:PostalZone", "Zona", "C")
                        p_WriteElementString(writer, comprobante.Receptor(0).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                        p_WriteElementString(writer, comprobante.Receptor(0).Region, "cbc:Region", "Region", "C")
                        p_WriteElementString(writer, comprobante.Receptor(0).Distrito, "cbc:District", "Distrito", "C")
                        ' The country wrapper is opened only when there is a code, so an empty
                        ' cac:Country element is never produced.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).CodPais) Then
                            .WriteStartElement("cac:Country")
                            p_WriteElementString(writer, comprobante.Receptor(0).CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                            .WriteEndElement()
                        End If
                        .WriteEndElement()
                        '* </cac:PostalAddress>
                    End If
                End If

                '* <cac:PartyLegalEntity>
                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                ' The business name is always written, even when empty, with line breaks removed
                ' first so the CDATA text stays on one line.
                p_WriteCData(writer, ModUtil.p_QuitarSaltoDeLinea(comprobante.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()

                ' Only Nothing is filtered here; an empty string still reaches the helper.
                If Not comprobante.CodigoCliente Is Nothing Then
                    p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")
                End If

                '* <cac:CorporateRegistrationScheme>
                If Not comprobante.Receptor Is Nothing AndAlso comprobante.Receptor.Count >= 1 Then
                    ' CorporateRegistrationScheme appears when either the code or the category has
                    ' content; the other field is then passed to the helper even if empty.
                    If (comprobante.Receptor(0).Codigo <> "" And Not comprobante.Receptor(0).Codigo Is Nothing) Or (comprobante.Receptor(0).Categoria <> "" And Not comprobante.Receptor(0).Categoria Is Nothing) Then
                        .WriteStartElement("cac:CorporateRegistrationScheme")
                        p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                        p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                        .WriteEndElement()
                    End If
                End If
                '* </cac:CorporateRegistrationScheme>
                .WriteEndElement()
                '* </cac:PartyLegalEntity>

                blnUAdd = False

                ' Manejar contacto con codigo
                If Not comprobante.Receptor Is Nothing AndAlso comprobante.Receptor.Count >= 1 Then
                    ' By De Morgan the negated group is True when at least one of code, name,
                    ' phone or fax passes the check; a note alone also qualifies. For example, a
                    ' receptor with only ContactoFax filled sets blnUAdd to True.
                    If Not (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) = False AndAlso _
                        ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) = False AndAlso _
                        ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) = False AndAlso _
                        ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) = False) _
                            OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) = True Then
                        blnUAdd = True
                    End If
                    ' This phone number goes in cac:Contact inside the party, separate from
                    ' ContactoTelefono, which goes in AccountingContact.
                    If (comprobante.Receptor(0).Telefono <> "" And Not comprobante.Receptor(0).Telefono Is Nothing) Then
                        .WriteStartElement("cac:Contact")
                        p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                        .WriteEndElement()
                    End If
                End If
                ' Closes cac:Party, so the AccountingContact below is its sibling under
                ' AccountingCustomerParty, not its child.
                .WriteEndElement()
                '* <cac:AccountingContact>
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) OrElse blnUAdd Then
                    .WriteStartElement("cac:AccountingContact")
                    ' blnUAdd can only become True inside the Receptor guard above, so Receptor(0)
                    ' exists whenever this branch runs.
                    If blnUAdd Then
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) Then
                            .WriteStartElement("cbc:ID")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoCodigo, "comprobante.Receptor(0).ContactoCodigo", "M")
                            .WriteEndElement()
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) Then
                            .WriteStartElement("cbc:Name")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoNombre, "comprobante.Receptor(0).ContactoNombre", "M")
                            .WriteEndElement()
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) Then
                            .WriteStartElement("cbc:Telephone")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoTelefono, "comprobante.Receptor(0).ContactoTelefono", "M")
                            .WriteEndElement()
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) Then
                            .WriteStartElement("cbc:Telefax")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoFax, "comprobante.Receptor(0).ContactoFax", "M")
                            .WriteEndElement()
                        End If
                        ' In the full contact form the email goes between fax and note, which
                        ' keeps the child order fixed as ID, Name, Telephone, Telefax,
                        ' ElectronicMail, Note.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) Then
                            .WriteStartElement("cbc:Note")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoNota, "comprobante.Receptor(0).ContactoNota", "M")
                            .WriteEndElement()
                        End If
                    End If
                    ' With no contact details, the email is the only child, so the two branches
                    ' never both write it.
                    If blnUAdd = False Then
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If
                    End If
                    .WriteEndElement()
                End If
                '* </cac:AccountingContact>
                .WriteEndElement()
                '* </cac:AccountingCustomerParty>
            End With
        Catch ex As Exception
            ' The new exception carries only the group name and the original message, in the form
            ' "|Grupo;name Motivo;message"; the original exception is not attached as
            ' InnerException.
            Throw New Exception("|Grupo;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


#End Region

End Class

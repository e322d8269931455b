' Writes three groups of a UBL-style invoice XML (cac/cbc prefixes) into a caller-supplied
' XmlTextWriter: the issuing company's party, the customer's party, and the header-level
' allowance/charge and global tax totals. Each method opens elements, fills them through the
' p_Write* helpers, and closes them in strict nested order, so every WriteStartElement must keep
' its matching WriteEndElement in the same branch. Optional groups are written only when at least
' one of their source fields passes p_ValidaNuloVacio or p_ValidaNuloVacio_Cadena. All three
' methods first store their own name in the shared field _strGrupo, and their Catch blocks put it
' into the rethrown message.
Imports System.Xml
Imports Libreria.XML.Facturacion.ModConstantes
Imports System.Xml.Serialization
Partial Public Class GeneraXML

    ''' <summary>
    ''' Builds AccountingSupplierParty from empresa: RUC and document-type code first, then a Party
    ''' holding optional web, trade name and address, the always-present legal entity and an
    ''' optional contact, and finally one SellerContact per usable seller in comprobante.Vendedor,
    ''' placed after Party closes.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, _
                                  ByVal empresa As ENEmpresa, _
                                  ByVal comprobante As ENComprobante)

        ' _strGrupo is shared by every generator, so it holds the name of whichever method was
        ' entered last; setting it first makes a failure anywhere below report this method.
        _strGrupo = "p_Genera_DatosEmisor"

        Try

            With writer

                'DATOS GENERALES 
                .WriteStartElement("cac:AccountingSupplierParty")
                p_WriteElementString(writer, empresa.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                ' Written directly rather than through p_WriteElementString, so this element is
                ' emitted with no presence check on CodigoTipoDocumento.
                .WriteElementString("cbc:AdditionalAccountID", empresa.CodigoTipoDocumento)

                ' Party stays open until the WriteEndElement before the seller loop, so the
                ' address, legal entity and Contact written below all nest inside it.
                .WriteStartElement("cac:Party")

                'DATOS GENERALES *

                'Web
                If p_ValidaNuloVacio_Cadena(empresa.Web) Then
                    ' Web is tested with p_ValidaNuloVacio_Cadena while the trade name below uses
                    ' p_ValidaNuloVacio; the two checks are different helpers.
                    p_WriteElementString(writer, empresa.Web, "cbc:WebsiteURI", "Web", "C")
                End If
                'NombreComercial
                If p_ValidaNuloVacio(empresa.NombreComercial) Then
                    ' Two levels are opened here (PartyName, then Name), and the two
                    ' WriteEndElement calls after the CDATA close them in reverse order.
                    .WriteStartElement("cac:PartyName")
                    .WriteStartElement("cbc:Name")
                    p_WriteCData(writer, empresa.NombreComercial, "NombreComercial", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                'DATOS GENERALES *


                'DIRECCION FISCAL *
                'Nombre de elementos grupo 1
                If p_ValidaNuloVacio(empresa.CodDistrito) Or _
                    p_ValidaNuloVacio(empresa.Calle) Or _
                    p_ValidaNuloVacio(empresa.Urbanizacion) Or _
                    p_ValidaNuloVacio(empresa.Provincia) Or _
                    p_ValidaNuloVacio(empresa.Departamento) Or _
                     p_ValidaNuloVacio(empresa.Distrito) Or _
                    p_ValidaNuloVacio(empresa.CodPais) Then

                    ' PostalAddress is opened when any one of the seven fields in the condition
                    ' passes p_ValidaNuloVacio; Or evaluates every operand. Once open, Ubigeo,
                    ' Provincia, Departamento and Distrito go to p_WriteElementString with no
                    ' guard of their own, while street and urbanization are checked again before
                    ' writing.
                    .WriteStartElement("cac:PostalAddress")

                    'Ubigeo *
                    p_WriteElementString(writer, empresa.CodDistrito, "cbc:ID", "CodigoUbigeo", "C")
                    If p_ValidaNuloVacio_Cadena(empresa.Calle) Then

                        ' StreetName is opened and closed here so its text can go in through
                        ' p_WriteCData between the two calls.
                        .WriteStartElement("cbc:StreetName")
                        p_WriteCData(writer, empresa.Calle, "Calle", "C")
                        .WriteEndElement()

                    End If

                    'Urbanizacion *
                    If p_ValidaNuloVacio_Cadena(empresa.Urbanizacion) Then

                        .WriteStartElement("cbc:CitySubdivisionName")
                        p_WriteCData(writer, empresa.Urbanizacion, "Urbanizacion", "C")
                        .WriteEndElement()

                    End If

                    'Provincia *
                    p_WriteElementString(writer, empresa.Provincia, "cbc:CityName", "Provincia", "C")

                    'Departamento *
                    p_WriteElementString(writer, empresa.Departamento, "cbc:CountrySubentity", "Departamento", "C")

                    'Distrito *
                    p_WriteElementString(writer, empresa.Distrito, "cbc:District", "Distrito", "C")

                    ' Country is opened whenever the address is written, even when only, say,
                    ' Calle is filled; its content then depends on what p_WriteElementString does
                    ' with an empty CodPais.
                    .WriteStartElement("cac:Country")

                    'Pais
                    p_WriteElementString(writer, empresa.CodPais, "cbc:IdentificationCode", "CodigoPais", "C")

                    ' Closes Country, then the next WriteEndElement closes PostalAddress.
                    .WriteEndElement()

                    .WriteEndElement()

                End If

                'DIRECCION FISCAL *


                'TIPO DOCUMENTO, *
                .WriteStartElement("cac:PartyLegalEntity")
                ' RegistrationName is always written; the company name first goes through
                ' p_QuitarSaltoDeLinea and is then passed to p_WriteCData with "M".
                .WriteStartElement("cbc:RegistrationName")
                p_WriteCData(writer, p_QuitarSaltoDeLinea(empresa.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()
                'ESTABLECIMIENTO, *
                If p_ValidaNuloVacio_Cadena(empresa.CodigoEstablecimientoSUNAT) Then

                    ' RegistrationAddress is nested inside PartyLegalEntity and appears only when
                    ' CodigoEstablecimientoSUNAT passes the check; the commented sample further
                    ' down shows the intended AddressTypeCode shape.
                    .WriteStartElement("cac:RegistrationAddress")

                    .WriteStartElement("cbc:AddressTypeCode")
                    ' Both attributes must be written before p_WriteValues adds the text, because
                    ' XmlTextWriter cannot add attributes to an element after its content has
                    ' started.
                    Call p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                    Call p_WriteAtributotString(writer, "Establecimientos anexos", "listName", "PE:INEI", "M")
                    Call p_WriteValues(writer, empresa.CodigoEstablecimientoSUNAT, "CodigoEstablecimientoSUNAT", "C")
                    .WriteEndElement()

                    ' Closes RegistrationAddress; the following WriteEndElement closes
                    ' PartyLegalEntity.
                    .WriteEndElement()

                End If
                .WriteEndElement()


                '<cbc:AddressTypeCode listAgencyName="PE:SUNAT" listName="Establecimientos anexos">0001</cbc:AddressTypeCode>


                'DATOS CONTACTO
                'Si existe algun dato
                If p_ValidaNuloVacio_Cadena(empresa.Telefono) Or _
                   p_ValidaNuloVacio_Cadena(empresa.Fax) Or _
                   p_ValidaNuloVacio_Cadena(empresa.Correo) Then

                    ' Contact is opened only if at least one of phone, fax or email passes the
                    ' check, and each field is tested again so only the filled ones become
                    ' children.
                    .WriteStartElement("cac:Contact")

                    'Telefono
                    If p_ValidaNuloVacio_Cadena(empresa.Telefono) Then

                        p_WriteElementString(writer, empresa.Telefono, "cbc:Telephone", "Telefono", "C")

                    End If

                    'Fax
                    If p_ValidaNuloVacio_Cadena(empresa.Fax) Then

                        p_WriteElementString(writer, empresa.Fax, "cbc:Telefax", "Fax", "C")

                    End If

                    'Correo
                    If p_ValidaNuloVacio_Cadena(empresa.Correo) Then

                        p_WriteElementString(writer, empresa.Correo, "cbc:ElectronicMail", "Correo", "C")

                    End If

                    .WriteEndElement()

                End If

                ' Closes Party, so the SellerContact elements written next become siblings of
                ' Party inside AccountingSupplierParty.
                .WriteEndElement()


                'DATOS VENDEDOR


                ''DATOS VENDEDOR POR LA SUNAT NO REGISTRAR *

                If comprobante.Vendedor IsNot Nothing Then

                    ' Walks the sellers by index from 0 to Count - 1; an empty list runs zero
                    ' times, and each seller with at least one of code, name, phone or email gets
                    ' its own SellerContact with only the filled fields.
                    For i As Integer = 0 To comprobante.Vendedor.Count - 1

                        If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) Or _
                            p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) Or _
                            p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) Or _
                            p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) Then


                            .WriteStartElement("cac:SellerContact")

                            'DATOS GENERALES 
                            'ID, Codigo
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Codigo, "cbc:ID", "Codigo", "C")
                            End If

                            'Nombre
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) Then
                                p_WriteElementString(writer, comprobante.Vendedor(i).Nombre, "cbc:Name", "Nombre", "C")
                            End If

                            'Telefono
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) Then

                                p_WriteElementString(writer, comprobante.Vendedor(i).Telefono, "cbc:Telephone", "Telefono", "C")

                            End If


                            'Correo
                            If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) Then

                                p_WriteElementString(writer, comprobante.Vendedor(i).Correo, "cbc:ElectronicMail", "Correo", "C")

                            End If

                            .WriteEndElement()

                        End If

                    Next
                End If

                ' Closes AccountingSupplierParty, the last element this method opened.
                .WriteEndElement()

            End With

        Catch ex As Exception
            ' Only the message text of the caught exception is carried into the new one, prefixed
            ' with "|Proc;" and the method name; elements opened before the failure remain open in
            ' the writer.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Builds AccountingCustomerParty from comprobante: RUC and identity-document code, a Party
    ''' with optional address, legal entity and Contact taken from Receptor(0) only, and after Party
    ''' closes an optional AccountingContact. Any Receptor entries after the first are ignored.
    ''' </summary>
    Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, _
                                    ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_DatosCliente"

        Try

            With writer

                'DATOS GENERALES 
                .WriteStartElement("cac:AccountingCustomerParty")

                'RUC *
                p_WriteElementString(writer, comprobante.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")

                'TIPO DE DOCUMENTO DE IDENTIDAD *
                p_WriteElementString(writer, comprobante.TipoDocumentoIdentidad, "cbc:AdditionalAccountID", "CodigoTipoDocIdentidad", "M")

                ' Party stays open until after the optional Contact below; the AccountingContact
                ' group is written outside it.
                .WriteStartElement("cac:Party")

                'DOMICILIO FISCAL 
                'Nombre de elementos grupo 1
                If comprobante.Receptor IsNot Nothing Then
                    ' The Nothing and Count checks guard every Receptor(0) access in the address
                    ' block; a missing or empty list skips the address entirely.
                    If comprobante.Receptor.Count >= 1 Then
                        ' Only these seven fields decide whether PostalAddress is written; Ruta,
                        ' Segmento, Zona and Region are written inside it but never open it, so a
                        ' receptor with only Ruta filled gets no address.
                        If (comprobante.Receptor(0).Ubigeo IsNot Nothing AndAlso comprobante.Receptor(0).Ubigeo <> "") Or
                                (comprobante.Receptor(0).Calle IsNot Nothing AndAlso comprobante.Receptor(0).Calle <> "") Or
                                (comprobante.Receptor(0).Urbanizacion IsNot Nothing AndAlso comprobante.Receptor(0).Urbanizacion <> "") Or
                                (comprobante.Receptor(0).Provincia IsNot Nothing AndAlso comprobante.Receptor(0).Provincia <> "") Or
                                (comprobante.Receptor(0).Departamento IsNot Nothing AndAlso comprobante.Receptor(0).Departamento <> "") Or
                                (comprobante.Receptor(0).Distrito IsNot Nothing AndAlso comprobante.Receptor(0).Distrito <> "") Or
                                (comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "") Then

                            .WriteStartElement("cac:PostalAddress")

                            'Ubigeo *
                            p_WriteElementString(writer, comprobante.Receptor(0).Ubigeo, "cbc:ID", "Codigo Ubigeo", "C")

                            'Calle
                            If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Calle) Then

                                .WriteStartElement("cbc:StreetName")
                                p_WriteCData(writer, comprobante.Receptor(0).Calle, "comprobante.Receptor(0).Calle", "C")
                                .WriteEndElement()

                            End If

                            'Ruta
                            p_WriteElementString(writer, comprobante.Receptor(0).Ruta, "cbc:AdditionalStreetName", "Ruta", "C")

                            'Segmento
                            p_WriteElementString(writer, comprobante.Receptor(0).Segmento, "cbc:BlockName", "Segmento", "C")

                            'Urbanizacion
                            If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Urbanizacion) Then

                                .WriteStartElement("cbc:CitySubdivisionName")
                                p_WriteCData(writer, comprobante.Receptor(0).Urbanizacion, "Urbanizacion", "C")
                                .WriteEndElement()

                            End If

                            'Provincia *
                            p_WriteElementString(writer, comprobante.Receptor(0).Provincia, "cbc:CityName", "Provincia", "C")

                            'Zona
                            p_WriteElementString(writer, comprobante.Receptor(0).Zona, "cbc:PostalZone", "Zona", "C")

                            'Departamento *
                            p_WriteElementString(writer, comprobante.Receptor(0).Departamento, "cbc:CountrySubentity", "Departamento", "C")

                            'Region
                            p_WriteElementString(writer, comprobante.Receptor(0).Region, "cbc:Region", "Region", "C")

                            'Distrito
                            p_WriteElementString(writer, comprobante.Receptor(0).Distrito, "cbc:District", "Distrito", "C")

                            'Pais
                            If comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "" Then

                                ' Unlike the supplier address, Country is written here only when
                                ' CodPais is non-empty.
                                .WriteStartElement("cac:Country")
                                p_WriteElementString(writer, comprobante.Receptor(0).CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                .WriteEndElement()

                            End If

                            ' Closes PostalAddress.
                            .WriteEndElement()

                        End If

                    End If
                End If

                ' TIPO DE DOCUMENTO DE IDENTIDAD
                .WriteStartElement("cac:PartyLegalEntity")
                ' RegistrationName is always written, with line breaks handled by
                ' p_QuitarSaltoDeLinea before p_WriteCData.
                .WriteStartElement("cbc:RegistrationName")
                p_WriteCData(writer, p_QuitarSaltoDeLinea(comprobante.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()
                ' CodigoCliente is only checked against Nothing, so an empty string still reaches
                ' p_WriteElementString.
                If comprobante.CodigoCliente IsNot Nothing Then
                    p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")

                End If


                If comprobante.Receptor IsNot Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        If (comprobante.Receptor(0).Codigo IsNot Nothing AndAlso comprobante.Receptor(0).Codigo <> "") Or
                                (comprobante.Receptor(0).Categoria IsNot Nothing AndAlso comprobante.Receptor(0).Categoria <> "") Then


                            ' CorporateRegistrationScheme appears when Codigo or Categoria is
                            ' non-empty; both are then handed to p_WriteElementString even if one
                            ' of them is empty.
                            .WriteStartElement("cac:CorporateRegistrationScheme")
                            p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                            p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If

                ' Closes PartyLegalEntity.
                .WriteEndElement()

                'DATOS_CONTACTO CLIENTE
                'Existe alguno de los datos?
                Dim existeContacto As Boolean = False

                If comprobante.Receptor IsNot Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        ' The expression is true when any of ContactoCodigo, ContactoNombre,
                        ' ContactoTelefono or ContactoFax passes the check (the Not of "all four
                        ' fail"), or when ContactoNota passes. Example: only ContactoNota filled
                        ' gives Not(True) = False, then OrElse True, so existeContacto is True.
                        ' The flag is computed here but only used after Party is closed.
                        If Not (p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) <> True AndAlso _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) <> True AndAlso _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) <> True AndAlso _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) <> True) OrElse _
                           p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) = True Then
                            existeContacto = True
                        End If

                        ' This Contact inside Party uses Receptor(0).Telefono, a different field
                        ' from ContactoTelefono, which goes into AccountingContact below.
                        If comprobante.Receptor(0).Telefono IsNot Nothing AndAlso comprobante.Receptor(0).Telefono <> "" Then

                            .WriteStartElement("cac:Contact")
                            p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                            .WriteEndElement()

                        End If

                    End If
                End If
                ' Closes Party; AccountingContact is written after it as a direct child of
                ' AccountingCustomerParty.
                .WriteEndElement()

                'Correo Electrónico *
                If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) = True OrElse existeContacto = True Then

                    .WriteStartElement("cac:AccountingContact")

                    'Codigo de contacto
                    If existeContacto = True Then
                        'Codigo de contacto
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) Then

                            .WriteStartElement("cbc:ID")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoCodigo, "comprobante.Receptor(0).ContactoCodigo", "M")
                            .WriteEndElement()

                        End If

                        'Nombre de contacto
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) Then

                            .WriteStartElement("cbc:Name")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoNombre, "comprobante.Receptor(0).ContactoNombre", "M")
                            .WriteEndElement()

                        End If

                        'Telefono de contacto
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) Then

                            .WriteStartElement("cbc:Telephone")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoTelefono, "comprobante.Receptor(0).ContactoTelefono", "M")
                            .WriteEndElement()

                        End If

                        'Fax de contacto
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) Then

                            .WriteStartElement("cbc:Telefax")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoFax, "comprobante.Receptor(0).ContactoFax", "M")
                            .WriteEndElement()

                        End If

                        'Correo electronico
                        If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then

                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()

                        End If

                        'Nota de contacto
                        If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) Then
                            'Nota
                            .WriteStartElement("cbc:Note")
                            p_WriteCData(writer, comprobante.Receptor(0).ContactoNota, "comprobante.Receptor(0).ContactoNota", "M")
                            .WriteEndElement()
                        End If

                    End If

                    'Correo Electronico
                    If existeContacto = False Then
                        If p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then

                            .WriteStartElement("cbc:ElectronicMail")
                            p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()

                        End If

                    End If

                    ' Closes AccountingContact; the next WriteEndElement closes
                    ' AccountingCustomerParty.
                    .WriteEndElement()


                End If

                .WriteEndElement()


            End With

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the header totals in a fixed order: one AllowanceCharge per usable entry of
    ''' DescuentoCargoCabecera, then whatever p_Genera_TipoCambio writes, then one TaxTotal per
    ''' qualifying entry of listaImpuestoGlobales. Moving these steps changes the element sequence
    ''' in the output document.
    ''' </summary>
    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, ByVal listaImpuestoGlobales As List(Of ENComprobanteImpuestos), ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_ImpuestoGlobales"

        Try
            If comprobante.DescuentoCargoCabecera IsNot Nothing Then

                For Each descuentoCargoCabecera As ENDescuentoCargoCabecera In comprobante.DescuentoCargoCabecera
                    With writer
                        ' An allowance/charge entry is skipped unless at least one of
                        ' IdComprobante, Monto or Indicador passes p_ValidaNuloVacio.
                        If p_ValidaNuloVacio(descuentoCargoCabecera.IdComprobante) Or p_ValidaNuloVacio(descuentoCargoCabecera.Monto) Or p_ValidaNuloVacio(descuentoCargoCabecera.Indicador) Then
                            .WriteStartElement("cac:AllowanceCharge")

                            .WriteStartElement("cbc:ChargeIndicator")
                            ' Only Indicador = 1 yields "true"; every other value, such as 0 or 2,
                            ' yields "false".
                            If descuentoCargoCabecera.Indicador = 1 Then
                                p_WriteValues(writer, "true", "IndicadorDescuentoCargoCabecera", "M")
                            Else
                                p_WriteValues(writer, "false", "IndicadorDescuentoCargoCabecera", "M")
                            End If
                            .WriteEndElement()

                            If p_ValidaNuloVacio_Cadena(descuentoCargoCabecera.Descripcion) Then

                                .WriteStartElement("cbc:AllowanceChargeReason")
                                p_WriteValues(writer, descuentoCargoCabecera.Descripcion, "MotivoDescuentoCargoCabecera", "C")
                                .WriteEndElement()

                            End If

                            ' currencyID comes from comprobante.Moneda and is written before the
                            ' value. The amount is rounded with Math.Round (midpoints to even by
                            ' default) and formatted "#0.00", so 5 becomes "5.00" and 0.5 becomes
                            ' "0.50".
                            .WriteStartElement("cbc:Amount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoCabecera", "M")
                            p_WriteValues(writer, Math.Round(descuentoCargoCabecera.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoCabecera", "M")
                            .WriteEndElement()


                            .WriteEndElement()
                        End If
                    End With
                Next

            End If

            ' Called unconditionally, between the allowance/charge loop and the tax loop.
            p_Genera_TipoCambio(writer, comprobante)

            If listaImpuestoGlobales IsNot Nothing Then

                For Each impuestoGlobal As ENComprobanteImpuestos In listaImpuestoGlobales
                    With writer
                        ' The five presence flags and the two p_ValidaMontos results are computed
                        ' up front for each tax entry and decide below whether it is written.
                        Dim ExisteImporteExplicito As Boolean = p_ValidaNuloVacio(impuestoGlobal.ImporteExplicito)
                        Dim ExisteImporteTributo As Boolean = p_ValidaNuloVacio(impuestoGlobal.ImporteTributo)
                        Dim ExisteCodigoTributo As Boolean = p_ValidaNuloVacio(impuestoGlobal.CodigoTributo)
                        Dim ExisteDescripcion As Boolean = p_ValidaNuloVacio(impuestoGlobal.DesTributo)
                        Dim ExisteCodigoUN As Boolean = p_ValidaNuloVacio(impuestoGlobal.CodigoUN)
                        Dim validacion As Boolean = p_ValidaMontos(impuestoGlobal.ImporteExplicito)
                        Dim validacion1 As Boolean = p_ValidaMontos(impuestoGlobal.ImporteTributo)

                        ' In VB the = comparison binds tighter than And, so this reads as all
                        ' three of CodigoTributo, DesTributo and CodigoUN being present; an entry
                        ' missing any of them is skipped.
                        If ExisteCodigoTributo And ExisteDescripcion And ExisteCodigoUN = True Then
                            'Imprime grupod e Impuesto Global sino es IGV
                            If impuestoGlobal.DesTributo.ToString.Equals("IGV") <> True And validacion = True And ExisteImporteExplicito = True And validacion1 = True And ExisteImporteTributo = True Then
                                ' The outer TaxAmount carries ImporteTributo and the TaxSubtotal's
                                ' TaxAmount carries ImporteExplicito, each rounded to two
                                ' decimals.
                                .WriteStartElement("cac:TaxTotal")

                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(impuestoGlobal.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                                .WriteEndElement()

                                .WriteStartElement("cac:TaxSubtotal")
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(impuestoGlobal.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                                .WriteEndElement()

                                ' Percent is written only for a value above zero; zero or negative
                                ' percentages leave it out.
                                If impuestoGlobal.Porcentaje > 0 Then
                                    p_WriteElementString(writer, impuestoGlobal.Porcentaje, "cbc:Percent", "Porcentaje", "C")
                                End If

                                ' TaxCategory wraps TaxScheme; the two WriteEndElement calls after
                                ' the three scheme fields close them in reverse order.
                                .WriteStartElement("cac:TaxCategory")
                                .WriteStartElement("cac:TaxScheme")
                                p_WriteElementString(writer, impuestoGlobal.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                                p_WriteElementString(writer, impuestoGlobal.DesTributo, "cbc:Name", "Descripcion", "M")
                                p_WriteElementString(writer, impuestoGlobal.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                .WriteEndElement()
                                .WriteEndElement()

                                .WriteEndElement() 'End TaxSubTotal

                                .WriteEndElement() 'End TaxTotal
                            Else
                                If impuestoGlobal.DesTributo.ToString.Equals("IGV") = True And ExisteImporteExplicito = True And ExisteImporteTributo = True Then

                                    ' Writes the same structure as the non-IGV branch above; a
                                    ' change to one branch must be repeated in the other to keep
                                    ' both outputs alike.
                                    .WriteStartElement("cac:TaxTotal")

                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(impuestoGlobal.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                                    .WriteEndElement()

                                    .WriteStartElement("cac:TaxSubtotal")
                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(impuestoGlobal.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                                    .WriteEndElement()

                                    If impuestoGlobal.Porcentaje > 0 Then
                                        p_WriteElementString(writer, impuestoGlobal.Porcentaje, "cbc:Percent", "Porcentaje", "C")
                                    End If

                                    .WriteStartElement("cac:TaxCategory")
                                    .WriteStartElement("cac:TaxScheme")
                                    p_WriteElementString(writer, impuestoGlobal.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                                    p_WriteElementString(writer, impuestoGlobal.DesTributo, "cbc:Name", "Descripcion", "M")
                                    p_WriteElementString(writer, impuestoGlobal.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                    .WriteEndElement()
                                    .WriteEndElement()

                                    .WriteEndElement() 'End TaxSubTotal

                                    .WriteEndElement() 'End TaxTotal
                                End If
                            End If
                        End If
                    End With

                Next
            End If

        Catch ex As Exception
            ' As in the other generators, the caught exception's message is rewrapped with
            ' _strGrupo, which at this point names this method unless p_Genera_TipoCambio
            ' overwrote it.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

End Class

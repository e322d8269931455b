' Writes the customer-party, tax-total and requested-monetary-total sections of a UBL XML document
' through a shared XmlTextWriter, as members of the partial class GeneraNDXML_2_1. Each method
' opens and closes its own elements, so the caller must invoke them at the point in the document
' where those sections belong. Values go out through ModUtil helpers, which receive the value, the
' element or attribute name, a label and an M or C flag. Each method stores its name in the shared
' _strGrupo field before working, and any exception is rethrown with that name in front of the
' message.
Imports System.Xml
Imports Libreria.ENFacturacionElectronica

Partial Public Class GeneraNDXML_2_1

    '£Global

    Private Sub p_Genera_DatosCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Builds cac:AccountingCustomerParty from the comprobante and only its first Receptor
        ' entry. Inside cac:Party it writes identification, postal address, legal entity and a
        ' telephone contact. It then closes Party and writes cac:AccountingContact beside it.
        _strGrupo = "p_Genera_DatosCliente"
        Try
            With writer

                .WriteStartElement("cac:AccountingCustomerParty")
                .WriteStartElement("cac:Party")

                ' Both the document type and the number must pass the helper check. And evaluates
                ' both calls, and if either one fails no PartyIdentification is written at all.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoDocumentoIdentidad) And ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Ruc) Then
                    .WriteStartElement("cac:PartyIdentification")
                    .WriteStartElement("cbc:ID")
                    ' The four attributes have to be written before p_WriteValues adds the text,
                    ' because XmlTextWriter accepts attributes only while the start tag is still
                    ' open.
                    ModUtil.p_WriteAtributotString(writer, comprobante.TipoDocumentoIdentidad, "schemeID", "TipoDocumentoIdentidad", "M")
                    ModUtil.p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento de Identidad", "M")
                    ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                    ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "M")
                    ModUtil.p_WriteValues(writer, comprobante.Ruc, "Ruc", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                'Fin ID Receptor

                '**INICIO DIRECCION DEL CLIENTE**
                If Not comprobante.Receptor Is Nothing Then
                    ' Receptor(0) is indexed below, so an empty list must skip the whole address
                    ' block.
                    If comprobante.Receptor.Count >= 1 Then
                        ' Only these seven fields open PostalAddress. Ruta, Segmento, Zona and
                        ' Region are written only when one of them is present, so a receptor with
                        ' nothing but Ruta set produces no PostalAddress.
                        If (comprobante.Receptor(0).Ubigeo IsNot Nothing AndAlso comprobante.Receptor(0).Ubigeo <> "") Or (comprobante.Receptor(0).Calle IsNot Nothing AndAlso comprobante.Receptor(0).Calle <> "") Or (comprobante.Receptor(0).Urbanizacion IsNot Nothing AndAlso comprobante.Receptor(0).Urbanizacion <> "") Or (comprobante.Receptor(0).Provincia IsNot Nothing AndAlso comprobante.Receptor(0).Provincia <> "") Or (comprobante.Receptor(0).Departamento IsNot Nothing AndAlso comprobante.Receptor(0).Departamento <> "") Or (comprobante.Receptor(0).Distrito IsNot Nothing AndAlso comprobante.Receptor(0).Distrito <> "") Or (comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "") Then
                            .WriteStartElement("cac:PostalAddress")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Ubigeo, "cbc:ID", "Codigo Ubigeo", "C")
                            ' The street name goes out as CDATA inside its own element, and only
                            ' when the helper accepts the value.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Calle) Then
                                .WriteStartElement("cbc:StreetName")
                                ModUtil.p_WriteCData(writer, comprobante.Receptor(0).Calle, "comprobante.Receptor(0).Calle", "C")
                                .WriteEndElement()
                            End If
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Ruta, "cbc:AdditionalStreetName", "Ruta", "C")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Segmento, "cbc:BlockName", "Segmento", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Urbanizacion) Then
                                .WriteStartElement("cbc:CitySubdivisionName")
                                ModUtil.p_WriteCData(writer, comprobante.Receptor(0).Urbanizacion, "Urbanizacion", "C")
                                .WriteEndElement()
                            End If
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Provincia, "cbc:CityName", "Provincia", "C")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Zona, "cbc:PostalZone", "Zona", "C")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Departamento, "cbc:CountrySubentity", "Departamento", "C")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Region, "cbc:Region", "Region", "C")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Distrito, "cbc:District", "Distrito", "C")
                            ' The cac:Country wrapper is opened only for a non-empty CodPais, so
                            ' no empty Country element is produced.
                            If (comprobante.Receptor(0).CodPais IsNot Nothing AndAlso comprobante.Receptor(0).CodPais <> "") Then
                                .WriteStartElement("cac:Country")
                                ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                .WriteEndElement()
                            End If
                            ' Closes PostalAddress. PartyLegalEntity that follows is still inside
                            ' cac:Party.
                            .WriteEndElement()
                        End If
                    End If

                End If
                '**FIN DIRECCON **

                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                ' Line breaks are removed from RazonSocial before it is wrapped in CDATA, so the
                ' registration name stays on one line.
                ModUtil.p_WriteCData(writer, ModUtil.p_QuitarSaltoDeLinea(comprobante.RazonSocial), "RazonSocial", "M")
                .WriteEndElement()
                'Requerido para Transportistas
                If Not comprobante.CodigoCliente Is Nothing Then
                    ModUtil.p_WriteElementString(writer, comprobante.CodigoCliente, "cbc:CompanyID", "CodigoCliente", "C")
                End If

                '**INICIO PARA TAG codigo de ESTABLESIMIENTO CLIENTE(Opcional,Requerido en tag de Comercio Exterior:Compradores)**
                If Not comprobante.Receptor Is Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        If (comprobante.Receptor(0).Codigo IsNot Nothing AndAlso comprobante.Receptor(0).Codigo <> "") Or (comprobante.Receptor(0).Categoria IsNot Nothing AndAlso comprobante.Receptor(0).Categoria <> "") Then
                            ' CorporateRegistrationScheme is written while PartyLegalEntity is
                            ' still open, so it becomes a child of it. Either Codigo or Categoria
                            ' being non-empty is enough to open it.
                            .WriteStartElement("cac:CorporateRegistrationScheme")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Codigo, "cbc:ID", "Codigo", "C")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Categoria, "cbc:Name", "Categoria", "C")
                            .WriteEndElement()
                        End If
                    End If
                End If
                '***FIN TAG codigo de ESTABLESIMIENTO CLIENTE***

                .WriteEndElement() 'PartyLegalEntity

                '**INICIO DE TAG DE CONTACTO***
                Dim flagContact As Boolean = False
                If Not comprobante.Receptor Is Nothing Then
                    If comprobante.Receptor.Count >= 1 Then
                        ' By De Morgan, Not(Not a AndAlso Not b AndAlso Not c AndAlso Not d) is a
                        ' OrElse b OrElse c OrElse d. So flagContact becomes True when any of
                        ' ContactoCodigo, ContactoNombre, ContactoTelefono, ContactoFax or
                        ' ContactoNota passes the helper check.
                        If Not (Not (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo)) _
                            AndAlso Not (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre)) _
                            AndAlso Not (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono)) _
                            AndAlso Not (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax))) OrElse
                            (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota)) Then

                            flagContact = True

                        End If

                        ' Telefono is separate from ContactoTelefono. This one goes into
                        ' cac:Contact inside Party, while the Contacto fields go to
                        ' AccountingContact after Party closes.
                        If comprobante.Receptor(0).Telefono IsNot Nothing AndAlso comprobante.Receptor(0).Telefono <> "" Then
                            .WriteStartElement("cac:Contact")
                            ModUtil.p_WriteElementString(writer, comprobante.Receptor(0).Telefono, "cbc:Telephone", "Telefono", "C")
                            .WriteEndElement() 'Contact
                        End If
                    End If

                End If

                ' Party has to close here so that AccountingContact comes out as its sibling under
                ' AccountingCustomerParty rather than as its child.
                .WriteEndElement() 'Party

                ' With only CorreoElectronico set and no contact fields, bolAccountingPerson is
                ' True and flagContact is False. The result is an AccountingContact holding just
                ' cbc:ElectronicMail.
                Dim bolAccountingPerson As Boolean = ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) OrElse flagContact

                If bolAccountingPerson = True Then
                    .WriteStartElement("cac:AccountingContact")

                    If flagContact = True Then
                        ' Indexing Receptor(0) here is guarded, because flagContact can only be
                        ' True after Receptor was found non-null with at least one entry.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoCodigo) Then

                            .WriteStartElement("cbc:ID")
                            ModUtil.p_WriteCData(writer, comprobante.Receptor(0).ContactoCodigo, "comprobante.Receptor(0).ContactoCodigo", "M")
                            .WriteEndElement()
                        End If

                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNombre) Then

                            .WriteStartElement("cbc:Name")
                            ModUtil.p_WriteCData(writer, comprobante.Receptor(0).ContactoNombre, "comprobante.Receptor(0).ContactoNombre", "M")
                            .WriteEndElement()
                        End If

                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoTelefono) Then

                            .WriteStartElement("cbc:Telephone")
                            ModUtil.p_WriteCData(writer, comprobante.Receptor(0).ContactoTelefono, "comprobante.Receptor(0).ContactoTelefono", "M")
                            .WriteEndElement()
                        End If

                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoFax) Then

                            .WriteStartElement("cbc:Telefax")
                            ModUtil.p_WriteCData(writer, comprobante.Receptor(0).ContactoFax, "comprobante.Receptor(0).ContactoFax", "M")
                            .WriteEndElement()
                        End If

                        ' In the contact branch the e-mail sits between Telefax and Note, so it
                        ' has to be written at this point and not earlier.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then

                            .WriteStartElement("cbc:ElectronicMail")
                            ModUtil.p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If

                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).ContactoNota) Then

                            .WriteStartElement("cbc:Note")
                            ModUtil.p_WriteCData(writer, comprobante.Receptor(0).ContactoNota, "comprobante.Receptor(0).ContactoNota", "M")
                            .WriteEndElement()
                        End If
                    End If

                    ' The e-mail is written in exactly one of the two branches, so it never
                    ' appears twice in AccountingContact.
                    If Not flagContact Then
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoElectronico) Then
                            .WriteStartElement("cbc:ElectronicMail")
                            ModUtil.p_WriteCData(writer, comprobante.CorreoElectronico, "CorreoElectronico", "M")
                            .WriteEndElement()
                        End If
                    End If

                    .WriteEndElement()
                End If
                '***FIN TAG DE CONTACTO ***

                .WriteEndElement() 'AccountingCustomerParty
            End With

        Catch ex As Exception
            ' Only the message is carried over, in the form "|Grupo;p_Genera_DatosCliente
            ' Motivo;<original message>". _strGrupo is read at catch time, so it names whichever
            ' method last set it.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to p_Genera_TipoCambio and rewraps any exception with the group prefix. The prefix
    ''' depends on _strGrupo at catch time, so it may name the callee if that method sets the field.
    ''' </summary>
    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, _
                                          ByVal listaImpuestoGlobales As List(Of ENComprobanteImpuestos), _
                                          ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ImpuestoGlobales"
        Try

            p_Genera_TipoCambio(writer, comprobante)

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    'TOTALES
    Private Sub p_Genera_Totales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Writes cac:TaxTotal with its overall amount and one subtotal per present category. It
        ' then writes cac:RequestedMonetaryTotal with the charge, rounding and payable amounts.
        _strGrupo = "p_Genera_Totales"
        ' The ProcesaFactura instance is used only to format TotalImpuesto.
        Dim proceso As New ProcesaFactura
        Try
            With writer

                .WriteStartElement("cac:TaxTotal")

                .WriteStartElement("cbc:TaxAmount")
                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                ' TotalImpuesto is converted with CDec before formatting. A value that CDec cannot
                ' convert throws and is rewrapped by the catch below.
                ModUtil.p_WriteValues(writer, proceso.f_transformar_decimales(CDec(comprobante.TotalImpuesto)), "TotalImpuesto", "M")
                .WriteEndElement() ' Cierra Monto Impuesto

                'desagregando totales
                If Not comprobante.MontosTotales.Gravado Is Nothing Then
                    If Not comprobante.MontosTotales.Gravado.GravadoIGV Is Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoIGV
                            ' Subtotals always appear in the fixed order IGV, ISC, OTROS, IVAP,
                            ' GRA, EXP, EXO, INA, whatever order the data has. Only IGV, ISC and
                            ' IVAP pass True with their Porcentaje, and the rest pass False and 0.
                            p_Genera_SubTotal(writer, "1000", "IGV", "VAT", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", True, .Porcentaje, "C")
                        End With
                    End If
                    If Not comprobante.MontosTotales.Gravado.GravadoISC Is Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoISC
                            p_Genera_SubTotal(writer, "2000", "ISC", "EXC", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", True, .Porcentaje, "C")
                        End With
                    End If
                    If Not comprobante.MontosTotales.Gravado.GravadoOTROS Is Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoOTROS
                            ' OTROS is the only category whose tax amount is passed with the C
                            ' flag rather than M.
                            p_Genera_SubTotal(writer, "9999", "OTROS", "OTH", comprobante.Moneda, .ValorImpuesto, "C", .Base, "M", False, 0, "C")
                        End With
                    End If
                    If Not comprobante.MontosTotales.Gravado.GravadoIVAP Is Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoIVAP
                            p_Genera_SubTotal(writer, "1016", "IVAP", "VAT", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", True, .Porcentaje, "C")
                        End With
                    End If
                End If

                If Not comprobante.MontosTotales.Gratuito Is Nothing Then
                    If Not comprobante.MontosTotales.Gratuito.GratuitoImpuesto Is Nothing Then
                        With comprobante.MontosTotales.Gratuito.GratuitoImpuesto
                            p_Genera_SubTotal(writer, "9996", "GRA", "FRE", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", False, 0, "C")
                        End With
                    End If
                End If
                If Not comprobante.MontosTotales.Exportacion Is Nothing Then
                    With comprobante.MontosTotales.Exportacion
                        ' Export, exonerated and unaffected totals carry no tax. They pass 0.0 as
                        ' the tax amount and the category Total as the base.
                        p_Genera_SubTotal(writer, "9995", "EXP", "FRE", comprobante.Moneda, 0.0, "M", .Total, "M", False, 0, "C")
                    End With
                End If
                If Not comprobante.MontosTotales.Exonerado Is Nothing Then
                    With comprobante.MontosTotales.Exonerado
                        p_Genera_SubTotal(writer, "9997", "EXO", "VAT", comprobante.Moneda, 0.0, "M", .Total, "M", False, 0, "C")
                    End With
                End If
                If Not comprobante.MontosTotales.Inafecto Is Nothing Then
                    With comprobante.MontosTotales.Inafecto
                        p_Genera_SubTotal(writer, "9998", "INA", "FRE", comprobante.Moneda, 0.0, "M", .Total, "M", False, 0, "C")
                    End With
                End If

                ' Closes TaxTotal. The monetary total that follows is a separate sibling element.
                .WriteEndElement() 'cierre TaxTotal 

                .WriteStartElement("cac:RequestedMonetaryTotal")

                ' Add cbc:ChargeTotalAmount
                ' Documentacion UBL:
                ' Monto total de otros cargos que tienen otros cargos que son AFECTOS al impuesto sobre las ventas
                ' (según corresponda) Demasía por la diferencia entre el precio de los artículos con descuento y la 
                ' cantidad vendida
                If comprobante.CargoNoAfecto > 0 Then
                    .WriteStartElement("cbc:ChargeTotalAmount")

                    ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ModUtil.p_WriteValues(writer, Math.Round(comprobante.CargoNoAfecto, 2).ToString("#0.00"), "CargoNoAfecto", "C")

                    .WriteEndElement()
                End If

                If Not comprobante.redondeo Is Nothing Then
                    ' Only the first entry with a positive MontoRedondeo is written, and Exit For
                    ' stops the loop there. Given amounts 0, -0.02, 0.03 and 0.05, only 0.03 is
                    ' emitted, and zero or negative entries never appear.
                    For Each redondeo As ENRedondeo In comprobante.redondeo
                        If redondeo.MontoRedondeo > 0 Then
                            .WriteStartElement("cbc:PayableRoundingAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            .WriteValue(Math.Round(redondeo.MontoRedondeo, 2).ToString("#0.00"))
                            .WriteEndElement()
                            Exit For
                        End If
                    Next
                End If

                ' PayableAmount is written after the charge and rounding amounts, following the
                ' UBL monetary-total sequence, and only when the helper accepts ImporteTotal.
                If ModUtil.p_ValidaNuloVacio(comprobante.ImporteTotal) Then

                    .WriteStartElement("cbc:PayableAmount")

                    ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ModUtil.p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, 2).ToString("#0.00"), "Total", "M")

                    .WriteEndElement() 'cbc:PayableAmount

                End If

                ' Closes cac:RequestedMonetaryTotal. The writer is left after it for the caller's
                ' next section.
                .WriteEndElement()

            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

' Writes the line items of a UBL 2.1 credit note into an XmlTextWriter supplied by the caller.
' p_Genera_Detalles walks the list of ENComprobanteDetalle and writes one cac:CreditNoteLine for
' each entry, always in the same order: ID and note, credited quantity, line amount, pricing
' reference, taxes through p_Genera_ImpuestoDetalles, the optional item block, then price and
' discount. Each WriteStartElement is matched by a WriteEndElement, so the writer is back at its
' starting depth after every line. Single values go through the p_Write* helpers, which take the
' value, an element or attribute name, a field label and the obligatorio/condicional flag. Every
' amount uses the currency of the parent ENComprobante, and any failure is rethrown with the group
' name held in _strGrupo.
Imports System.Xml
Imports Libreria.XML.Facturacion.ModUtil
Partial Public Class GeneraNCXML_2_1

    'Prefijos de los elementos UBL y tipo de mensaje (obligatorio/condicional) del detalle
    Private Const _cac As String = "cac:"
    ''' <summary>
    ''' Each prefix is joined to a local name before it reaches the writer. For example, _cac &amp;
    ''' "CreditNoteLine" gives "cac:CreditNoteLine", and the writer receives that combined string as
    ''' the element name.
    ''' </summary>
    Private Const _cbc As String = "cbc:"
    Private Const campoObligatorio As String = ConstantesOperaciones.TipoMensaje.obligatorio
    Private Const campoCondicional As String = ConstantesOperaciones.TipoMensaje.condicional

    ''' <summary>
    ''' Writes one cac:CreditNoteLine for each entry of comprobanteDetalles, and reads nothing from
    ''' comprobante except Moneda. writer is passed ByRef but is only written through and never
    ''' reassigned. An empty list writes nothing. A Nothing list makes the For Each throw, which
    ''' reaches the Catch below.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter,
                                  ByVal comprobanteDetalles As List(Of ENComprobanteDetalle),
                                  ByVal comprobante As ENComprobante)
        ' _strGrupo is a class field, not a local. The Catch reads it only when it builds the
        ' exception, so the message carries whatever value was assigned to it last.
        _strGrupo = "p_Genera_Detalles"
        Dim procesaFact As New ProcesaFactura()
        Try

            ' Two ProcesaFactura instances share the formatting work. procesaFact handles Cantidad
            ' and ValorVentaUnitario, and procesaFactuar handles ValorVentaUnitarioIncIgv and
            ' DescuentoIncIgv.
            Dim procesaFactuar As New ProcesaFactura()
            With writer
                For Each detalle As ENComprobanteDetalle In comprobanteDetalles
                    ' A Nothing entry ends the whole loop rather than being skipped. No entries
                    ' after it produce a CreditNoteLine, while lines already written stay in the
                    ' writer.
                    If detalle Is Nothing Then
                        Exit For
                    End If
                    'Detalle del Comprobante
                    .WriteStartElement(_cac & "CreditNoteLine")

                    ' ID is always passed as obligatorio from Item. Note is passed as condicional
                    ' from Nota, so the helper receives both kinds of field in the same sequence.
                    p_WriteElementString(writer, detalle.Item, _cbc & "ID", "Item", campoObligatorio)
                    p_WriteElementString(writer, detalle.Nota, _cbc & "Note", "Nota", campoCondicional)

                    ' CreditedQuantity takes its unitCode from UnidadComercial plus two fixed
                    ' attributes naming the UN/ECE Rec 20 list and its agency. Its text is
                    ' whatever f_transformar_decimales returns for Cantidad. The attribute calls
                    ' must stay ahead of p_WriteValues, because an XmlWriter cannot add an
                    ' attribute once element content has been written.
                    .WriteStartElement(_cbc & "CreditedQuantity")
                    p_WriteAtributotString(writer, detalle.UnidadComercial, "unitCode", "CodigoUnidad", campoObligatorio)
                    p_WriteAtributotString(writer, "UN/ECE rec 20", "unitCodeListID", "unitCodeListID", campoObligatorio)
                    p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "unitCodeListAgencyName", "unitCodeListAgencyName", campoObligatorio)
                    p_WriteValues(writer, procesaFact.f_transformar_decimales(detalle.Cantidad), "Cantidad", campoObligatorio)
                    .WriteEndElement()
                    ' LineExtensionAmount is written only when p_ValidaNuloVacio returns True for
                    ' Total. Otherwise the line goes straight from CreditedQuantity to the pricing
                    ' reference.
                    If p_ValidaNuloVacio(detalle.Total) Then
                        .WriteStartElement(_cbc & "LineExtensionAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", campoObligatorio)
                        ' Total is rounded to two places and then shown with exactly two decimals
                        ' and at least one integer digit. For example, 1234.5 becomes "1234.50"
                        ' and 0.456 becomes "0.46". The currencyID comes from the parent
                        ' comprobante, not from the line.
                        p_WriteValues(writer, Math.Round(detalle.Total, 2).ToString("#0.00"), "Total", campoObligatorio)
                        .WriteEndElement()
                    End If
                    ' The pricing reference is considered when either the price including IGV or
                    ' the price type code passes p_ValidaNuloVacio. Or evaluates both checks every
                    ' time.
                    If p_ValidaNuloVacio(detalle.ValorVentaUnitarioIncIgv) Or p_ValidaNuloVacio(detalle.CodigoTipoPrecio) Then
                        ' A negative ValorVentaUnitarioIncIgv suppresses the whole
                        ' PricingReference block, so neither PriceAmount nor PriceTypeCode appears
                        ' for that line. Zero does not suppress it.
                        If Not detalle.ValorVentaUnitarioIncIgv < 0 Then
                            .WriteStartElement(_cac & "PricingReference")
                            .WriteStartElement(_cac & "AlternativeConditionPrice")
                            ' Inside the reference, PriceAmount depends only on
                            ' ValorVentaUnitarioIncIgv. A line that qualified only through
                            ' CodigoTipoPrecio therefore gets an AlternativeConditionPrice holding
                            ' nothing but PriceTypeCode.
                            If p_ValidaNuloVacio(detalle.ValorVentaUnitarioIncIgv) Then
                                .WriteStartElement(_cbc & "PriceAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", campoCondicional)
                                p_WriteValues(writer, procesaFactuar.f_transformar_decimales(detalle.ValorVentaUnitarioIncIgv), "PrecioIgv", campoCondicional)
                                .WriteEndElement()
                            End If
                            'Obtiene 01 Valor unitario / 02 Precio de venta unitario 
                            .WriteStartElement(_cbc & "PriceTypeCode")
                            ' PriceTypeCode is written whenever the block is open, even when only
                            ' the price qualified, in which case CodigoTipoPrecio is passed as it
                            ' is. Its three attributes are fixed and point at SUNAT catalogue 16.
                            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                            p_WriteAtributotString(writer, "Tipo de Precio", "listName", "listName", campoObligatorio)
                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo16", "listURI", "listName", campoObligatorio)
                            p_WriteValues(writer, detalle.CodigoTipoPrecio, "CodigoTipoPrecio", campoObligatorio)
                            ' These three ends close PriceTypeCode, then
                            ' AlternativeConditionPrice, then PricingReference. All three must
                            ' stay inside the negative-price guard so they match the starts above.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If

                    ' The line's taxes go to p_Genera_ImpuestoDetalles along with the parent
                    ' comprobante and ImpuestoTotal. This places the tax elements after the
                    ' pricing reference and before cac:Item in the output.
                    p_Genera_ImpuestoDetalles(writer, detalle.ComprobanteDetalleImpuestos, comprobante, detalle.ImpuestoTotal)

                    ' cac:Item opens only when Descripcion passes p_ValidaNuloVacio or Codigo
                    ' passes p_ValidaNuloVacio_Cadena. If neither passes, everything nested below
                    ' is omitted even when those fields hold data: extra descriptions, additional
                    ' information, brand, model, identifications, classification and mortgage
                    ' properties.
                    If p_ValidaNuloVacio(detalle.Descripcion) Or p_ValidaNuloVacio_Cadena(detalle.Codigo) Then
                        .WriteStartElement(_cac & "Item")
                        ' The main description is checked again with the string check. Item can
                        ' therefore be open with no Description at all when only Codigo qualified.
                        ' The text is trimmed and written through p_WriteCData.
                        If p_ValidaNuloVacio_Cadena(detalle.Descripcion) Then
                            .WriteStartElement(_cbc & "Description")
                            p_WriteCData(writer, detalle.Descripcion.Trim().ToString(), "Descripcion", campoObligatorio)
                            .WriteEndElement()
                        End If
                        ' MultiDescripcion adds one more cbc:Description for each entry that
                        ' passes the string check, after the main description and in list order.
                        ' Each entry is trimmed first. A Nothing or empty list adds none.
                        If Not detalle.MultiDescripcion Is Nothing Then
                            If detalle.MultiDescripcion.Count > 0 Then
                                For Each dato In detalle.MultiDescripcion
                                    If p_ValidaNuloVacio_Cadena(dato) Then
                                        .WriteStartElement(_cbc & "Description")
                                        p_WriteCData(writer, dato.Trim(), "Descripcion", campoCondicional)
                                        .WriteEndElement()
                                    End If
                                Next
                            End If
                        End If


                        ' AdditionalInformation, BrandName and ModelName follow in that order.
                        ' Each element is written only when its string passes
                        ' p_ValidaNuloVacio_Cadena. Unlike the descriptions, these values reach
                        ' p_WriteCData without Trim.
                        If p_ValidaNuloVacio_Cadena(detalle.InformacionAdicional) Then
                            .WriteStartElement(_cbc & "AdditionalInformation")
                            p_WriteCData(writer, detalle.InformacionAdicional, "InformacionAdicional", campoCondicional)
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(detalle.Marca) Then
                            .WriteStartElement(_cbc & "BrandName")
                            p_WriteCData(writer, detalle.Marca, "Marca", campoCondicional)
                            .WriteEndElement()
                        End If
                        If p_ValidaNuloVacio_Cadena(detalle.Modelo) Then
                            .WriteStartElement(_cbc & "ModelName")
                            p_WriteCData(writer, detalle.Modelo, "Modelo", campoCondicional)
                            .WriteEndElement()
                        End If
                        ' Codigo is wrapped in cac:SellersItemIdentification as its cbc:ID,
                        ' written with p_WriteElementStringNulo instead of p_WriteElementString.
                        If p_ValidaNuloVacio_Cadena(detalle.Codigo) Then
                            .WriteStartElement(_cac & "SellersItemIdentification")
                            p_WriteElementStringNulo(writer, detalle.Codigo, _cbc & "ID", "Codigo", campoCondicional)
                            .WriteEndElement()
                        End If
                        ' StandardItemIdentification opens only when there is a GS1 product code.
                        ' Exactly one of the two branches inside writes its ID, and EstructuraGTIN
                        ' decides which. With a structure, the ID carries it as the schemeID
                        ' attribute. Without one, a plain cbc:ID holds CodigoProductoGS1. The
                        ' repeated CodigoProductoGS1 check in both branches always holds at this
                        ' point.
                        If p_ValidaNuloVacio_Cadena(detalle.CodigoProductoGS1) Then
                            .WriteStartElement(_cac & "StandardItemIdentification")
                            If p_ValidaNuloVacio_Cadena(detalle.EstructuraGTIN) AndAlso p_ValidaNuloVacio_Cadena(detalle.CodigoProductoGS1) Then
                                .WriteStartElement(_cbc & "ID")
                                p_WriteAtributotString(writer, detalle.EstructuraGTIN, "schemeID", "schemeID", campoObligatorio)
                                p_WriteValues(writer, detalle.CodigoProductoGS1, "CodigoProductoGS1", campoObligatorio)
                                .WriteEndElement()
                            End If

                            If Not p_ValidaNuloVacio_Cadena(detalle.EstructuraGTIN) AndAlso p_ValidaNuloVacio_Cadena(detalle.CodigoProductoGS1) Then
                                p_WriteElementString(writer, detalle.CodigoProductoGS1, _cbc & "ID", "CodigoProductoGS1", campoCondicional)
                            End If
                            .WriteEndElement()

                        End If

                        'Agregado 2.1
                        If p_ValidaNuloVacio_Cadena(detalle.CodigoProductoSunat) Then
                            ' CommodityClassification is written for CodigoProductoSunat, with
                            ' fixed listID, listAgencyName and listName attributes naming the
                            ' UNSPSC list. Both nested elements are closed together right after
                            ' the value.
                            .WriteStartElement(_cac & "CommodityClassification")
                            .WriteStartElement(_cbc & "ItemClassificationCode")
                            p_WriteAtributotString(writer, "UNSPSC", "listID", "listID", campoObligatorio)
                            p_WriteAtributotString(writer, "GS1 US", "listAgencyName", "listAgencyName", campoObligatorio)
                            p_WriteAtributotString(writer, "Item Classification", "listName", "listName", campoObligatorio)
                            p_WriteValues(writer, detalle.CodigoProductoSunat, "CodigoProductoSunat", campoObligatorio)
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        ' Each field of GastosHipotecario that passes the string check adds its
                        ' own cac:AdditionalItemProperty with the same shape. That shape is a
                        ' cbc:Name with fixed text, a cbc:NameCode tagged with SUNAT catalogue 55
                        ' holding a fixed code, and a cbc:Value holding the field. Codes run in
                        ' output order from 7001 for CodigoTipoPrestamo to 7011 for Departamento.
                        ' When GastosHipotecario is Nothing, no property is written.
                        If Not detalle.GastosHipotecario Is Nothing Then
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.CodigoTipoPrestamo) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Tipo de préstamo", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                ' The fixed code is the NameCode text and is written after its
                                ' three attributes. The label argument passed with it is the code
                                ' itself.
                                p_WriteValues(writer, "7001", "7001", campoObligatorio)
                                .WriteEndElement()
                                ' The Value is written only after NameCode has been closed, so it
                                ' is a sibling of Name and NameCode inside the property, not a
                                ' child of NameCode.
                                p_WriteElementString(writer, detalle.GastosHipotecario.CodigoTipoPrestamo, _cbc & "Value", "Placa", campoCondicional)
                                .WriteEndElement()

                            End If

                            ' Code 7002 carries CodigoIndicador. Like every property here, it
                            ' appears only when its own field passes the check, independently of
                            ' the others.
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.CodigoIndicador) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Indicador de Primera Vivienda", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7002", "7002", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.CodigoIndicador, _cbc & "Value", "Placa", campoCondicional)
                                .WriteEndElement()

                            End If

                            ' Code 7003 carries NumeroPartidaRegistral. The label passed with the
                            ' Value differs from the Name text, but both refer to the same field.
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.NumeroPartidaRegistral) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Partida Registral", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7003", "7003", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.NumeroPartidaRegistral, _cbc & "Value", "NumeroPartidaRegistral", campoCondicional)
                                .WriteEndElement()

                            End If

                            ' Code 7004 carries NumeroContrato, with the same attribute set and
                            ' order as the other properties.
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.NumeroContrato) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Número de contrato", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7004", "7004", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.NumeroContrato, _cbc & "Value", "NumeroContrato", campoCondicional)
                                .WriteEndElement()

                            End If

                            ' Code 7005 carries FechaOtorgaCredito. It is passed as a string and
                            ' written unchanged, since no date formatting takes place in this
                            ' method.
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.FechaOtorgaCredito) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Fecha de otorgamiento del crédito", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7005", "7005", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.FechaOtorgaCredito, _cbc & "Value", "NumeroContrato", campoCondicional)
                                .WriteEndElement()

                            End If
                            ' The property's address is split across codes 7006 to 7011: ubigeo
                            ' code, full address, urbanización, provincia, distrito and
                            ' departamento. Each part is written only when present, so a partial
                            ' address yields only the matching properties.
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.CodigoUbigeo) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Código de ubigeo", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7006", "7006", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.CodigoUbigeo, _cbc & "Value", "CodigoUbigeo", campoCondicional)
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.Direccion) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Dirección completa", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7007", "7007", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.Direccion, _cbc & "Value", "Direccion", campoCondicional)
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.Urbanizacion) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Urbanización", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7008", "7008", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.Urbanizacion, _cbc & "Value", "Urbanizacion", campoCondicional)
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.Provincia) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Provincia", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7009", "7009", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.Provincia, _cbc & "Value", "Provincia", campoCondicional)
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.Distrito) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Distrito", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7010", "7010", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.Distrito, _cbc & "Value", "Distrito", campoCondicional)
                                .WriteEndElement()
                            End If
                            ' Code 7011 for Departamento is the last mortgage property. No
                            ' property is written after it before the Item element closes.
                            If p_ValidaNuloVacio_Cadena(detalle.GastosHipotecario.Departamento) Then
                                .WriteStartElement(_cac & "AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Departamento", _cbc & "Name", "Name", campoCondicional)
                                .WriteStartElement(_cbc & "NameCode")

                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", campoObligatorio)
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", campoObligatorio)
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", campoObligatorio)
                                p_WriteValues(writer, "7011", "7011", campoObligatorio)
                                .WriteEndElement()
                                p_WriteElementString(writer, detalle.GastosHipotecario.Departamento, _cbc & "Value", "Departamento", campoCondicional)
                                .WriteEndElement()
                            End If
                        End If
                        ' This end closes cac:Item. It sits inside the same guard as the matching
                        ' start, so a skipped Item block leaves the writer depth unchanged.
                        .WriteEndElement()
                    End If

                    ' cac:Price is written for every line, even when the Item block was skipped.
                    ' PriceAmount holds ValorVentaUnitario as formatted by
                    ' f_transformar_decimales, and its currency attribute is passed as condicional
                    ' while the value is passed as obligatorio.
                    .WriteStartElement(_cac & "Price")
                    .WriteStartElement(_cbc & "PriceAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", campoCondicional)
                    p_WriteValues(writer, procesaFact.f_transformar_decimales(detalle.ValorVentaUnitario), "ValorVentaUnitario", campoObligatorio)
                    .WriteEndElement()

                    'INICIO SE INCLUYE DESCUENTO
                    If detalle.DescuentoIncIgv > 0 Then
                        ' A discount is written only when DescuentoIncIgv is above zero, so zero
                        ' or a negative amount writes nothing. It goes out as an AllowanceCharge
                        ' with ChargeIndicator "false" and the amount converted with CDec before
                        ' formatting. cac:Price is still open at this point, so the
                        ' AllowanceCharge ends up nested inside Price.
                        .WriteStartElement(_cac & "AllowanceCharge")
                        p_WriteElementString(writer, "false", _cbc & "ChargeIndicator", "Indicador", campoCondicional)
                        .WriteStartElement(_cbc & "Amount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", campoCondicional)
                        p_WriteValues(writer, procesaFactuar.f_transformar_decimales(CDec(detalle.DescuentoIncIgv)), "Monto", campoCondicional)
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                    'FIN SE INCLUYE DESCUENTO
                    .WriteEndElement()
                    ' The end just before this one closes cac:Price, and this one closes
                    ' cac:CreditNoteLine, which returns the writer to the depth it had when the
                    ' line started.
                    .WriteEndElement()

                Next
            End With
        Catch ex As Exception
            ' Only the caught message is kept, behind the group name. For example, a failure with
            ' message "X" becomes "|Grupo;p_Genera_Detalles Motivo;X", and the new exception is
            ' built from that text alone.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
End Class

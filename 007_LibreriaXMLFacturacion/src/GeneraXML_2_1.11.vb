Imports System.Xml
Imports System.Xml.Serialization
Imports Libreria.XML.Firma.Distribucion
Imports log4net
Imports log4net.Config
Imports log4net.Appender

Imports System.Transactions
Imports System.Net.Mail
Imports Microsoft.VisualBasic

Partial Public Class GeneraXML_2_1

#Region " Attributes Genera_Detalles"
    ''' <summary>
    ''' Writes one cac:InvoiceLine per element of comprobanteDetalles, in list order, into the
    ''' caller's writer. A Nothing list or an empty list writes nothing and raises nothing. From
    ''' comprobante only Moneda is read, and it becomes the currencyID of every amount. Every
    ''' element opened in an iteration is closed in that same iteration, so after each line the
    ''' writer is back at the caller's nesting level.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle), ByVal comprobante As ENComprobante)
        ' This is set before any output so the catch block can name the procedure. _strGrupo is a
        ' class field, so the message carries whatever value the field holds when the exception is
        ' caught.
        _strGrupo = "p_Genera_Detalles"
        ' One ProcesaFactura instance formats the decimals for all lines of the invoice.
        Dim objProcesaFactura As New ProcesaFactura

        ' Everything from the Nothing test to the last InvoiceLine runs under this single Try, so
        ' an exception on any line ends the method. Later lines are never written. Whatever the
        ' failing line had already emitted stays in the caller's writer, because nothing here
        ' removes output. A caller that catches the rethrown exception may therefore hold a writer
        ' positioned inside an unfinished cac:InvoiceLine, with several elements still open.
        Try
            ' Only the list is tested here; comprobante is not. With at least one line, a Nothing
            ' comprobante makes the first read of comprobante.Moneda, on LineExtensionAmount,
            ' raise a NullReferenceException. By then cac:InvoiceLine, cbc:ID, cbc:Note and
            ' cbc:InvoicedQuantity have already been written, and the catch turns the error into
            ' the wrapped message. With a Nothing list the block is skipped and comprobante is
            ' never read.
            If Not ((comprobanteDetalles Is Nothing)) Then
                ' Calls with a leading dot go straight to the writer, while the helper procedures
                ' receive the same writer as an argument. Both routes write to one object, so the
                ' output is the plain sequence of calls in the order they run. The Start and End
                ' pairs in this method balance only if each helper call leaves the nesting where
                ' it found it.
                With writer
                    ''' Detalle de factura
                    For Each parDetalle In comprobanteDetalles
                        ' InvoiceLine children are written in a fixed sequence: ID, Note,
                        ' InvoicedQuantity, LineExtensionAmount, PricingReference, then what
                        ' p_Genera_DetalleDetraccion writes, the AllowanceCharge entries, the tax
                        ' block, cac:Item and cac:Price. UBL defines InvoiceLine as an ordered
                        ' sequence, so moving a block changes the document's structure, not just
                        ' its layout.
                        .WriteStartElement("cac:InvoiceLine")
                        ''' 7 Numero de item
                        p_WriteElementString(writer, parDetalle.Item, "cbc:ID", "Item", "M")
                        ''' 11 Campo libre (Usado para la generación de la hoja de pedido en el PDF)
                        p_WriteElementString(writer, parDetalle.Nota, "cbc:Note", "Nota", "C")
                        ''' 12 Cantidad de unidades Ficticio
                        .WriteStartElement("cbc:InvoicedQuantity")
                        ' The attribute calls must stay ahead of p_WriteValues. XmlTextWriter
                        ' accepts attributes only while the start tag is still open, and an
                        ' attribute written after element content throws
                        ' InvalidOperationException. The same order holds for every element below
                        ' that carries attributes.
                        p_WriteAtributotString(writer, parDetalle.UnidadComercial, "unitCode", "CodigoUnidad", "M")
                        ' The unitCodeListID and agency attributes are fixed and state that
                        ' UnidadComercial must be a UN/ECE Rec 20 code.
                        p_WriteAtributotString(writer, "UN/ECE rec 20", "unitCodeListID", "unitCodeListID", "M")
                        ' The three quantity attributes appear in the order they are written:
                        ' unitCode, then unitCodeListID, then unitCodeListAgencyName. Only
                        ' unitCode varies from line to line. The other two are constant text, so
                        ' every InvoicedQuantity in the document carries the same list
                        ' identification.
                        p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "unitCodeListAgencyName", "unitCodeListAgencyName", "M")
                        ' The quantity goes through f_transformar_decimales instead of the "#0.00"
                        ' rounding used for amounts, so its number of decimals is whatever that
                        ' method returns.
                        p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(parDetalle.Cantidad), "Cantidad", "M")
                        ' This closes cbc:InvoicedQuantity only. Anything more that belongs to the
                        ' quantity, whether attribute or text, has to be written before this call.
                        ' After it the writer is back inside cac:InvoiceLine, and the next element
                        ' opened becomes a sibling of the quantity.
                        .WriteEndElement()
                        ''' 25 Monto total de la venta     12 Dec
                        .WriteStartElement("cbc:LineExtensionAmount")
                        ' Every amount on the line takes its currencyID from the header's Moneda,
                        ' so a line cannot carry a different currency from the invoice.
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ' The total is rounded to two places with Math.Round's default midpoint
                        ' rule, which rounds to even, then formatted with at least one integer
                        ' digit. For example, 10.125 gives "10.12" and 0.5 gives "0.50". The "."
                        ' in the pattern is replaced by the decimal separator of the current
                        ' culture.
                        p_WriteValues(writer, Math.Round(parDetalle.Total, 2).ToString("#0.00"), "ValorTotalPorLinea", "M")
                        ' After this close the writer is again directly inside cac:InvoiceLine. Of
                        ' the values written so far, only this line total uses Math.Round with
                        ' "#0.00". The quantity before it and the unit price after it go through
                        ' f_transformar_decimales, so their text can have a different number of
                        ' decimals from this one.
                        .WriteEndElement()
                        ''' Valor Unitario Incluyendo el Monto del IGV
                        .WriteStartElement("cac:PricingReference")
                        ' PricingReference gets exactly one AlternativeConditionPrice per line,
                        ' holding the price amount and then its type code. This element and
                        ' PricingReference both stay open until the three closes that follow the
                        ' type code.
                        .WriteStartElement("cac:AlternativeConditionPrice")
                        .WriteStartElement("cbc:PriceAmount")
                        ' The currency again comes from the header object. The line object
                        ' supplies no currency of its own anywhere in this method, so a currency
                        ' change has to be made on comprobante, and it then applies to every line
                        ' at once.
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ' The unit price including IGV also goes through f_transformar_decimales.
                        ' The unit value without IGV is written later under cac:Price, so every
                        ' line carries both unit prices.
                        p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(parDetalle.ValorVentaUnitarioIncIgv), "PrecioIgv", "M")
                        ' Only PriceAmount is closed here. AlternativeConditionPrice stays open,
                        ' so PriceTypeCode, opened next, becomes the second child of the same
                        ' price rather than a sibling of PricingReference.
                        .WriteEndElement()

                        ''' 25 Cátalogo 16 Codigo de tipo de precio


                        .WriteStartElement("cbc:PriceTypeCode")
                        ' The fixed attributes state that CodigoTipoPrecio must be a code from
                        ' catalogue 16.
                        p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                        ' The list attributes on PriceTypeCode are constant text and identical on
                        ' every line; only the code written below varies. They are written before
                        ' the value, following the attribute-before-content rule above.
                        p_WriteAtributotString(writer, "Tipo de Precio", "listName", "listName", "M")
                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo16", "listURI", "listName", "M")
                        ' CodigoTipoPrecio is written as it comes, with no test in this method for
                        ' Nothing or empty. The item fields further down, by contrast, are each
                        ' checked before their element is opened. What reaches the document for a
                        ' blank code therefore depends only on p_WriteValues.
                        p_WriteValues(writer, parDetalle.CodigoTipoPrecio, "CodigoTipoPrecio", "M")
                        ' These three closes end PriceTypeCode, AlternativeConditionPrice and
                        ' PricingReference, in that order.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()


                        'Detalle de cargo/Descuento al detalle
                        p_Genera_DetalleDetraccion(writer, parDetalle)

                        ''Agregando tag de descuento al detalle
                        If Not parDetalle.DescuentoCargoDetalle Is Nothing Then
                            ' Each entry that passes the check becomes one cac:AllowanceCharge, in
                            ' list order. Entries that fail are skipped without error, and a
                            ' Nothing or empty list writes none.
                            For Each descDetalle As ENDescuentoCargoDetalle In parDetalle.DescuentoCargoDetalle
                                ' This inner With names the same writer as the outer one, so it
                                ' changes nothing about where output goes. Leading-dot calls
                                ' inside it still reach the caller's writer, and the nesting built
                                ' by the outer loop is unaffected.
                                With writer
                                    ' An entry is written when any one of the three checks passes.
                                    ' IdComprobante belongs to the line, not to the entry, so once
                                    ' the line carries an IdComprobante, every entry in the list
                                    ' is written whatever its own Monto or Indicador hold. VB's Or
                                    ' does not short-circuit, so all three checks run for every
                                    ' entry.
                                    If p_ValidaNuloVacio(parDetalle.IdComprobante) Or p_ValidaNuloVacio(descDetalle.Monto) Or p_ValidaNuloVacio(descDetalle.Indicador) Then

                                        ' The element is opened only inside the check and closed
                                        ' at its end, so an entry that fails the check leaves no
                                        ' empty AllowanceCharge behind.
                                        .WriteStartElement("cac:AllowanceCharge")


                                        ' Children of AllowanceCharge follow the UBL order:
                                        ' ChargeIndicator, AllowanceChargeReasonCode,
                                        ' AllowanceChargeReason, MultiplierFactorNumeric, Amount,
                                        ' BaseAmount. A new element must be placed at its own
                                        ' position in that sequence.
                                        .WriteStartElement("cbc:ChargeIndicator")
                                        ''' 36 Indicador de Cargo
                                        If descDetalle.Indicador = 1 Then
                                            ' Only an Indicador equal to 1 gives "true"; any other
                                            ' value, such as 0 or 2, gives "false". The lower-case
                                            ' literals are the xs:boolean form that
                                            ' cbc:ChargeIndicator holds, which is why they are
                                            ' written as fixed strings rather than taken from a
                                            ' Boolean's ToString, which would give "True" or
                                            ' "False".
                                            p_WriteValues(writer, "true", "IndicadorDescuentoCargoDetalle", "M")
                                        Else
                                            p_WriteValues(writer, "false", "IndicadorDescuentoCargoDetalle", "M")

                                        End If
                                        ' ChargeIndicator is written for every entry that passes
                                        ' the entry check. Each AllowanceCharge produced here
                                        ' therefore holds at least this child, even when the
                                        ' reason code, reason text, factor, amount and base amount
                                        ' are all skipped.
                                        .WriteEndElement()
                                        ' The reason code is optional. When CodigoAplicado is
                                        ' empty the whole element is omitted rather than written
                                        ' empty. The listURI names catalogue 53 as the source of
                                        ' the code.
                                        If p_ValidaNuloVacio_Cadena(descDetalle.CodigoAplicado) Then
                                            ' The reason code element carries three fixed list
                                            ' attributes and then the code as its text. Because
                                            ' the element is opened only inside the check, a blank
                                            ' CodigoAplicado never leaves behind an element that
                                            ' has attributes but no value.
                                            .WriteStartElement("cbc:AllowanceChargeReasonCode")
                                            ' The agency, list name and URI are the same for every
                                            ' entry. Only the code text written below comes from
                                            ' the entry itself.
                                            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                            p_WriteAtributotString(writer, "Cargo/descuento", "listName", "listName", "M")
                                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "listURI", "listURI", "M")
                                            ''' 37 Motivo de descuento o cargo
                                            p_WriteValues(writer, descDetalle.CodigoAplicado, "PrecioIgv", "M")
                                            .WriteEndElement()
                                        End If

                                        ' Descripcion is tested with p_ValidaNuloVacio, the
                                        ' procedure used for Monto and Indicador in the entry
                                        ' check, while the reason code above uses
                                        ' p_ValidaNuloVacio_Cadena. This text goes through
                                        ' p_WriteValues rather than p_WriteCData and is not
                                        ' trimmed, unlike the item descriptions further down.
                                        If p_ValidaNuloVacio(descDetalle.Descripcion) Then
                                            ' When both are present, the reason text follows the
                                            ' reason code, and both come before the factor and the
                                            ' amount inside the same AllowanceCharge.
                                            .WriteStartElement("cbc:AllowanceChargeReason")
                                            p_WriteValues(writer, descDetalle.Descripcion, "MotivoDescuentoCargoDetalle", "C")
                                            ' This close ends AllowanceChargeReason. The factor,
                                            ' amount and base amount that follow are its siblings
                                            ' inside the same AllowanceCharge.
                                            .WriteEndElement()
                                        End If
                                        'Agregando la busqueda de descuento por porcentaje.
                                        If descDetalle.Porcentaje > 0 Or parDetalle.PorcentajeDescuento > 0 Then
                                            ''XML PECOSA NO ACEPTA MULTIFACTOR (PORCENTAJE) + MONTO O BASE EN  NIVEL DE ITEM (DETALLE)
                                            Dim porcentajeDescuento As Double = 0
                                            ' The line percentage is assigned first and the entry
                                            ' percentage second, so when both are above 0 the
                                            ' entry's value wins. PorcentajeDescuento 10 with
                                            ' Porcentaje 5 gives 5, and PorcentajeDescuento 10
                                            ' with Porcentaje 0 gives 10. The local is a Double,
                                            ' so GenerarFactor always receives a Double whatever
                                            ' numeric type the two properties have.
                                            If parDetalle.PorcentajeDescuento > 0 Then
                                                ' At this point the local holds the line's
                                                ' percentage. It keeps that value only if the entry
                                                ' test below does not overwrite it.
                                                porcentajeDescuento = parDetalle.PorcentajeDescuento
                                            End If
                                            If descDetalle.Porcentaje > 0 Then
                                                porcentajeDescuento = descDetalle.Porcentaje
                                            End If

                                            If porcentajeDescuento > 0 Then
                                                ' The factor text comes from GenerarFactor(porcentajeDescuento).
                                                ' It is written whenever a percentage is present,
                                                ' independently of whether Monto or MontoBase are
                                                ' written below.
                                                p_WriteElementString(writer, GenerarFactor(porcentajeDescuento), "cbc:MultiplierFactorNumeric", "PorcentajeDescuento", "C")
                                            End If

                                        End If
                                        ''' Motivo de descuento o cargo
                                        If descDetalle.Monto >= 0 Then
                                            ''ENVIO DE CERO EN EL VALOR DEL DESCUENTO
                                            .WriteStartElement("cbc:Amount")
                                            ' This is reached for a Monto of 0 or more, so a zero
                                            ' amount is still sent. A negative Monto omits
                                            ' cbc:Amount, while the rest of the entry is still
                                            ' written.
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoDetalle", "M")
                                            ''' 38 Monto de descuento o cargo
                                            p_WriteValues(writer, Math.Round(descDetalle.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoDetalle", "M")
                                            ' Closing Amount before the BaseAmount test keeps both
                                            ' as siblings under the same AllowanceCharge. With
                                            ' this formatting, a Monto of 0 gives "0.00" and a
                                            ' Monto of 7.5 gives "7.50".
                                            .WriteEndElement()
                                        End If

                                        ''Base para aplicar el descuento
                                        If descDetalle.MontoBase > 0 Then
                                            ' BaseAmount is written only for a MontoBase above 0,
                                            ' so 0 omits it. It is rounded and formatted the same
                                            ' way as Amount: 150.5 gives "150.50".
                                            .WriteStartElement("cbc:BaseAmount")
                                            ' BaseAmount also takes its currency from the header,
                                            ' so within one entry Amount and BaseAmount always
                                            ' carry the same currencyID.
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                                            ''' 38 Monto base para el calculo del descuento
                                            p_WriteValues(writer, Math.Round(descDetalle.MontoBase, 2).ToString("#0.00"), "MontoBase", "M")
                                            .WriteEndElement()
                                        End If

                                        ' This ends the AllowanceCharge opened for this entry; the
                                        ' next entry opens its own.
                                        .WriteEndElement()
                                    End If
                                End With
                            Next
                        End If


                        ' The tax block follows the allowance and charge entries and precedes
                        ' cac:Item. The line's ImpuestoTotal is passed alongside its list of tax
                        ' entries.
                        p_Genera_ImpuestoDetalles(writer, parDetalle.ComprobanteDetalleImpuestos, comprobante, parDetalle.ImpuestoTotal)

                        ''' 41 Datos detallados del item
                        .WriteStartElement("cac:Item")
                        ' The main description is optional. An item whose Descripcion fails the
                        ' check can still receive descriptions from MultiDescripcion below. The
                        ' number of Description elements in cac:Item therefore ranges from zero up
                        ' to one plus the number of extra entries that pass their own check.
                        If p_ValidaNuloVacio_Cadena(parDetalle.Descripcion) Then
                            ' The Description element is opened only after the check passes, so a
                            ' main description that fails leaves no empty element behind.
                            .WriteStartElement("cbc:Description")
                            ' The main description is trimmed and written as CDATA. If it fails
                            ' p_ValidaNuloVacio_Cadena, no Description element is written for it.
                            p_WriteCData(writer, parDetalle.Descripcion.Trim.ToString, "Descripcion", "M")
                            ' Each Description is closed before the next opens, so the
                            ' descriptions become siblings in list order, all placed before
                            ' AdditionalInformation.
                            .WriteEndElement()
                        End If
                        '''Escribiendo multi descripcion en el item
                        If Not parDetalle.MultiDescripcion Is Nothing AndAlso parDetalle.MultiDescripcion.Count > 0 Then
                            ' Each extra description that passes the check becomes its own
                            ' cbc:Description after the main one, in list order. Empty entries are
                            ' skipped.
                            For Each desc As String In parDetalle.MultiDescripcion
                                ' The check runs before desc.Trim, so Trim is reached only for
                                ' entries that pass it. With three entries of which the second
                                ' fails, two extra descriptions are written, the first and the
                                ' third, in that order.
                                If p_ValidaNuloVacio_Cadena(desc) Then
                                    .WriteStartElement("cbc:Description")
                                    ' Extra descriptions are trimmed like the main one, but they
                                    ' pass "C" where the main description passes "M". That flag is
                                    ' the only difference between the two calls.
                                    p_WriteCData(writer, desc.Trim.ToString, "Descripcion", "C")
                                    .WriteEndElement()
                                End If
                            Next
                        End If
                        ''' 84 Informacíón adicional del item
                        If p_ValidaNuloVacio_Cadena(parDetalle.InformacionAdicional) Then
                            ' AdditionalInformation comes after every Description and before
                            ' BrandName and ModelName inside cac:Item. Moving it would change the
                            ' child sequence of Item. It is opened only when the text passes, so
                            ' no empty element is written.
                            .WriteStartElement("cbc:AdditionalInformation")
                            ' Unlike the descriptions, this text is written without Trim.
                            p_WriteCData(writer, parDetalle.InformacionAdicional, "InformacionAdicional", "C")
                            .WriteEndElement()
                        End If
                        ''' 42 Marca del item
                        ''' 43 Modelo del item
                        If p_ValidaNuloVacio_Cadena(parDetalle.Marca) Or p_ValidaNuloVacio_Cadena(parDetalle.Modelo) Then

                            If p_ValidaNuloVacio_Cadena(parDetalle.Marca) Then
                                ' BrandName is opened only when Marca passes its own test, so no
                                ' empty brand element is written even when the model alone
                                ' admitted the block.
                                .WriteStartElement("cbc:BrandName")
                                ' Brand and model are written as CDATA without Trim, so leading or
                                ' trailing spaces in Marca or Modelo reach the document unchanged.
                                p_WriteCData(writer, parDetalle.Marca, "Marca", "C")
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(parDetalle.Modelo) Then
                                .WriteStartElement("cbc:ModelName")
                                p_WriteCData(writer, parDetalle.Modelo, "Modelo", "C")
                                .WriteEndElement()
                            End If
                        End If

                        ''' 44 Codigo del item
                        If p_ValidaNuloVacio_Cadena(parDetalle.Codigo) Then
                            ' The seller's code goes through p_WriteElementStringNulo, the only
                            ' call to that helper in this method. Every other simple child element
                            ' here is written with p_WriteElementString.
                            .WriteStartElement("cac:SellersItemIdentification")
                            ' SellersItemIdentification is written only when Codigo is present, so
                            ' it never appears without its ID.
                            p_WriteElementStringNulo(writer, parDetalle.Codigo, "cbc:ID", "Codigo", "M")
                            .WriteEndElement()
                        End If
                        ' StandardItemIdentification is opened only when CodigoProductoGS1 is
                        ' present. Inside it, exactly one of the two ID forms below is written, so
                        ' the element is never left empty.
                        If p_ValidaNuloVacio_Cadena(parDetalle.CodigoProductoGS1) Then
                            ' The outer test and both inner tests all check CodigoProductoGS1.
                            ' Once this element is open, the choice therefore rests on
                            ' EstructuraGTIN alone: when it passes, the ID carries a schemeID;
                            ' when it fails, a plain ID is written.
                            .WriteStartElement("cac:StandardItemIdentification")
                            ' When EstructuraGTIN is present, the ID carries it as the schemeID
                            ' attribute. Without it, the next check writes a plain ID instead.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.EstructuraGTIN) AndAlso p_ValidaNuloVacio_Cadena(parDetalle.CodigoProductoGS1)) Then


                                ' The ID is opened by hand here because it needs a schemeID
                                ' attribute before its text. The plain form below has no attribute
                                ' and is written with a single helper call.
                                .WriteStartElement("cbc:ID")
                                p_WriteAtributotString(writer, parDetalle.EstructuraGTIN, "schemeID", "schemeID", "M")
                                ' With EstructuraGTIN "GTIN13", for example, the result is a
                                ' cbc:ID with schemeID="GTIN13" whose text is CodigoProductoGS1 as
                                ' given.
                                p_WriteValues(writer, parDetalle.CodigoProductoGS1, "CodigoProductoGS1", "M")
                                .WriteEndElement()
                            End If
                            ' This is the complement of the check above: the same product code,
                            ' written without a schemeID.
                            If ((Not p_ValidaNuloVacio_Cadena(parDetalle.EstructuraGTIN)) AndAlso p_ValidaNuloVacio_Cadena(parDetalle.CodigoProductoGS1)) Then
                                ' The plain ID passes the "C" flag, while the schemeID form above
                                ' passes "M" for the same product code.
                                p_WriteElementString(writer, parDetalle.CodigoProductoGS1, "cbc:ID", "CodigoProductoGS1", "C")
                            End If
                            ' This close ends StandardItemIdentification after the single ID
                            ' written inside it.
                            .WriteEndElement()
                        End If

                        ''' 61 Codigo de producto SUNAT
                        If p_ValidaNuloVacio_Cadena(parDetalle.CodigoProductoSunat) Then
                            ' This is the UNSPSC classification with fixed list attributes, and
                            ' CodigoProductoSunat is written as given. The two closes below end
                            ' ItemClassificationCode and then CommodityClassification.
                            .WriteStartElement("cac:CommodityClassification")
                            .WriteStartElement("cbc:ItemClassificationCode")
                            p_WriteAtributotString(writer, "UNSPSC", "listID", "listID", "M")
                            p_WriteAtributotString(writer, "GS1 US", "listAgencyName", "listAgencyName", "M")
                            p_WriteAtributotString(writer, "Item Classification", "listName", "listName", "M")
                            p_WriteValues(writer, parDetalle.CodigoProductoSunat, "CodigoProductoSunat", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        '''Hidrobioligicos
                        If Not parDetalle.HidrobiologicoItem Is Nothing Then

                            ' Every property in these sector blocks has the same shape. An
                            ' AdditionalItemProperty holds a fixed Name text, then a NameCode with
                            ' the catalogue-55 attributes and the property code, then the value,
                            ' in the UBL order Name, NameCode, Value. Each field is checked on its
                            ' own; nothing here enforces that a block is complete.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HidrobiologicoItem.MatriculaEmbarcacion)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                ' The Name text is part of the output, not a label for logs, so
                                ' changing the wording changes the document.
                                p_WriteElementString(writer, "Detracciones: Recursos Hidrobiológicos-Matrícula de la embarcación", "cbc:Name", "Name", "C")
                                ' NameCode is opened by hand so that its three list attributes can
                                ' be written before the property code. Name and Value have no
                                ' attributes, so each is written with a single
                                ' p_WriteElementString call.
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                ' 3001 is the catalogue-55 code that identifies this property; the
                                ' third argument repeats the same code.
                                p_WriteValues(writer, "3001", "3001", "M")
                                ' Closing NameCode here returns to AdditionalItemProperty. The
                                ' Value written next is therefore a sibling of Name and NameCode,
                                ' not a child of the code.
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.HidrobiologicoItem.MatriculaEmbarcacion, "cbc:Value", "Placa", "C")
                                ' This close ends property 3001. Each property is closed before
                                ' the next field is tested, so a field that fails its check drops
                                ' only its own property and never leaves an element open for the
                                ' next one.
                                .WriteEndElement()
                            End If


                            ' The vessel name, code 3002, is tested independently of the
                            ' registration above. A line may carry either of the two, both, or
                            ' neither.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HidrobiologicoItem.NombreEmbarcacion)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Detracciones: Recursos Hidrobiológicos-Nombre de la embarcación", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3002", "3002", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.HidrobiologicoItem.NombreEmbarcacion, "cbc:Value", "NombreEmbarcacion", "C")
                                .WriteEndElement()
                            End If


                            ' The Name texts in this block share one prefix and differ only after
                            ' the hyphen. They are written into the document as literals, so
                            ' editing one changes the output of every line that carries that
                            ' property.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HidrobiologicoItem.DescripcionEspecie)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Detracciones: Recursos Hidrobiológicos-Tipo de especie vendida", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3003", "3003", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.HidrobiologicoItem.DescripcionEspecie, "cbc:Value", "DescripcionEspecie", "C")
                                .WriteEndElement()
                            End If


                            If (p_ValidaNuloVacio_Cadena(parDetalle.HidrobiologicoItem.LugarDescarga)) Then

                                ' The landing place, 3004, is written as text in cbc:Value and
                                ' does not depend on the landing date that follows.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Detracciones: Recursos Hidrobiológicos-Lugar de descarga", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3004", "3004", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.HidrobiologicoItem.LugarDescarga, "cbc:Value", "LugarDescarga", "C")
                                .WriteEndElement()
                            End If

                            If (p_ValidaNuloVacio_Cadena(parDetalle.HidrobiologicoItem.FechaDescarga)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Detracciones: Recursos Hidrobiológicos-Fecha de descarga", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3005", "3005", "M")
                                .WriteEndElement()
                                ' Dates go in UsabilityPeriod/StartDate instead of cbc:Value. The
                                ' string is written as given, with no date formatting here, so it
                                ' must already be a UBL date such as 2024-01-31.
                                .WriteStartElement("cac:UsabilityPeriod")
                                ' FechaDescarga is the only hydrobiological field placed under
                                ' UsabilityPeriod. The four text fields before it use cbc:Value,
                                ' and the quantity after it uses cbc:ValueQuantity.
                                p_WriteElementString(writer, parDetalle.HidrobiologicoItem.FechaDescarga, "cbc:StartDate", "FechaDescarga", "C")
                                ' This close ends UsabilityPeriod, and the next one ends the
                                ' property. A date property needs one more close than a text
                                ' property because of the extra wrapper around the date.
                                .WriteEndElement()
                                .WriteEndElement()
                            End If


                            ' Both conditions are evaluated, since And does not short-circuit, and
                            ' both must hold. A CantidadEspecie of 0 or less drops property 3006
                            ' even when a unit is given. A positive quantity with an empty
                            ' UnidadMedida drops it too.
                            If ((parDetalle.HidrobiologicoItem.CantidadEspecie > 0) And (p_ValidaNuloVacio_Cadena(parDetalle.HidrobiologicoItem.UnidadMedida))) Then
                                ' Property 3006 is the only one in this block with a numeric
                                ' value; the others carry text or a date.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Detracciones: Recursos Hidrobiológicos-Cantidad de especie vendida", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3006", "3006", "M")
                                .WriteEndElement()
                                ' The quantity goes in cbc:ValueQuantity with a UN/ECE Rec 20
                                ' unitCode taken from UnidadMedida, unlike the other properties,
                                ' which use cbc:Value.
                                .WriteStartElement("cbc:ValueQuantity")
                                ' unitCode comes from UnidadMedida, which the test above has just
                                ' required to pass, so this attribute is never reached with a
                                ' failing unit. The two list attributes after it are constant.
                                p_WriteAtributotString(writer, parDetalle.HidrobiologicoItem.UnidadMedida, "unitCode", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "UN/ECE rec 20", "unitCodeListID", "unitCodeListID", "M")
                                p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "unitCodeListAgencyName", "unitCodeListAgencyName", "M")
                                ' The quantity is rounded to two decimals, so 1250.456 gives
                                ' "1250.46".
                                p_WriteValues(writer, Math.Round(parDetalle.HidrobiologicoItem.CantidadEspecie, 2).ToString("#0.00"), "CantidadEspecie", "M")
                                ' The first close ends ValueQuantity and the second ends property
                                ' 3006, which completes the hydrobiological block.
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                        End If


                        ''''''''''''''''''transporte pasajero Item
                        If Not parDetalle.TransportePasajero Is Nothing Then
                            ' The land passenger transport codes run from 3050 to 3060 in
                            ' ascending order. Each is written only when its own field is present.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.NroAsiento)) Then
                                ' Each of the eleven transport properties, 3050 to 3060, is tested
                                ' and written on its own. This block therefore emits anywhere from
                                ' none to eleven AdditionalItemProperty elements, depending on
                                ' which fields pass.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transportre Terreste - Número de asiento", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3050", "3050", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.TransportePasajero.NroAsiento, "cbc:Value", "NroAsiento", "C")
                                .WriteEndElement()
                            End If


                            ''' obligatorio Información de manifiesto de pasajeros
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.InformacionManifiesto)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Información de manifiesto de pasajeros", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3051", "3051", "M")
                                .WriteEndElement()
                                ' The manifest information is written as given in cbc:Value. No
                                ' length or format is checked here, so any shaping of the text has
                                ' to happen before it reaches this method.
                                p_WriteElementString(writer, parDetalle.TransportePasajero.InformacionManifiesto, "cbc:Value", "InformacionManifiesto", "C")
                                .WriteEndElement()
                            End If

                            ''' obligatorio  Número de documento de identidad del pasajero
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.NumeroDocumento)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Número de documento de identidad del pasajero", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3052", "3052", "M")
                                .WriteEndElement()
                                ' The passenger's document number, 3052, is written before the
                                ' document type, 3053. The block follows ascending code order
                                ' rather than putting the type before the number.
                                p_WriteElementString(writer, parDetalle.TransportePasajero.NumeroDocumento, "cbc:Value", "NumeroDocumento", "C")
                                .WriteEndElement()
                            End If
                            ''' obligatorio Tipo de documento de identidad del pasajero
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.CodigoTipoDocumento)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Tipo de documento de identidad del pasajero", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3053", "3053", "M")
                                .WriteEndElement()
                                ' The document type goes in cbc:Value as plain text. The catalogue
                                ' attributes in this property belong to NameCode only, so the
                                ' Value itself carries no list identification.
                                p_WriteElementString(writer, parDetalle.TransportePasajero.CodigoTipoDocumento, "cbc:Value", "CodigoTipoDocumento", "C")
                                .WriteEndElement()
                            End If

                            ''' obligatorio NOmbres y apellidos del pasajero
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.Nombre)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Nombres y apellidos del pasajero", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3054", "3054", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.TransportePasajero.Nombre, "cbc:Value", "Nombre", "C")
                                .WriteEndElement()
                            End If


                            ''' obligatorio Ciudad o lugar de destino - Ubigeo
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.CodigoUbigeoDestino)) Then
                                ' The destination ubigeo and the detailed destination address are
                                ' separate properties, tested independently, so one may be written
                                ' without the other.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Ciudad o lugar de destino - Ubigeo", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3055", "3055", "M")
                                .WriteEndElement()
                                ' The destination properties 3055 and 3056 come before the origin
                                ' properties 3057 and 3058, again in ascending code order, so
                                ' destination precedes origin in the output.
                                p_WriteElementString(writer, parDetalle.TransportePasajero.CodigoUbigeoDestino, "cbc:Value", "CodigoUbigeoDestino", "C")
                                .WriteEndElement()
                            End If

                            ''' obligatorio Ciudad o lugar de destino - Dirección detallada 
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.DireccionDestino)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Ciudad o lugar de destino - Dirección detallada", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3056", "3056", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.TransportePasajero.DireccionDestino, "cbc:Value", "DireccionDestino", "C")
                                .WriteEndElement()
                            End If

                            '''obligatorio Ciudad o lugar de origen - Ubigeo
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.CodigoUbigeoOrigen)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Ciudad o lugar de origen - Ubigeo", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3057", "3057", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.TransportePasajero.CodigoUbigeoOrigen, "cbc:Value", "CodigoUbigeoOrigen", "C")
                                .WriteEndElement()
                            End If


                            '''obligatorio Ciudad o lugar de origen - Dirección detallada 
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.DireccionOrigen)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Ciudad o lugar de origen - Dirección detallada", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3058", "3058", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.TransportePasajero.DireccionOrigen, "cbc:Value", "DireccionOrigen", "C")
                                .WriteEndElement()
                            End If


                            '''obligatorio Fecha y hora de inicio de viaje programado
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.FechaProgramado)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Fecha de inicio programado", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3059", "3059", "M")
                                .WriteEndElement()
                                ' The scheduled date and the scheduled time, codes 3059 and 3060,
                                ' are two separate properties, each with its own UsabilityPeriod.
                                .WriteStartElement("cac:UsabilityPeriod")
                                ' FechaProgramado is tested and written separately from
                                ' HoraProgramado. A line may therefore carry the date without the
                                ' hour, or the hour without the date.
                                p_WriteElementString(writer, parDetalle.TransportePasajero.FechaProgramado, "cbc:StartDate", "FechaProgramado", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                            '''obligatorio Fecha y hora de inicio de viaje programado
                            If (p_ValidaNuloVacio_Cadena(parDetalle.TransportePasajero.HoraProgramado)) Then
                                ' The hour, code 3060, is the last transport property and is
                                ' written after the date.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Transporte Terrestre - Hora de inicio programado", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "3060", "3060", "M")
                                .WriteEndElement()
                                ' cbc:StartTime takes the string as given, so it must already be a
                                ' time value such as 14:30:00.
                                .WriteStartElement("cac:UsabilityPeriod")
                                p_WriteElementString(writer, parDetalle.TransportePasajero.HoraProgramado, "cbc:StartTime", "HoraProgramado", "C")
                                ' These two closes end UsabilityPeriod and property 3060, after
                                ' which the transport block is complete.
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                        End If


                        ''Hospedaje
                        If Not parDetalle.HospedajeDetalle Is Nothing Then
                            '4000 .- Coódigo Pais de Emisión del Pasaporte 
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.CodigoPaisPasaporte)) Then
                                ' The lodging codes run from 4000 to 4009. The dates 4002, 4003
                                ' and 4006 go in UsabilityPeriod/StartDate; the departure date
                                ' 4004 goes in UsabilityPeriod/EndDate.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                ' Up to ten lodging properties, 4000 through 4009, can be written
                                ' here in ascending code order, each depending only on its own
                                ' field.
                                p_WriteElementString(writer, "Beneficio Hospedajes: Código de país de emisión del pasaporte", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4000", "4000", "M")
                                .WriteEndElement()
                                ' The passport country, 4000, is written as text in cbc:Value.
                                ' Nothing here checks it against a list of codes.
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.CodigoPaisPasaporte, "cbc:Value", "CodigoPaisPasaporte", "C")
                                .WriteEndElement()
                            End If
                            '4001 .- Código del País de Residencia
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.CodigoPaisResidencia)) Then
                                ' The residence country, 4001, is written as text and does not
                                ' depend on the passport country above.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Código de país de residencia del sujeto no domiciliado", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4001", "4001", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.CodigoPaisResidencia, "cbc:Value", "CodigoPaisResidencia", "C")
                                .WriteEndElement()
                            End If
                            '4002 .- Fecha de ingreso al pais
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.FechaIngresoPais)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Fecha de ingreso al país", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4002", "4002", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:UsabilityPeriod")
                                ' FechaIngresoPais is the date of entry into the country (4002),
                                ' and FechaIngreso below is the date of entry into the
                                ' establishment (4003). Both use StartDate, so in the output only
                                ' the NameCode tells them apart.
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.FechaIngresoPais, "cbc:StartDate", "FechaIngresoPais", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                            '4003 .- fecha de ingreso al establecimiento
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.FechaIngreso)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Fecha de Ingreso al Establecimiento", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4003", "4003", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:UsabilityPeriod")
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.FechaIngreso, "cbc:StartDate", "FechaIngreso", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                            '4004 .- fecha de salida del establecimiento
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.FechaSalida)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Fecha de Salida del Establecimiento", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4004", "4004", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:UsabilityPeriod")
                                ' FechaSalida sits in its own property. A stay's entry and exit
                                ' therefore appear as two separate periods, not as a StartDate and
                                ' EndDate pair inside one UsabilityPeriod.
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.FechaSalida, "cbc:EndDate", "FechaSalida", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                            '4005 .- Número de dias de permanencia
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.DiasPermanencia)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Número de Días de Permanencia", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4005", "4005", "M")
                                .WriteEndElement()
                                ' The length of stay goes in UsabilityPeriod/DurationMeasure with
                                ' unitCode DAY. DiasPermanencia is written as given, so 3 produces
                                ' a duration of 3 days.
                                .WriteStartElement("cac:UsabilityPeriod")
                                .WriteStartElement("cbc:DurationMeasure")
                                ' The unit attribute is fixed. Only the value varies, and it must
                                ' be a plain number of days.
                                p_WriteAtributotString(writer, "DAY", "unitCode", "unitCode", "M")
                                p_WriteValues(writer, parDetalle.HospedajeDetalle.DiasPermanencia, "DiasPermanencia", "M")
                                ' These three closes end DurationMeasure, UsabilityPeriod and the
                                ' property, in that order. The length of stay is the most deeply
                                ' nested value in the lodging block.
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            '4006 .- Fecha de consumo
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.FechaConsumo)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Fecha de Consumo", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4006", "4006", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:UsabilityPeriod")
                                ' The consumption date, 4006, goes into StartDate like the two
                                ' entry dates, and it is tested independently of them.
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.FechaConsumo, "cbc:StartDate", "FechaConsumo", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            '4007 .- Nombre y Apellidos del Huésped
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.RazonSocial)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Nombres y apellidos del huesped", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4007", "4007", "M")
                                .WriteEndElement()
                                ' The guest's names come from RazonSocial; the Name text labels
                                ' the value as the guest's names and surnames.
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.RazonSocial, "cbc:Value", "RazonSocial", "C")
                                .WriteEndElement()
                            End If

                            '4008 .- Documento de identidad del huesped
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.CodigoTipoDocumento)) Then
                                ' The guest's document type, 4008, is written before the document
                                ' number, 4009, in ascending code order.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Tipo de documento de identidad del huesped", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4008", "4008", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.CodigoTipoDocumento, "cbc:Value", "RazonSocial", "C")
                                .WriteEndElement()
                            End If

                            '4009 .- Número de documento del huesped
                            If (p_ValidaNuloVacio_Cadena(parDetalle.HospedajeDetalle.NumeroDocumento)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Número de documento de identidad del huesped", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4009", "4009", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.HospedajeDetalle.NumeroDocumento, "cbc:Value", "RazonSocial", "C")
                                .WriteEndElement()
                            End If


                        End If

                        ''Turismo
                        If Not parDetalle.Turismo Is Nothing Then
                            '4000 .- Coódigo Pais de Emisión del Pasaporte 
                            If (p_ValidaNuloVacio_Cadena(parDetalle.Turismo.CodigoPaisPasaporte)) Then
                                ' This block writes the same catalogue-55 codes 4000, 4007, 4008
                                ' and 4009, with the same "Beneficio Hospedajes" Name texts, as
                                ' the lodging block above. A line that holds both HospedajeDetalle
                                ' and Turismo therefore carries each of those codes twice inside
                                ' cac:Item.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Código de país de emisión del pasaporte", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4000", "4000", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.Turismo.CodigoPaisPasaporte, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If
                            '4007 .- Nombre y Apellidos del pasajero
                            If (p_ValidaNuloVacio_Cadena(parDetalle.Turismo.RazonSocial)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Nombres y apellidos del huesped", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4007", "4007", "M")
                                .WriteEndElement()
                                ' Turismo.RazonSocial feeds code 4007, the same code the lodging
                                ' block fills from HospedajeDetalle.RazonSocial, under the same
                                ' Name text.
                                p_WriteElementString(writer, parDetalle.Turismo.RazonSocial, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If

                            '4008 .- Documento de identidad del huesped
                            If (p_ValidaNuloVacio_Cadena(parDetalle.Turismo.CodigoTipoDocumento)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Tipo de documento de identidad del huesped", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4008", "4008", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.Turismo.CodigoTipoDocumento, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If

                            '4009 .- Número de documento del pasajero
                            If (p_ValidaNuloVacio_Cadena(parDetalle.Turismo.NumeroDocumento)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Beneficio Hospedajes: Número de documento de identidad del huesped", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4009", "4009", "M")
                                .WriteEndElement()
                                ' This is the last Turismo property. Of the lodging codes, this
                                ' block writes only 4000, 4007, 4008 and 4009, never 4001 to 4006.
                                p_WriteElementString(writer, parDetalle.Turismo.NumeroDocumento, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If

                        End If


                        ' '''Tag Carta Porte aereo item--Datos de Origen 
                        If Not parDetalle.CartaPorteAereoItem Is Nothing Then

                            ' codigo dirección de la línea de viaje  
                            If (p_ValidaNuloVacio_Cadena(parDetalle.CartaPorteAereoItem.CodigoUbigeoOrigen)) Then
                                ' The origin codes 4030 and 4031 come from this block and the
                                ' destination codes 4032 and 4033 from the next one, so origin
                                ' always precedes destination in the output.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                ' The origin ubigeo, 4030, is written as text. The air waybill
                                ' properties 4030 to 4033 all use cbc:Value, with no
                                ' UsabilityPeriod or quantity.
                                p_WriteElementString(writer, "Carta Porte Aéreo:  Lugar de origen - Código de ubigeo", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4030", "4030", "M")
                                .WriteEndElement()
                                ' The origin ubigeo and the detailed origin address are separate
                                ' properties, so a line may carry one without the other.
                                p_WriteElementString(writer, parDetalle.CartaPorteAereoItem.CodigoUbigeoOrigen, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If


                            ' dirección detallada de la línea de viaje
                            If (p_ValidaNuloVacio_Cadena(parDetalle.CartaPorteAereoItem.DireccionOrigen)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Carta Porte Aéreo:  Lugar de origen - Dirección detallada", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4031", "4031", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.CartaPorteAereoItem.DireccionOrigen, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If
                        End If

                        'Tag Carta Porte aereo item--Datos de Destino 
                        If Not parDetalle.CartaPorteAereoItem Is Nothing Then
                            '(4032) codigo dirección de la línea de viaje                
                            If (p_ValidaNuloVacio_Cadena(parDetalle.CartaPorteAereoItem.CodigoUbigeoDestino)) Then
                                ' CartaPorteAereoItem is tested again before the destination
                                ' properties, so a Nothing object skips both this block and the
                                ' origin block above.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Carta Porte Aéreo:  Lugar de destino - Código de ubigeo", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4032", "4032", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.CartaPorteAereoItem.CodigoUbigeoDestino, "cbc:Value", "CodigoUbigeoDestino", "C")
                                .WriteEndElement()
                            End If


                            ' dirección detallada de la línea de viaje
                            If (p_ValidaNuloVacio_Cadena(parDetalle.CartaPorteAereoItem.DireccionDestino)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Carta Porte Aéreo:  Lugar de destino - Dirección detallada", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4033", "4033", "M")
                                .WriteEndElement()
                                ' The detailed destination address, 4033, is the last air waybill
                                ' property. Destination ubigeo and address are tested
                                ' independently.
                                p_WriteElementString(writer, parDetalle.CartaPorteAereoItem.DireccionDestino, "cbc:Value", "DireccionDestino", "C")
                                .WriteEndElement()
                            End If
                        End If


                        ''Transporte ferroviario pasajero
                        If Not parDetalle.PasajeroItem Is Nothing Then
                            ''' Apellidos y Nombres o Razón Social del Pasajero
                            If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.RazonSocial)) Then
                                ' The rail passenger codes run from 4040 to 4049, all written only
                                ' for a line whose PasajeroItem is set.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                ' The passenger's name comes from PasajeroItem.RazonSocial and is
                                ' written as text in cbc:Value.
                                p_WriteElementString(writer, "BVME transporte ferroviario: Pasajero - Apellidos y Nombres", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4040", "4040", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.PasajeroItem.RazonSocial, "cbc:Value", "RazonSocial", "C")
                                .WriteEndElement()
                            End If


                            ''' Número de documento de identidad del pasajero 
                            If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.NumeroDocumento)) Then
                                ' Code 4049 is written second, right after 4040 and before 4041.
                                ' Property order in this block follows the order of the source
                                ' fields, not ascending code numbers.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "BVME transporte ferroviario: Pasajero - Número de documento de identidad", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4049", "4049", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.PasajeroItem.NumeroDocumento, "cbc:Value", "NumeroDocumento", "C")
                                .WriteEndElement()
                            End If

                            '''' Tipo de documento de identidad del pasajero 
                            If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.CodigoTipoDocumento)) Then
                                ' In the output, the document type, 4041, follows the document
                                ' number, 4049.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "BVME transporte ferroviario: Pasajero - Tipo de documento de identidad", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4041", "4041", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.PasajeroItem.CodigoTipoDocumento, "cbc:Value", "NumeroDocumento", "C")
                                .WriteEndElement()
                            End If


                            ' This inner test on PasajeroItem repeats the outer one. The origin,
                            ' destination, seat and schedule properties 4042 to 4048 therefore
                            ' depend on the same object as 4040, 4049 and 4041, and differ only in
                            ' their own field tests.
                            If Not parDetalle.PasajeroItem Is Nothing Then

                                If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.CodigoUbigeoOrigen)) Then
                                    .WriteStartElement("cac:AdditionalItemProperty")
                                    p_WriteElementString(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de origen - Código de ubigeo", "cbc:Name", "Name", "C")
                                    .WriteStartElement("cbc:NameCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                    p_WriteValues(writer, "4042", "4042", "M")
                                    .WriteEndElement()
                                    ' The origin ubigeo (4042) and origin address (4043) are
                                    ' written before the destination ubigeo (4044) and address
                                    ' (4045). Here origin precedes destination, the opposite of
                                    ' the land passenger block.
                                    p_WriteElementString(writer, parDetalle.PasajeroItem.CodigoUbigeoOrigen, "cbc:Value", "CodigoUbigeoOrigen", "C")
                                    .WriteEndElement()
                                End If


                                ''' Ciudad o lugar de origen - Dirección detallada
                                If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.DireccionOrigen)) Then
                                    .WriteStartElement("cac:AdditionalItemProperty")
                                    p_WriteElementString(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de origen - Dirección detallada", "cbc:Name", "Name", "C")
                                    .WriteStartElement("cbc:NameCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                    p_WriteValues(writer, "4043", "4043", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, parDetalle.PasajeroItem.DireccionOrigen, "cbc:Value", "DireccionOrigen", "C")
                                    .WriteEndElement()
                                End If

                                'Ciudad o lugar de destino - Codigo de ubigeo
                                If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.CodigoUbigeoDestino)) Then
                                    ' The destination ubigeo, 4044, and the destination address,
                                    ' 4045, are tested independently of each other and of the
                                    ' origin fields.
                                    .WriteStartElement("cac:AdditionalItemProperty")
                                    p_WriteElementString(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de destino - Código de ubigeo", "cbc:Name", "Name", "C")
                                    .WriteStartElement("cbc:NameCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                    p_WriteValues(writer, "4044", "4044", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, parDetalle.PasajeroItem.CodigoUbigeoDestino, "cbc:Value", "CodigoUbigeoDestino", "C")
                                    .WriteEndElement()
                                End If
                                'obligatorio Ciudad o lugar de destino - Dirección detallada 
                                If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.DireccionDestino)) Then
                                    .WriteStartElement("cac:AdditionalItemProperty")
                                    p_WriteElementString(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de destino - Dirección detallada", "cbc:Name", "Name", "C")
                                    .WriteStartElement("cbc:NameCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                    p_WriteValues(writer, "4045", "4045", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, parDetalle.PasajeroItem.DireccionDestino, "cbc:Value", "CodigoUbigeoDestino", "C")
                                    .WriteEndElement()
                                End If
                                ''''Número de asiento
                                If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.Asiento)) Then
                                    .WriteStartElement("cac:AdditionalItemProperty")
                                    p_WriteElementString(writer, "BVME transporte ferroviario: Servicio transporte:Número de asiento", "cbc:Name", "Name", "C")
                                    .WriteStartElement("cbc:NameCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                    p_WriteValues(writer, "4046", "4046", "M")
                                    .WriteEndElement()
                                    ' The seat number, 4046, is written as text and is tested
                                    ' independently of the route fields above.
                                    p_WriteElementString(writer, parDetalle.PasajeroItem.Asiento, "cbc:Value", "Asiento", "C")
                                    .WriteEndElement()
                                End If
                                ''' Fecha y hora de inicio de viaje programado (hora)
                                If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.HoraProgramado)) Then
                                    ' The scheduled hour (4047) is written before the scheduled
                                    ' date (4048), each in its own property and UsabilityPeriod.
                                    .WriteStartElement("cac:AdditionalItemProperty")
                                    p_WriteElementString(writer, "BVME transporte ferroviario: Servicio transporte: Hora programada de inicio de viaje", "cbc:Name", "Name", "C")
                                    .WriteStartElement("cbc:NameCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                    p_WriteValues(writer, "4047", "4047", "M")
                                    .WriteEndElement()
                                    .WriteStartElement("cac:UsabilityPeriod")
                                    ' HoraProgramado goes into StartTime as given. Nothing in this
                                    ' method turns it into a time value, so it has to be a valid
                                    ' time string already.
                                    p_WriteElementString(writer, parDetalle.PasajeroItem.HoraProgramado, "cbc:StartTime", "HoraProgramado", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If


                                ''''Fecha y hora de inicio de viaje programado (fecha)
                                If (p_ValidaNuloVacio_Cadena(parDetalle.PasajeroItem.FechaProgramado)) Then
                                    .WriteStartElement("cac:AdditionalItemProperty")
                                    p_WriteElementString(writer, "BVME transporte ferroviario: Servicio transporte: Fecha programada de inicio de viaje", "cbc:Name", "Name", "C")
                                    .WriteStartElement("cbc:NameCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                    p_WriteValues(writer, "4048", "4048", "M")
                                    .WriteEndElement()
                                    .WriteStartElement("cac:UsabilityPeriod")
                                    ' The scheduled date is written into StartDate as given,
                                    ' without formatting, in a property separate from the hour.
                                    p_WriteElementString(writer, parDetalle.PasajeroItem.FechaProgramado, "cbc:StartDate", "FechaProgramado", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                            End If

                        End If

                        ''' RegaliaPetrolera
                        If Not parDetalle.RegaliaPetrolera Is Nothing Then
                            ' The oil royalty codes run from 4060 to 4063. The start and end of
                            ' the payment period are separate properties, each with its own
                            ' UsabilityPeriod.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.RegaliaPetrolera.AprobacionContrato)) Then
                                ' The contract decree and the contract area are text values in
                                ' cbc:Value. Only the two payment-period dates use
                                ' UsabilityPeriod.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Regalía Petrolera: Decreto Supremo de aprobación del contrato", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4060", "4060", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.RegaliaPetrolera.AprobacionContrato, "cbc:Value", "AprobacionContrato", "C")
                                .WriteEndElement()
                            End If

                            If (p_ValidaNuloVacio_Cadena(parDetalle.RegaliaPetrolera.AreaContratada)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Regalía Petrolera: Area de contrato (Lote)", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4061", "4061", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.RegaliaPetrolera.AreaContratada, "cbc:Value", "AreaContratada", "C")
                                .WriteEndElement()
                            End If

                            ' The period start is tested independently of the period end, so a
                            ' line may carry either date alone.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.RegaliaPetrolera.FechaInicio)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Regalía Petrolera: Periodo de pago - Fecha de inicio", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4062", "4062", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:UsabilityPeriod")
                                p_WriteElementString(writer, parDetalle.RegaliaPetrolera.FechaInicio, "cbc:StartDate", "FechaFin", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                            ' The period end, 4063, is written whether or not a start date was
                            ' given.
                            If (p_ValidaNuloVacio_Cadena(parDetalle.RegaliaPetrolera.FechaFin)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Regalía Petrolera: Periodo de pago - Fecha de fin", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "4063", "4063", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:UsabilityPeriod")
                                ' The end of the period uses cbc:EndDate; every other date in this
                                ' method uses StartDate.
                                p_WriteElementString(writer, parDetalle.RegaliaPetrolera.FechaFin, "cbc:EndDate", "FechaFin", "C")
                                ' This close ends UsabilityPeriod, and the next one ends property
                                ' 4063, completing the royalty block.
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                        End If
                        'VentasSectorPublico
                        If Not parDetalle.VentasSectorPublico Is Nothing Then
                            '''' 5000 Número de Expediente
                            If (p_ValidaNuloVacio_Cadena(parDetalle.VentasSectorPublico.NumeroExpediente)) Then
                                ' The public-sector codes run from 5000 to 5003, and all of them
                                ' are plain text values.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Proveedores Estado: Número de Expediente", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "5000", "5000", "M")
                                .WriteEndElement()

                                p_WriteElementString(writer, parDetalle.VentasSectorPublico.NumeroExpediente, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If


                            ''' 5001 Código de Unidad Ejecutora
                            If (p_ValidaNuloVacio_Cadena(parDetalle.VentasSectorPublico.CodigoUnidadEjecutora)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Proveedores Estado: Código de Unidad Ejecutora", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "5001", "5001", "M")
                                .WriteEndElement()

                                ' The executing unit code, 5001, is tested independently of the
                                ' file number, so either may appear without the other.
                                p_WriteElementString(writer, parDetalle.VentasSectorPublico.CodigoUnidadEjecutora, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If

                            ''' 5002 Número de N° de Proceso de Selección
                            If (p_ValidaNuloVacio_Cadena(parDetalle.VentasSectorPublico.NumeroProceso)) Then
                                ' The selection process number, 5002, and the contract number,
                                ' 5003, follow in ascending code order.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Proveedores Estado: N° de Proceso de Selección", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "5002", "5002", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.VentasSectorPublico.NumeroProceso, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If

                            ''' 5003 Número de N° de Contrato
                            If (p_ValidaNuloVacio_Cadena(parDetalle.VentasSectorPublico.NumeroContrato)) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Proveedores Estado: N° de Contrato", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "5003", "5003", "M")
                                .WriteEndElement()

                                p_WriteElementString(writer, parDetalle.VentasSectorPublico.NumeroContrato, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If

                        End If


                        ' The variable is assigned and used only inside the vehicle check below.
                        Dim objCpeVehiculoItem As ENVehiculoItem

                        ''Vehiculo
                        If Not parDetalle.VehiculoItem Is Nothing Then

                            ' The vehicle object is read into this local once. Every flag and
                            ' value below comes from it, and parDetalle.VehiculoItem is not read
                            ' again in this block.
                            objCpeVehiculoItem = parDetalle.VehiculoItem
                            ' Each flag is computed once, before any vehicle property is written.
                            ' Text fields go through p_ValidaNuloVacio. Ejes, Asientos, Pasajeros,
                            ' Ruedas and Cilindros use ">= 0", so a value of 0 is still written.
                            ' Cilindrada, the weights, CargaUtil and the three dimensions use ">
                            ' 0", so 0 omits them. For example, Ejes = 0 writes code 5023 with
                            ' value 0, while PesoBruto = 0 writes no 5031 at all.
                            Dim blnPlacaVehiculo As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.PlacaVehiculo),
                                blnCategoria As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Categoria),
                                blnMarca As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Marca),
                                blnModelo As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Modelo),
                                blnColor As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Color),
                                blnMotor As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Motor),
                                blnCombustible As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Combustible),
                                blnFormRodante As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.FormRodante),
                                blnVin As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.VIN),
                                blnChasisSerie As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.ChasisSerie),
                                blnAFabricacion As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.AFabricacion),
                                blnAModelo As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.AModelo),
                                blnVersion As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Version),
                                blnEjes As Boolean = objCpeVehiculoItem.Ejes >= 0,
                                blnAsientos As Boolean = objCpeVehiculoItem.Asientos >= 0,
                                blnPasajeros As Boolean = objCpeVehiculoItem.Pasajeros >= 0,
                                blnRuedas As Boolean = objCpeVehiculoItem.Ruedas >= 0,
                                blnCarroceria As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Carroceria),
                                blnPotencia As Boolean = p_ValidaNuloVacio(objCpeVehiculoItem.Potencia),
                                blnCilindros As Boolean = objCpeVehiculoItem.Cilindros >= 0,
                                blnCilindrada As Boolean = objCpeVehiculoItem.Cilindrada > 0,
                                blnPesoBruto As Boolean = objCpeVehiculoItem.PesoBruto > 0,
                                blnPesoNeto As Boolean = objCpeVehiculoItem.PesoNeto > 0,
                                blnCargaUtil As Boolean = objCpeVehiculoItem.CargaUtil > 0,
                                blnLongitud As Boolean = objCpeVehiculoItem.Longitud > 0,
                                blnAltura As Boolean = objCpeVehiculoItem.Altura > 0,
                                blnAncho As Boolean = objCpeVehiculoItem.Ancho > 0

                            ' Vehicle properties go out in ascending code order, from 5010 to
                            ' 5036. p_Genera_AdditionalItemProperty receives the Name text, the
                            ' catalogue-55 code, the value and a field label, in that order.
                            If blnPlacaVehiculo Then
                                ' All twenty-seven vehicle codes go through the same helper call
                                ' with a fixed Name text and code. The property layout for this
                                ' sector therefore lives in p_Genera_AdditionalItemProperty
                                ' instead of being repeated inline, as in the blocks above.
                                p_Genera_AdditionalItemProperty(writer, "Numero de Placa", "5010", objCpeVehiculoItem.PlacaVehiculo, "PlacaVehiculo")
                            End If
                            If blnCategoria Then
                                p_Genera_AdditionalItemProperty(writer, "Categoria", "5011", objCpeVehiculoItem.Categoria, "Categoria")
                            End If
                            If blnMarca Then
                                p_Genera_AdditionalItemProperty(writer, "Marca", "5012", objCpeVehiculoItem.Marca, "Marca")
                            End If
                            If blnModelo Then
                                p_Genera_AdditionalItemProperty(writer, "Modelo", "5013", objCpeVehiculoItem.Modelo, "Modelo")
                            End If
                            If blnColor Then
                                p_Genera_AdditionalItemProperty(writer, "Color", "5014", objCpeVehiculoItem.Color, "Color")
                            End If
                            If blnMotor Then
                                p_Genera_AdditionalItemProperty(writer, "Motor", "5015", objCpeVehiculoItem.Motor, "Motor")
                            End If
                            If blnCombustible Then
                                p_Genera_AdditionalItemProperty(writer, "Combustible", "5016", objCpeVehiculoItem.Combustible, "Combustible")
                            End If
                            If blnFormRodante Then
                                p_Genera_AdditionalItemProperty(writer, "Form. Rodante", "5017", objCpeVehiculoItem.FormRodante, "FormRodante")
                            End If
                            If blnVin Then
                                p_Genera_AdditionalItemProperty(writer, "VIN", "5018", objCpeVehiculoItem.VIN, "VIN")
                            End If
                            If blnChasisSerie Then
                                p_Genera_AdditionalItemProperty(writer, "Serie/Chasis", "5019", objCpeVehiculoItem.ChasisSerie, "ChasisSerie")
                            End If
                            If blnAFabricacion Then
                                ' The year of manufacture and the model year are tested with
                                ' p_ValidaNuloVacio, like the text fields, not with a numeric
                                ' comparison as Ejes and the weights are.
                                p_Genera_AdditionalItemProperty(writer, "Año fabricacion", "5020", objCpeVehiculoItem.AFabricacion, "AFabricacion")
                            End If
                            If blnAModelo Then
                                p_Genera_AdditionalItemProperty(writer, "Año modelo", "5021", objCpeVehiculoItem.AModelo, "AModelo")
                            End If
                            If blnVersion Then
                                p_Genera_AdditionalItemProperty(writer, "Version", "5022", objCpeVehiculoItem.Version, "Version")
                            End If
                            If blnEjes Then
                                ' Numeric vehicle values are handed to the helper as they are. No
                                ' Math.Round or "#0.00" formatting is applied here, unlike the
                                ' hydrobiological quantity, so the helper decides how they are
                                ' rendered.
                                p_Genera_AdditionalItemProperty(writer, "Ejes", "5023", objCpeVehiculoItem.Ejes, "Ejes")
                            End If
                            If blnAsientos Then
                                p_Genera_AdditionalItemProperty(writer, "Asientos", "5024", objCpeVehiculoItem.Asientos, "Asientos")
                            End If
                            If blnPasajeros Then
                                p_Genera_AdditionalItemProperty(writer, "Pasajeros", "5025", objCpeVehiculoItem.Pasajeros, "Pasajeros")
                            End If
                            If blnRuedas Then
                                p_Genera_AdditionalItemProperty(writer, "Ruedas", "5026", objCpeVehiculoItem.Ruedas, "Ruedas")
                            End If
                            If blnCarroceria Then
                                p_Genera_AdditionalItemProperty(writer, "Carroceria", "5027", objCpeVehiculoItem.Carroceria, "Carroceria")
                            End If
                            If blnPotencia Then
                                p_Genera_AdditionalItemProperty(writer, "Potencia", "5028", objCpeVehiculoItem.Potencia, "Potencia")
                            End If
                            If blnCilindros Then
                                ' For a vehicle with Cilindros 0 and Cilindrada 0, code 5029 is
                                ' written with 0 and code 5030 is omitted, because the first flag
                                ' uses ">= 0" and the second "> 0".
                                p_Genera_AdditionalItemProperty(writer, "Cilindros", "5029", objCpeVehiculoItem.Cilindros, "Cilindros")
                            End If
                            If blnCilindrada Then
                                p_Genera_AdditionalItemProperty(writer, "Cilindrada", "5030", objCpeVehiculoItem.Cilindrada, "Cilindrada")
                            End If
                            ' The weights and the payload, 5031 to 5033, are each skipped when not
                            ' above 0. PesoBruto 1800 with PesoNeto 0 gives code 5031 only.
                            If blnPesoBruto Then
                                p_Genera_AdditionalItemProperty(writer, "Peso Bruto", "5031", objCpeVehiculoItem.PesoBruto, "PesoBruto")
                            End If
                            If blnPesoNeto Then
                                p_Genera_AdditionalItemProperty(writer, "Peso Neto", "5032", objCpeVehiculoItem.PesoNeto, "PesoNeto")
                            End If
                            If blnCargaUtil Then
                                p_Genera_AdditionalItemProperty(writer, "Carga Util", "5033", objCpeVehiculoItem.CargaUtil, "CargaUtil")
                            End If
                            If blnLongitud Then
                                ' Length, height and width are written in that order as 5034, 5035
                                ' and 5036, each skipped on its own when not above 0.
                                p_Genera_AdditionalItemProperty(writer, "Longitud", "5034", objCpeVehiculoItem.Longitud, "Longitud")
                            End If
                            If blnAltura Then
                                p_Genera_AdditionalItemProperty(writer, "Altura", "5035", objCpeVehiculoItem.Altura, "Altura")
                            End If
                            If blnAncho Then
                                p_Genera_AdditionalItemProperty(writer, "Ancho", "5036", objCpeVehiculoItem.Ancho, "Ancho")
                            End If
                        End If


                        ' Información Adicional del Detalle
                        If Not (parDetalle.InformacionAdicionalDetalle Is Nothing) Then
                            ' ''''''''''''''''''''''''''
                            ' ' (7000) Número de Placa 
                            ' ''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.InformacionAdicionalDetalle.Placa) Then
                                ' Code 7000 is written inline here, while 7020 below goes through
                                ' p_Genera_AdditionalItemProperty. Both stay inside cac:Item with
                                ' the other properties.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Gastos Art. 37 Renta:  Número de Placa", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7000", "7000", "M")
                                .WriteEndElement()
                                ' The plate, code 7000, is tested with the _Cadena check and
                                ' written as text. Its result does not affect the partida below.
                                p_WriteElementString(writer, parDetalle.InformacionAdicionalDetalle.Placa, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If

                            ''''''''''''''''''''''''''''''''
                            ' ' (7020) Partida Arancelaria 
                            ''''''''''''''''''''''''''''''''
                            Dim strPartida As String = parDetalle.InformacionAdicionalDetalle.PartidaArancelaria
                            ' The partida is tested with p_ValidaNuloVacio, not with the _Cadena
                            ' variant used for Placa.
                            Dim blnPartida As Boolean = p_ValidaNuloVacio(strPartida)

                            If blnPartida Then
                                ' When the partida passes, code 7020 follows 7000 inside the same
                                ' cac:Item. A Placa that fails its check does not stop the
                                ' partida, since the two tests are separate. A set
                                ' InformacionAdicionalDetalle guarantees neither property.
                                p_Genera_AdditionalItemProperty(writer, "Partida Arancelaria", "7020", strPartida, "PartidaArancelaria")
                            End If

                        End If

                        'Genera p_Genera_GastosHipotecario Detalle
                        If Not parDetalle.GastosHipotecario Is Nothing Then
                            ''''''''''''''''''''''''
                            ' (7001) Tipo de Préstamo
                            ''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.CodigoTipoPrestamo) Then
                                ' The mortgage codes run from 7001 to 7011 in ascending order,
                                ' each written only when its own field is present.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Tipo de préstamo", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7001", "7001", "M")
                                .WriteEndElement()
                                ' The loan type code is written as text in cbc:Value, as is every
                                ' mortgage value from 7001 to 7011.
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.CodigoTipoPrestamo, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7002) Indicador de Primera Vivienda
                            '''''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.CodigoIndicador) Then
                                ' The first-home indicator, 7002, is written as text, so whatever
                                ' code the caller uses reaches the document unchanged.
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Indicador de Primera Vivienda", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7002", "7002", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.CodigoIndicador, "cbc:Value", "Placa", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7003) Número de Partida Registral
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.NumeroPartidaRegistral) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Partida Registral", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7003", "7003", "M")
                                .WriteEndElement()
                                ' The registry entry number, 7003, is written as given and is
                                ' tested independently of the contract number below.
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.NumeroPartidaRegistral, "cbc:Value", "NumeroPartidaRegistral", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''
                            ' (7004) Número de Contrato
                            '''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.NumeroContrato) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Número de contrato", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7004", "7004", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.NumeroContrato, "cbc:Value", "NumeroContrato", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7005) Fecha de otorgamiento del crédito
                            '''''''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.FechaOtorgaCredito) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Fecha de otorgamiento del crédito", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7005", "7005", "M")
                                .WriteEndElement()
                                ' The grant date goes in cbc:Value as plain text, not in a
                                ' UsabilityPeriod like the dates in the other blocks.
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.FechaOtorgaCredito, "cbc:Value", "NumeroContrato", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7006) codigo dirección del predio
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.CodigoUbigeo) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Código de ubigeo", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7006", "7006", "M")
                                .WriteEndElement()
                                ' The property's address is spread over six properties, 7006 to
                                ' 7011: ubigeo, full address, urbanization, province, district and
                                ' department. Any subset of them can appear, each depending only
                                ' on its own field.
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.CodigoUbigeo, "cbc:Value", "CodigoUbigeo", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7007) dirección del predio
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.Direccion) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Dirección completa", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7007", "7007", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.Direccion, "cbc:Value", "Direccion", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7008) urbanización
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.Urbanizacion) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Urbanización", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7008", "7008", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.Urbanizacion, "cbc:Value", "Urbanizacion", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7009) Provincia 
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.Provincia) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Provincia", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7009", "7009", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.Provincia, "cbc:Value", "Provincia", "C")
                                .WriteEndElement()
                            End If
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            ' (7010) Distrito 
                            '''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.Distrito) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Distrito", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7010", "7010", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.Distrito, "cbc:Value", "Distrito", "C")
                                .WriteEndElement()
                            End If
                            ' '''''''''''''''''''''''''''''''''''''''''''''''''
                            ' '' (7011) Departamento
                            ' '''''''''''''''''''''''''''''''''''''''''''''''''
                            If p_ValidaNuloVacio_Cadena(parDetalle.GastosHipotecario.Departamento) Then
                                .WriteStartElement("cac:AdditionalItemProperty")
                                p_WriteElementString(writer, "Créditos Hipotecarios: Dirección del predio - Departamento", "cbc:Name", "Name", "C")
                                .WriteStartElement("cbc:NameCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "M")
                                p_WriteValues(writer, "7011", "7011", "M")
                                .WriteEndElement()
                                ' When present, the department, 7011, is the last value written
                                ' inside cac:Item before it closes.
                                p_WriteElementString(writer, parDetalle.GastosHipotecario.Departamento, "cbc:Value", "Departamento", "C")
                                .WriteEndElement()
                            End If


                        End If

                        'Cierre de  objXmlDet.Detalles.Item
                        .WriteEndElement()

                        'Precio de la línea
                        ''' Precio del item 
                        .WriteStartElement("cac:Price")
                        ''' Valor unitario del Item ''Sin Igv
                        .WriteStartElement("cbc:PriceAmount")
                        ' cac:Price comes after the closed cac:Item as the last child of the
                        ' InvoiceLine. Its PriceAmount carries the unit value without IGV.
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ' This is the unit value without IGV, paired with the IGV-inclusive price
                        ' in PricingReference. Both use the same decimal transformation and the
                        ' header currency.
                        p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(parDetalle.ValorVentaUnitario), "ValorVentaUnitario", "M")
                        ' Only PriceAmount closes here. cac:Price stays open so that the optional
                        ' allowance below is nested inside it rather than placed beside it.
                        .WriteEndElement()
                        Dim bProcesado As Boolean = False

                        'Genera tag cac:AllowanceCharge
                        If parDetalle.DescuentoIncIgv > 0 Then
                            ' This AllowanceCharge sits inside cac:Price and is separate from the
                            ' line-level entries written earlier. Only a DescuentoIncIgv above 0
                            ' produces it, and it is always a discount: ChargeIndicator is fixed
                            ' to "false". A value of 0 or below writes nothing here.
                            .WriteStartElement("cac:AllowanceCharge")
                            ' ChargeIndicator must precede Amount inside AllowanceCharge.
                            p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", "C")

                            .WriteStartElement("cbc:Amount")
                            ' This currencyID passes the "C" flag, while every other currencyID
                            ' call in the method passes "M".
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                            ' This amount goes through f_transformar_decimales, not through the
                            ' Math.Round and "#0.00" formatting used for the line-level allowance
                            ' amounts.
                            p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(parDetalle.DescuentoIncIgv), "Monto", "C")
                            ' Closing Amount here leaves the price-level AllowanceCharge with just
                            ' two children, the indicator and the amount. No reason or base amount
                            ' is written at this level.
                            .WriteEndElement()

                            ' This close ends the price-level AllowanceCharge and returns to
                            ' cac:Price, which the next close ends.
                            .WriteEndElement()
                        End If

                        'Cierre de Price
                        .WriteEndElement()

                        'Cierre de InvoiceLine
                        .WriteEndElement()
                    Next

                End With
            End If
        Catch ex As Exception
            ' Any failure in this loop, including one raised inside the helpers, is rethrown as a
            ' plain Exception. Its message is "|Proc;" plus the value of _strGrupo plus " Motivo;"
            ' plus the original message. Only that text reaches the caller: the original exception
            ' is not attached as InnerException, so its type and stack trace are lost. Elements
            ' already opened on the writer are not closed here.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region


End Class

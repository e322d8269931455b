' Builds the totals section and the invoice-line section of a UBL invoice, writing through an
' XmlTextWriter shared with the rest of GeneraXML. The totals method writes the LegalMonetaryTotal
' block. The detail method writes one InvoiceLine per detail and, in the middle of each line,
' hands the same writer to the tax method to emit that line's TaxTotal blocks, so each call must
' find the writer positioned where its elements belong. Amounts are either rounded and formatted
' to two decimals here or passed through ProcesaFactura.f_transformar_decimales. Every method
' records a label in the class field _strGrupo and rethrows failures as "|Proc;<label>
' Motivo;<message>".
#Region "Imports"
Imports System
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports ProyPruebaFirma_v1._2
Imports Constantes = Libreria.XML.Facturacion.ConstantesOperaciones
Imports System.Math
Imports System.Xml.Schema
#End Region

Partial Public Class GeneraXML

#Region "AGRUPACION INFORMACION DEL COMPROBANTE - TOTALES"

    ''' <summary>
    ''' Agrupa el grupo de Totales de Comprobante
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="comprobante"></param>
    ''' <remarks></remarks>
    Private Sub p_Genera_Totales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        ' The label lives in a class-level field rather than a local, so the catch block reports
        ' whichever label was assigned last.
        _strGrupo = "p_Genera_Totales"

        Try

            With writer

                ' LegalMonetaryTotal is always opened and closed, so it is written empty when none
                ' of the four amounts qualify. Its children follow the order UBL requires for this
                ' aggregate: allowance total, charge total, prepaid, payable.
                .WriteStartElement("cac:LegalMonetaryTotal")
                If p_ValidaNuloVacio(comprobante.DescuentoGlobal) = True Then
                    .WriteStartElement("cbc:AllowanceTotalAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                    ' Math.Round uses its default to-even midpoint rule with
                    ' Constantes.NUMERO_RONDEO_DECIMALES places, then "#0.00" forces a leading
                    ' digit and two decimals, so 0.5 becomes "0.50" and 12 becomes "12.00".
                    p_WriteValues(writer, Math.Round(comprobante.DescuentoGlobal, Constantes.NUMERO_RONDEO_DECIMALES).ToString("#0.00"), "TotalDescuento", Constantes.TipoMensaje.condicional)
                    .WriteEndElement()
                End If
                ' The charge total uses the same presence test and the same formatting as the
                ' discount total.
                If p_ValidaNuloVacio(comprobante.TotalCargo) = True Then
                    .WriteStartElement("cbc:ChargeTotalAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                    p_WriteValues(writer, Math.Round(comprobante.TotalCargo, Constantes.NUMERO_RONDEO_DECIMALES).ToString("#0.00"), "TotalCargo", Constantes.TipoMensaje.condicional)
                    .WriteEndElement()
                End If
                ' Prepaid uses a strict positive test instead of p_ValidaNuloVacio, so zero or
                ' negative prepayments are left out. Its value goes through
                ' f_transformar_decimales rather than the round-and-format used for the other
                ' amounts.
                If comprobante.TotalPrepago > 0 Then
                    ' The helper is only created when a prepaid amount will actually be written.
                    Dim objTransformaFactura As New ProcesaFactura() 'Clase para transformar decimales
                    .WriteStartElement("cbc:PrepaidAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                    p_WriteValues(writer, objTransformaFactura.f_transformar_decimales(comprobante.TotalPrepago), "TotalPrepago", Constantes.TipoMensaje.condicional)
                    .WriteEndElement()
                End If
                ' PayableAmount is the only child of this block whose value is reported with the
                ' obligatorio message type.
                If p_ValidaNuloVacio(comprobante.ImporteTotal) = True Then
                    .WriteStartElement("cbc:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                    p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, Constantes.NUMERO_RONDEO_DECIMALES).ToString("#0.00"), "Total", Constantes.TipoMensaje.Obligatorio)
                    .WriteEndElement()
                End If
                ' Closes LegalMonetaryTotal.
                .WriteEndElement()

            End With

        Catch ex As Exception
            ' The original exception is not attached as an inner exception; only its message
            ' survives, inside the "|Proc;...Motivo;..." text.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

#Region "AGRUPACION INFORMACION DEL COMPROBANTE - DETALLE"

    ''' <summary>
    ''' Agrupa el grupo de Detalles de Comprobante
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="comprobanteDetalles"></param>
    ''' <remarks></remarks>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle), ByVal comprobante As ENComprobante)

        ' p_Genera_ImpuestoDetalles assigns this same label, so after it runs inside the loop the
        ' field still names this method.
        _strGrupo = "p_Genera_Detalles"

        ' A single ProcesaFactura instance serves every line and every decimal conversion in this
        ' method.
        Dim objTransformaFactura As New ProcesaFactura() 'Clase para transformar decimales

        Try

            ' A Nothing list writes nothing, and an empty list likewise produces no InvoiceLine.
            If comprobanteDetalles IsNot Nothing Then
                With writer
                    For Each item In comprobanteDetalles

                        ' Each detail becomes one InvoiceLine whose children are written in the
                        ' UBL sequence: ID, Note, quantity, line amount, pricing reference, line
                        ' allowances and charges, tax totals, Item, Price.
                        .WriteStartElement("cac:InvoiceLine")
                        ''Nuevo Elemento del Catalogo 01
                        p_WriteElementString(writer, item.Item, "cbc:ID", "Item", Constantes.TipoMensaje.obligatorio)
                        p_WriteElementString(writer, item.Nota, "cbc:Note", "Nota", Constantes.TipoMensaje.condicional)
                        ' The quantity carries the unit code as its attribute, and its value
                        ' passes through f_transformar_decimales.
                        .WriteStartElement("cbc:InvoicedQuantity")
                        p_WriteAtributotString(writer, item.UnidadComercial, "unitCode", "CodigoUnidad", Constantes.TipoMensaje.obligatorio)
                        p_WriteValues(writer, objTransformaFactura.f_transformar_decimales(item.Cantidad), "Cantidad", Constantes.TipoMensaje.obligatorio)
                        .WriteEndElement()

                        .WriteStartElement("cbc:LineExtensionAmount")
                        ' The line amount uses the document currency and the same round-and-format
                        ' rule as the totals.
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                        p_WriteValues(writer, Math.Round(item.Total, Constantes.NUMERO_RONDEO_DECIMALES).ToString("#0.00"), "ValorTotalPorLinea", Constantes.TipoMensaje.obligatorio)
                        .WriteEndElement()

                        ' PricingReference is always opened; when Determinante is neither 1 nor 2
                        ' it is closed with no children.
                        .WriteStartElement("cac:PricingReference")

                        ' Determinante 1 writes a single alternative price: the unit value
                        ' including IGV, with the item's own price type code.
                        If item.Determinante = 1 Then
                            .WriteStartElement("cac:AlternativeConditionPrice")
                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                            p_WriteValues(writer, objTransformaFactura.f_transformar_decimales(item.ValorVentaUnitarioIncIgv), "PrecioIgv", Constantes.TipoMensaje.obligatorio)
                            .WriteEndElement()
                            p_WriteElementString(writer, item.CodigoTipoPrecio, "cbc:PriceTypeCode", "CodigoTipoPrecio", Constantes.TipoMensaje.condicional)
                            .WriteEndElement()
                        ElseIf item.Determinante = 2 Then
                            .WriteStartElement("cac:AlternativeConditionPrice")
                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                            p_WriteValues(writer, "0.00", "PrecioIgv", Constantes.TipoMensaje.obligatorio)
                            .WriteEndElement()
                            p_WriteElementString(writer, "01", "cbc:PriceTypeCode", "CodigoTipoPrecio", Constantes.TipoMensaje.condicional)
                            .WriteEndElement()

                            .WriteStartElement("cac:AlternativeConditionPrice")
                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                            p_WriteValues(writer, objTransformaFactura.f_transformar_decimales(item.ValorVentaUnitarioIncIgv), "PrecioIgv", Constantes.TipoMensaje.condicional)
                            .WriteEndElement()
                            p_WriteElementString(writer, item.CodigoTipoPrecio, "cbc:PriceTypeCode", "CodigoTipoPrecio", Constantes.TipoMensaje.condicional)
                            .WriteEndElement()
                        End If

                        ' Closes PricingReference.
                        .WriteEndElement()

                        ' Per-line discounts and charges go after the pricing reference and before
                        ' the tax totals; a Nothing list writes none.
                        If item.DescuentoCargoDetalle IsNot Nothing Then
                            For Each det As ENDescuentoCargoDetalle In item.DescuentoCargoDetalle
                                With writer
                                    ' The three checks are joined with Or, so the block is written
                                    ' when any one of them passes.
                                    If p_ValidaNuloVacio(item.IdComprobante) _
                                        Or p_ValidaNuloVacio(det.Monto) Or p_ValidaNuloVacio(det.Indicador) _
                                         Then
                                        .WriteStartElement("cac:AllowanceCharge")
                                        .WriteStartElement("cbc:ChargeIndicator")
                                        ' Indicador 1 writes ChargeIndicator true, marking a
                                        ' charge; any other value, including 0, writes false,
                                        ' marking an allowance.
                                        If det.Indicador = 1 Then
                                            p_WriteValues(writer, "true", "IndicadorDescuentoCargoDetalle", Constantes.TipoMensaje.obligatorio)
                                        Else
                                            p_WriteValues(writer, "false", "IndicadorDescuentoCargoDetalle", Constantes.TipoMensaje.obligatorio)
                                        End If
                                        .WriteEndElement()
                                        ' An empty description leaves out the reason element.
                                        ' ToString is called on Descripcion, so the value must be
                                        ' set.
                                        If det.Descripcion.ToString.Length > 0 Then
                                            .WriteStartElement("cbc:AllowanceChargeReason")
                                            p_WriteValues(writer, det.Descripcion, "MotivoDescuentoCargoDetalle", Constantes.TipoMensaje.condicional)
                                            .WriteEndElement()
                                        End If

                                        ' The entry's own percentage overrides the line's
                                        ' PorcentajeDescuento. With PorcentajeDescuento 10 and
                                        ' Porcentaje 5 the factor is 5; with Porcentaje 0 it falls
                                        ' back to 10. When both are zero or negative, no factor is
                                        ' written.
                                        If det.Porcentaje > 0 Or item.PorcentajeDescuento > 0 Then
                                            Dim porcentaje_descuento As Double = 0.00

                                            If item.PorcentajeDescuento > 0 Then
                                                porcentaje_descuento = item.PorcentajeDescuento
                                            End If

                                            If det.Porcentaje > 0 Then
                                                porcentaje_descuento = det.Porcentaje
                                            End If

                                            If porcentaje_descuento > 0 Then
                                                ' The factor is handed over as a Double, and its
                                                ' text formatting is left to p_WriteElementString.
                                                p_WriteElementString(writer, porcentaje_descuento, "cbc:MultiplierFactorNumeric", "PorcentajeDescuento", Constantes.TipoMensaje.condicional)
                                            End If

                                        End If
                                        ' Amount is written only for a positive Monto, so an entry
                                        ' can end up holding just its ChargeIndicator and reason.
                                        If det.Monto > 0 Then
                                            .WriteStartElement("cbc:Amount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoDetalle", Constantes.TipoMensaje.obligatorio)
                                            p_WriteValues(writer, Math.Round(det.Monto, Constantes.NUMERO_RONDEO_DECIMALES).ToString("#0.00"), "MontoDescuentoCargoDetalle", Constantes.TipoMensaje.obligatorio)
                                            .WriteEndElement()
                                        End If
                                        ' Closes the AllowanceCharge for this entry.
                                        .WriteEndElement()
                                    End If
                                End With
                            Next
                        End If

                        ' The line's tax totals come from its own tax list, in the document
                        ' currency.
                        p_Genera_ImpuestoDetalles(writer, item.ComprobanteDetalleImpuestos, comprobante)

                        ' Item children follow in this order: descriptions, additional
                        ' information, brand, model, seller code, standard code, classification.
                        .WriteStartElement("cac:Item")

                        If p_ValidaNuloVacio_Cadena(item.Descripcion) Then
                            .WriteStartElement("cbc:Description")
                            ' The main description is trimmed and written as CDATA.
                            p_WriteCData(writer, item.Descripcion.Trim.ToString, "Descripcion", Constantes.TipoMensaje.obligatorio)
                            .WriteEndElement()
                        End If

                        'descripcion multilinea
                        If (item.MultiDescripcion IsNot Nothing) Then
                            ' Each non-blank extra description adds another trimmed Description
                            ' element after the main one, and blank entries are skipped.
                            If (item.MultiDescripcion.Count > 0) Then
                                For Each descripcion As String In item.MultiDescripcion
                                    If p_ValidaNuloVacio_Cadena(descripcion) Then
                                        .WriteStartElement("cbc:Description")
                                        p_WriteCData(writer, descripcion.Trim.ToString, "Descripcion", Constantes.TipoMensaje.condicional)
                                        .WriteEndElement()
                                    End If
                                Next
                            End If
                        End If

                        ' The additional information is written as CDATA without trimming.
                        If p_ValidaNuloVacio_Cadena(item.InformacionAdicional) Then 'DESCRIPCION ADICIONAL DE LA LINEA AL ITEM 
                            .WriteStartElement("cbc:AdditionalInformation")
                            p_WriteCData(writer, item.InformacionAdicional, "InformacionAdicional", Constantes.TipoMensaje.condicional)
                            .WriteEndElement()
                        End If
                        ' The outer test only skips the block when neither brand nor model is
                        ' present; inside, each one is written independently.
                        If p_ValidaNuloVacio_Cadena(item.Marca) Or p_ValidaNuloVacio_Cadena(item.Modelo) Then
                            If p_ValidaNuloVacio_Cadena(item.Marca) Then
                                .WriteStartElement("cbc:BrandName")
                                p_WriteCData(writer, item.Marca, "Marca", Constantes.TipoMensaje.condicional)
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(item.Modelo) Then
                                .WriteStartElement("cbc:ModelName")
                                p_WriteCData(writer, item.Modelo, "Modelo", Constantes.TipoMensaje.condicional)
                                .WriteEndElement()
                            End If
                        End If
                        ' Only a filled seller code produces SellersItemIdentification.
                        If p_ValidaNuloVacio_Cadena(item.Codigo) Then
                            .WriteStartElement("cac:SellersItemIdentification")
                            p_WriteElementStringNulo(writer, item.Codigo, "cbc:ID", "Codigo", Constantes.TipoMensaje.obligatorio)
                            .WriteEndElement()
                        End If

                        ' There are two exclusive forms. With an EstructuraGTIN, the ID carries it
                        ' as its schemeID attribute; without one, the GS1 code is written as a
                        ' plain ID.
                        If p_ValidaNuloVacio_Cadena(item.CodigoProductoGS1) Then
                            .WriteStartElement("cac:StandardItemIdentification")
                            If p_ValidaNuloVacio_Cadena(item.EstructuraGTIN) AndAlso p_ValidaNuloVacio_Cadena(item.CodigoProductoGS1) Then
                                .WriteStartElement("cbc:ID")
                                p_WriteAtributotString(writer, item.EstructuraGTIN, "schemeID", "schemeID", Constantes.TipoMensaje.obligatorio)
                                p_WriteValues(writer, item.CodigoProductoGS1, "CodigoProductoGS1", Constantes.TipoMensaje.obligatorio)
                                .WriteEndElement()
                            End If

                            If Not p_ValidaNuloVacio_Cadena(item.EstructuraGTIN) AndAlso p_ValidaNuloVacio_Cadena(item.CodigoProductoGS1) Then
                                p_WriteElementString(writer, item.CodigoProductoGS1, "cbc:ID", "CodigoProductoGS1", Constantes.TipoMensaje.condicional)
                            End If

                            .WriteEndElement()
                        End If

                        ' The classification code is wrapped in two nested elements, which are
                        ' closed together.
                        If p_ValidaNuloVacio_Cadena(item.CodigoProductoSunat) Then
                            .WriteStartElement("cac:CommodityClassification")
                            .WriteStartElement("cbc:ItemClassificationCode")
                            p_WriteValues(writer, item.CodigoProductoSunat, "CodigoProductoSunat", Constantes.TipoMensaje.obligatorio)
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        ' Closes cac:Item.
                        .WriteEndElement()

                        ' Price stays open through the IGV allowance and charge section below and
                        ' is closed just before the line ends, so those elements are nested inside
                        ' it.
                        .WriteStartElement("cac:Price")
                        .WriteStartElement("cbc:PriceAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                        ' The unit value passes through f_transformar_decimales, like the
                        ' quantity.
                        p_WriteValues(writer, objTransformaFactura.f_transformar_decimales(item.ValorVentaUnitario), "ValorVentaUnitario", Constantes.TipoMensaje.obligatorio)
                        .WriteEndElement()

                        ' Becomes True as soon as one IGV entry has a positive Indicador, Monto or
                        ' Porcentaje, and the scan stops at that first match.
                        Dim impuestos_IgvIvap As Boolean = False
                        If item.DescuentoCargoDetalleIGV IsNot Nothing Then
                            If item.DescuentoCargoDetalleIGV.Count > 0 Then
                                For dcd_igv As Integer = 0 To item.DescuentoCargoDetalleIGV.Count - 1
                                    If item.DescuentoCargoDetalleIGV(dcd_igv).Indicador > 0 Or item.DescuentoCargoDetalleIGV(dcd_igv).Monto > 0 Or _
                                        item.DescuentoCargoDetalleIGV(dcd_igv).Porcentaje > 0 Then
                                        impuestos_IgvIvap = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' There are two exclusive cases. With no qualifying IGV entry, a positive
                        ' DescuentoIncIgv is written as a single allowance. With one, the IGV list
                        ' is written instead and DescuentoIncIgv is ignored.
                        If item.DescuentoIncIgv > 0 Or impuestos_IgvIvap Then
                            If Not impuestos_IgvIvap Then
                                .WriteStartElement("cac:AllowanceCharge")
                                p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", Constantes.TipoMensaje.condicional)
                                .WriteStartElement("cbc:Amount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", Constantes.TipoMensaje.condicional)
                                ' DescuentoIncIgv is converted to Decimal before it goes to
                                ' f_transformar_decimales.
                                p_WriteValues(writer, objTransformaFactura.f_transformar_decimales(CType(item.DescuentoIncIgv, Decimal)), "Monto", Constantes.TipoMensaje.condicional)
                                .WriteEndElement()
                                .WriteEndElement()
                            End If

                            If impuestos_IgvIvap Then
                                ' Once the flag is set, every entry in the list is written, even
                                ' entries whose values are all zero. For example, entries
                                ' (Indicador 0, Monto 0, Porcentaje 0) and (1, 2.5, 0) give two
                                ' AllowanceCharge elements, and the first holds only
                                ' ChargeIndicator false.
                                For dcd As Integer = 0 To item.DescuentoCargoDetalleIGV.Count - 1
                                    .WriteStartElement("cac:AllowanceCharge")
                                    If item.DescuentoCargoDetalleIGV(dcd).Indicador = 1 Then
                                        p_WriteElementString(writer, "true", "cbc:ChargeIndicator", "Indicador", Constantes.TipoMensaje.condicional)
                                    Else
                                        p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", Constantes.TipoMensaje.condicional)
                                    End If
                                    ' The percentage and the amount are each written only when
                                    ' positive.
                                    If item.DescuentoCargoDetalleIGV(dcd).Porcentaje > 0 Then
                                        p_WriteElementString(writer, item.DescuentoCargoDetalleIGV(dcd).Porcentaje, "cbc:MultiplierFactorNumeric", "Porcentaje", Constantes.TipoMensaje.condicional)
                                    End If
                                    If item.DescuentoCargoDetalleIGV(dcd).Monto > 0 Then
                                        .WriteStartElement("cbc:Amount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", Constantes.TipoMensaje.condicional)
                                        p_WriteValues(writer, objTransformaFactura.f_transformar_decimales(item.DescuentoCargoDetalleIGV(dcd).Monto), "Monto", Constantes.TipoMensaje.condicional)
                                        .WriteEndElement()
                                    End If
                                    ' Closes one AllowanceCharge for each entry.
                                    .WriteEndElement()
                                Next

                            End If


                        End If

                        ' Closes cac:Price, which also encloses the allowance and charge elements
                        ' written above.
                        .WriteEndElement()

                        ' Closes the InvoiceLine.
                        .WriteEndElement()
                    Next
                End With
            End If

        Catch ex As Exception
            ' Errors from p_Genera_ImpuestoDetalles arrive already wrapped under this same label,
            ' so their message is wrapped a second time.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one TaxTotal, holding exactly one TaxSubtotal, for each tax entry of a line. Entries
    ''' that fail the checks below are skipped without any error.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As XmlTextWriter, ByVal listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos), ByVal comprobante As ENComprobante)

        ' Reuses the caller's label, so failures here are reported under p_Genera_Detalles.
        _strGrupo = "p_Genera_Detalles"

        Try

            If listaDetalleImpuestos IsNot Nothing Then
                For Each item In listaDetalleImpuestos
                    With writer

                        ' The presence checks are computed up front, and p_ValidaNuloVacio and
                        ' p_ValidaMontos decide what counts as present.
                        Dim impuesto_importetributo As Boolean = p_ValidaNuloVacio(item.ImporteTributo)
                        Dim impuestos_afectacionIgv As Boolean = p_ValidaNuloVacio(item.AfectacionIGV)
                        Dim impuesto_codigoTributo As Boolean = p_ValidaNuloVacio(item.CodigoTributo)
                        Dim impuesto_desTributo As Boolean = p_ValidaNuloVacio(item.DesTributo)
                        Dim impuesto_codigounidadTipoTributo As Boolean = p_ValidaNuloVacio(item.CodigoUN)
                        Dim impuestos_importeNulo As Boolean = p_ValidaMontos(item.ImporteTributo)
                        Dim impuestos_Isc As Boolean = p_ValidaNuloVacio(item.SistemaISC)


                        ' An entry is written only when the amount, tax code, tax name and UN code
                        ' all pass, together with at least one of AfectacionIGV or SistemaISC.
                        If impuesto_importetributo And (impuestos_afectacionIgv Or impuestos_Isc) _
                           And impuesto_codigoTributo And impuesto_desTributo And impuesto_codigounidadTipoTributo Then

                            .WriteStartElement("cac:TaxTotal")
                            ' TaxTotal and its single TaxSubtotal carry the same rounded
                            ' ImporteTributo, because each entry yields exactly one subtotal.
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                            p_WriteValues(writer, Math.Round(item.ImporteTributo, Constantes.NUMERO_RONDEO_DECIMALES).ToString("#0.00"), "Importe", Constantes.TipoMensaje.condicional)
                            .WriteEndElement()

                            .WriteStartElement("cac:TaxSubtotal")

                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", Constantes.TipoMensaje.obligatorio)
                            p_WriteValues(writer, Math.Round(item.ImporteTributo, Constantes.NUMERO_RONDEO_DECIMALES).ToString("#0.00"), "Importe", Constantes.TipoMensaje.condicional)
                            .WriteEndElement()

                            ' Percent is optional and is written only when p_ValidaMontos accepts
                            ' ImpuestoPorcentual.
                            If p_ValidaMontos(item.ImpuestoPorcentual) = True Then
                                p_WriteElementString(writer, item.ImpuestoPorcentual, "cbc:Percent", "ImpuestoPorcentual", Constantes.TipoMensaje.condicional)
                            End If

                            ' This guard and the TaxScheme guard inside it only repeat conditions
                            ' the outer check already required, so both hold whenever this point
                            ' is reached. The four closing calls at the end depend on reaching
                            ' them.
                            If (impuestos_afectacionIgv Or impuestos_Isc) And impuesto_codigoTributo And impuesto_desTributo And impuesto_codigounidadTipoTributo Then

                                .WriteStartElement("cac:TaxCategory")
                                ' ISC writes its system code as TierRange, while IGV or IVAP write
                                ' the affectation code as TaxExemptionReasonCode. Any other tax
                                ' name writes neither element.
                                If item.DesTributo = "ISC" Then
                                    p_WriteElementString(writer, item.SistemaISC, "cbc:TierRange", "AfectacionIgv", Constantes.TipoMensaje.Obligatorio)
                                Else
                                    If item.DesTributo = "IGV" Or item.DesTributo = "IVAP" Then
                                        p_WriteElementString(writer, item.AfectacionIGV, "cbc:TaxExemptionReasonCode", "AfectacionIgv", Constantes.TipoMensaje.Obligatorio)
                                    End If
                                End If
                                If impuesto_codigoTributo And impuesto_desTributo And impuesto_codigounidadTipoTributo Then
                                    .WriteStartElement("cac:TaxScheme")
                                    ' TaxScheme carries the tax code, tax name and UN type code,
                                    ' in that order.
                                    p_WriteElementString(writer, item.CodigoTributo, "cbc:ID", "CodigoTributo", Constantes.TipoMensaje.Obligatorio)
                                    p_WriteElementString(writer, item.DesTributo, "cbc:Name", "Descripcion", Constantes.TipoMensaje.Obligatorio)
                                    p_WriteElementString(writer, item.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", Constantes.TipoMensaje.Obligatorio)
                                    ' These four closes end TaxScheme, TaxCategory, TaxSubtotal
                                    ' and TaxTotal, in that order.
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()

                                End If

                            End If

                        End If

                    End With
                Next
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

End Class

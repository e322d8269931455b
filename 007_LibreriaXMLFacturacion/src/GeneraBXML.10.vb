' Writes the body of a UBL-style invoice through a shared XmlTextWriter: the document-level
' monetary totals, and for each detail line its quantity, amounts, reference prices, allowances
' and charges, taxes, item description and codes, and unit price. p_Genera_Detalles drives the
' per-line output and calls p_Genera_ImpuestoDetalles in the middle of each cac:InvoiceLine, so
' tax elements fall between the line allowances and cac:Item. p_Genera_Totales runs separately and
' writes cac:LegalMonetaryTotal. The methods only append to the writer, so the caller must have it
' positioned inside the enclosing invoice element, and on normal completion every element they
' open is closed again. All three set the shared field _strGrupo first and rewrap any exception as
' a plain Exception whose message carries that group name.
Imports System.Xml
Imports System.Xml.Schema

Imports Libreria.XML.Facturacion.ModEstandares
Imports Libreria.XML.Facturacion.ModEstandares.ModCatalogo
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Type

Partial Public Class GeneraBXML
#Region " Declaración de Variables "

#End Region

#Region " Métodos Privados "

#Region " Totales e Impuestos Generales "

    ''' <summary>
    ''' Emits one cac:LegalMonetaryTotal block. Each child amount is optional and carries the
    ''' invoice currency as its currencyID attribute. The children are written in a fixed order:
    ''' allowances, charges, prepaid, then payable.
    ''' </summary>
    Private Sub p_Genera_Totales(ByRef writer As XmlTextWriter, _
                                 ByVal comprobante As ENComprobante)

        ' The group name is set before any writing, so a failure anywhere below is reported under
        ' this method's name.
        _strGrupo = "p_Genera_Totales"

        Try

            With writer

                ''total de descuentos
                .WriteStartElement("cac:LegalMonetaryTotal")

                ' The global discount total is written only when p_ValidaNuloVacio accepts the
                ' value. Otherwise the element is left out entirely.
                If p_ValidaNuloVacio(comprobante.DescuentoGlobal) Then
                    .WriteStartElement("cbc:AllowanceTotalAmount") 'total de descuentos
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' Rounding to two places and then formatting with "#0.00" always gives two
                    ' decimals and a leading zero. For example, 1234.5 becomes "1234.50" and 0.5
                    ' becomes "0.50".
                    p_WriteValues(writer, Math.Round(comprobante.DescuentoGlobal, 2).ToString("#0.00"), "TotalDescuento", "C")
                    .WriteEndElement()
                End If

                ''total de los cargos
                If p_ValidaNuloVacio(comprobante.TotalCargo) Then
                    .WriteStartElement("cbc:ChargeTotalAmount") 'total de Cargos
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(comprobante.TotalCargo, 2).ToString("#0.00"), "TotalCargo", "C")
                    .WriteEndElement()
                End If

                ''total prepagado  
                If comprobante.TotalPrepago > 0 Then

                    ' The ProcesaFactura instance is created only when there is a prepaid amount.
                    ' That amount's text comes from f_transformar_decimales rather than the Round
                    ' and "#0.00" pattern the other totals use.
                    Dim oDatos As New ProcesaFactura

                    .WriteStartElement("cbc:PrepaidAmount") 'total Prepago al final
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, oDatos.f_transformar_decimales(comprobante.TotalPrepago), "TotalPrepago", "C")
                    .WriteEndElement()
                End If

                ''IMPORTE TOTAL
                If p_ValidaNuloVacio(comprobante.ImporteTotal) Then
                    .WriteStartElement("cbc:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, 2).ToString("#0.00"), "Total", "M")
                    .WriteEndElement()
                End If

                ' This closes cac:LegalMonetaryTotal unconditionally. If every child above was
                ' skipped, the output still contains an empty cac:LegalMonetaryTotal element.
                .WriteEndElement()

            End With

        Catch ex As Exception

            ' Only the inner message is kept, prefixed with the group name. The original exception
            ' type and stack trace do not reach the caller.
            Throw New System.Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

#Region " Detalle "

    ''' <summary>
    ''' Writes one cac:InvoiceLine per detail entry, in list order. The children come in this
    ''' sequence: ID, note, quantity, line amount, pricing reference, line allowances and charges,
    ''' taxes, item data, and price. Within each element, attributes are written before the text
    ''' value.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter, _
                                  ByVal comprobanteDetalles As List(Of ENComprobanteDetalle), _
                                  ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_Detalles"
        ' A single ProcesaFactura instance formats every quantity and unit price across all lines.
        Dim procesaFactura As New ProcesaFactura

        Try

            With writer

                ' A Nothing list writes no lines at all, and an empty list does the same.
                If Not comprobanteDetalles Is Nothing Then
                    For Each oLinea As ENComprobanteDetalle In comprobanteDetalles
                        .WriteStartElement("cac:InvoiceLine")
                        ' The line's Item value becomes the line identifier, and it is written
                        ' before any other child.
                        p_WriteElementString(writer, oLinea.Item, "cbc:ID", "Item", "M")

                        'Nota Linea
                        p_WriteElementString(writer, oLinea.Nota, "cbc:Note", "Nota", "C")

                        .WriteStartElement("cbc:InvoicedQuantity")
                        p_WriteAtributotString(writer, oLinea.UnidadComercial, "unitCode", "CodigoUnidad", "M")
                        ' The quantity text comes from f_transformar_decimales, and the unit of
                        ' measure is attached as the unitCode attribute.
                        p_WriteValues(writer, procesaFactura.f_transformar_decimales(oLinea.Cantidad), "Cantidad", "M")
                        .WriteEndElement() 'Fin InvoiceQuantity

                        .WriteStartElement("cbc:LineExtensionAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ' The line total is rounded and formatted the same way as the document
                        ' totals, for example 99.999 gives "100.00".
                        p_WriteValues(writer, Math.Round(oLinea.Total, 2).ToString("#0.00"), "ValorTotalPorLinea", "M")
                        .WriteEndElement() 'Fin cbc:LineExtensionAmount

                        ' cac:PricingReference is always opened. A Determinante other than 1 or 2
                        ' produces an empty cac:PricingReference element.
                        .WriteStartElement("cac:PricingReference") ' Precio Unitario incluye IGV
                        ' Determinante 1 writes a single alternative price: the unit price
                        ' including IGV, with the line's own price type code.
                        If oLinea.Determinante = 1 Then ' Código 1  Precio unitario (incluye el IGV)
                            .WriteStartElement("cac:AlternativeConditionPrice")
                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, procesaFactura.f_transformar_decimales(oLinea.ValorVentaUnitarioIncIgv), "PrecioIgv", "M")
                            .WriteEndElement() 'Fin cbc:PriceAmount
                            p_WriteElementString(writer, oLinea.CodigoTipoPrecio, "cbc:PriceTypeCode", "CodigoTipoPrecio", "M")

                            .WriteEndElement() 'Fin cac:AlternativeConditionPrice
                        ElseIf oLinea.Determinante = 2 Then '' Código 2 Valor referencial unitario en operaciones no onerosas(informativo)
                            ' Determinante 2 writes two alternative prices. The first is a fixed
                            ' "0.00" with type "01", and the second is the unit price including
                            ' IGV with the line's price type code.
                            .WriteStartElement("cac:AlternativeConditionPrice")

                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, "0.00", "PrecioIgv", "C")
                            .WriteEndElement() 'Fin cbc:PriceAmount

                            p_WriteElementString(writer, "01", "cbc:PriceTypeCode", "CodigoTipoPrecio", "M")

                            .WriteEndElement() 'Fin cac:AlternativeConditionPrice
                            '' Inicio cac:AlternativeConditionPrice para CodigoTipoPrecio=02
                            .WriteStartElement("cac:AlternativeConditionPrice")
                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, procesaFactura.f_transformar_decimales(oLinea.ValorVentaUnitarioIncIgv), "PrecioIgv", "M")
                            .WriteEndElement() 'Fin cbc:PriceAmount
                            p_WriteElementString(writer, oLinea.CodigoTipoPrecio, "cbc:PriceTypeCode", "CodigoTipoPrecio", "M")

                            .WriteEndElement() 'Fin cac:AlternativeConditionPrice
                        End If
                        .WriteEndElement() 'Fin cac:PricingReference

                        '******************INICIA DESCUENTOS LÍNEA
                        If Not oLinea.DescuentoCargoDetalle Is Nothing Then
                            ' Each entry in DescuentoCargoDetalle may produce its own
                            ' cac:AllowanceCharge inside this invoice line.
                            For Each oDsctoDet In oLinea.DescuentoCargoDetalle
                                With writer
                                    ' VB's Or evaluates all three checks. An entry is written when
                                    ' p_ValidaNuloVacio accepts any one of the line's
                                    ' IdComprobante, the entry's Monto or its Indicador.
                                    If p_ValidaNuloVacio(oLinea.IdComprobante) _
                                        Or p_ValidaNuloVacio(oDsctoDet.Monto) _
                                        Or p_ValidaNuloVacio(oDsctoDet.Indicador) Then

                                        .WriteStartElement("cac:AllowanceCharge")

                                        .WriteStartElement("cbc:ChargeIndicator")
                                        ' Only Indicador 1 is written as "true", meaning a charge.
                                        ' Every other value, including 0, is written as "false",
                                        ' meaning a discount.
                                        If oDsctoDet.Indicador = 1 Then
                                            p_WriteValues(writer, "true", "IndicadorDescuentoCargoDetalle", "M")
                                        Else
                                            p_WriteValues(writer, "false", "IndicadorDescuentoCargoDetalle", "M")
                                        End If

                                        .WriteEndElement() 'Fin cbc:ChargeIndicator

                                        ' A Descripcion that is Nothing or empty writes no
                                        ' AllowanceChargeReason element.
                                        If oDsctoDet.Descripcion IsNot Nothing AndAlso oDsctoDet.Descripcion.ToString.Length > 0 Then
                                            .WriteStartElement("cbc:AllowanceChargeReason")
                                            p_WriteValues(writer, oDsctoDet.Descripcion, "MotivoDescuentoCargoDetalle", "C")
                                            .WriteEndElement() 'Fin cbc:AllowanceChargeReason
                                        End If

                                        ' The entry's own percentage takes precedence over the
                                        ' line's PorcentajeDescuento. For example, a line at 10
                                        ' with an entry at 5 writes 5; the same line with an entry
                                        ' at 0 writes 10.
                                        If oDsctoDet.Porcentaje > 0 Or oLinea.PorcentajeDescuento > 0 Then
                                            Dim dblPorcentaje As Double = 0
                                            If oLinea.PorcentajeDescuento > 0 Then dblPorcentaje = oLinea.PorcentajeDescuento
                                            If oDsctoDet.Porcentaje > 0 Then dblPorcentaje = oDsctoDet.Porcentaje

                                            If dblPorcentaje > 0 Then
                                                p_WriteElementString(writer, dblPorcentaje, "cbc:MultiplierFactorNumeric", "PorcentajeDescuento", "C")
                                            End If
                                        End If

                                        ' A Monto of zero or less writes no cbc:Amount. The
                                        ' cac:AllowanceCharge element is still emitted when the
                                        ' condition at its start passed.
                                        If oDsctoDet.Monto > 0 Then
                                            .WriteStartElement("cbc:Amount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoDetalle", "M")
                                            p_WriteValues(writer, Math.Round(oDsctoDet.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoDetalle", "M")

                                            .WriteEndElement() 'Fin cbc:Amount
                                        End If

                                        ' This closes the cac:AllowanceCharge opened for the
                                        ' current entry, so each accepted entry yields exactly one
                                        ' balanced block.
                                        .WriteEndElement() 'Fin Allowance
                                    End If
                                End With
                            Next

                        End If
                        '---------------------FIN  DESCUENTOS LÍNEA

                        '------------INICIO IMPUESTOS: Código 1000      
                        p_Genera_ImpuestoDetalles(writer, oLinea.ComprobanteDetalleImpuestos, comprobante)
                        '------------FIN IMPUESTOS:  Código 1000

                        '''' --------------------------------  INICIO DESCRIPCIÓN Y CODIGOS
                        .WriteStartElement("cac:Item")

                        ' The main description is trimmed and written as CDATA, so characters such
                        ' as < and & need no escaping.
                        If p_ValidaNuloVacio_Cadena(oLinea.Descripcion) Then
                            .WriteStartElement("cbc:Description")
                            p_WriteCData(writer, oLinea.Descripcion.Trim.ToString, "Descripcion", "M")
                            .WriteEndElement() 'Fin cbc:Description
                        End If

                        ' Extra descriptions are appended as further cbc:Description siblings,
                        ' each trimmed. Blank entries are skipped.
                        If Not oLinea.MultiDescripcion Is Nothing Then

                            If oLinea.MultiDescripcion.Count > 0 Then
                                For Each i As String In oLinea.MultiDescripcion
                                    If p_ValidaNuloVacio_Cadena(i) Then
                                        .WriteStartElement("cbc:Description")
                                        p_WriteCData(writer, i.Trim.ToString, "Descripcion", "C")
                                        .WriteEndElement() 'Fin cbc:Description
                                    End If
                                Next
                            End If
                        End If

                        ' Unlike the descriptions, the additional information is written as CDATA
                        ' without trimming.
                        If p_ValidaNuloVacio_Cadena(oLinea.InformacionAdicional) Then
                            .WriteStartElement("cbc:AdditionalInformation")
                            p_WriteCData(writer, oLinea.InformacionAdicional, "InformacionAdicional", "C")
                            .WriteEndElement()
                        End If

                        ' The brand is written as CDATA without trimming.
                        If p_ValidaNuloVacio_Cadena(oLinea.Marca) Then
                            .WriteStartElement("cbc:BrandName")
                            p_WriteCData(writer, oLinea.Marca, "Marca", "C")
                            .WriteEndElement() 'Fin cac:BrandName
                        End If

                        ' The model is written as CDATA without trimming.
                        If p_ValidaNuloVacio_Cadena(oLinea.Modelo) Then
                            .WriteStartElement("cbc:ModelName")
                            p_WriteCData(writer, oLinea.Modelo, "Modelo", "C")
                            .WriteEndElement() 'Fin cac:ModelName
                        End If

                        ' The seller's item code is wrapped in cac:SellersItemIdentification only
                        ' when the code passes p_ValidaNuloVacio_Cadena.
                        If p_ValidaNuloVacio_Cadena(oLinea.Codigo) Then
                            .WriteStartElement("cac:SellersItemIdentification")
                            p_WriteElementStringNulo(writer, oLinea.Codigo, "cbc:ID", "Codigo", "M")
                            .WriteEndElement() '#Fin cbc: cac:SellersItemIdentification
                        End If

                        ' cac:StandardItemIdentification is opened only when a GS1 product code is
                        ' present.
                        If p_ValidaNuloVacio_Cadena(oLinea.CodigoProductoGS1) Then
                            .WriteStartElement("cac:StandardItemIdentification")

                            ' With a GTIN structure, the code is written as an ID carrying that
                            ' structure in its schemeID attribute.
                            If p_ValidaNuloVacio_Cadena(oLinea.EstructuraGTIN) _
                            AndAlso p_ValidaNuloVacio_Cadena(oLinea.CodigoProductoGS1) Then
                                .WriteStartElement("cbc:ID")

                                p_WriteAtributotString(writer, oLinea.EstructuraGTIN, "schemeID", _
                                "schemeID", "M")

                                p_WriteValues(writer, oLinea.CodigoProductoGS1, "CodigoProductoGS1", _
                                "M")

                                .WriteEndElement() 'Fin cbc:ID
                            End If

                            ' Without a GTIN structure, a plain ID is written. Because the two
                            ' conditions differ only on EstructuraGTIN, exactly one ID is written
                            ' inside the element.
                            If Not p_ValidaNuloVacio_Cadena(oLinea.EstructuraGTIN) _
                            AndAlso p_ValidaNuloVacio_Cadena(oLinea.CodigoProductoGS1) Then

                                p_WriteElementString(writer, oLinea.CodigoProductoGS1, "cbc:ID", _
                                "CodigoProductoGS1", "C")

                            End If
                            .WriteEndElement() 'Fin cac:StandardItemIdentification
                        End If

                        ' The product classification code is nested two levels deep, in
                        ' cac:CommodityClassification and then cbc:ItemClassificationCode. Both
                        ' levels are closed right after it.
                        If p_ValidaNuloVacio_Cadena(oLinea.CodigoProductoSunat) Then
                            .WriteStartElement("cac:CommodityClassification")
                            .WriteStartElement("cbc:ItemClassificationCode")

                            p_WriteValues(writer, oLinea.CodigoProductoSunat, "CodigoProductoSunat", _
                            "C")

                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        ' This closes cac:Item. Every optional child above opens and closes its
                        ' own element inside its If, so skipping any of them keeps the nesting
                        ' balanced.
                        .WriteEndElement()
                        '''' ----------------------------- FIN DESCRIPCION

                        '............INICIO Valor de VENTA UNITARIO
                        .WriteStartElement("cac:Price")
                        ' cac:Price is opened here and stays open until after the item-level
                        ' allowances and charges below. Those allowances and charges are therefore
                        ' nested inside it.
                        .WriteStartElement("cbc:PriceAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, procesaFactura.f_transformar_decimales(oLinea.ValorVentaUnitario), "ValorVentaUnitario", "M")

                        .WriteEndElement() 'Fin cbc:PriceAmount
                        '............FIN Valor de VENTA UNITARIO

                        'Descuentos Globales por ITEM  
                        'cac:AllowanceCharge 
                        Dim existeIGV As Boolean = False

                        ' Scans DescuentoCargoDetalleIGV to decide whether the detailed list or
                        ' the single DescuentoIncIgv amount drives the allowances written under
                        ' cac:Price.
                        If Not oLinea.DescuentoCargoDetalleIGV Is Nothing Then
                            If oLinea.DescuentoCargoDetalleIGV.Count > 0 Then
                                For i As Integer = 0 To oLinea.DescuentoCargoDetalleIGV.Count - 1
                                    ' The first entry with a positive Indicador, Monto or
                                    ' Porcentaje marks the list as usable, and the scan stops
                                    ' there.
                                    If oLinea.DescuentoCargoDetalleIGV(i).Indicador > 0 _
                                    Or oLinea.DescuentoCargoDetalleIGV(i).Monto > 0 _
                                    Or oLinea.DescuentoCargoDetalleIGV(i).Porcentaje > 0 Then
                                        existeIGV = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ''Añadido el 22 Enero
                        If oLinea.DescuentoIncIgv > 0 Or existeIGV Then

                            ' With no usable list entry, a single discount is written from
                            ' DescuentoIncIgv. For example, DescuentoIncIgv 5 with an empty list
                            ' writes one cac:AllowanceCharge marked "false" with amount 5.
                            If Not existeIGV Then
                                .WriteStartElement("cac:AllowanceCharge")

                                p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", "C")

                                .WriteStartElement("cbc:Amount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                p_WriteValues(writer, procesaFactura.f_transformar_decimales(oLinea.DescuentoIncIgv), "Monto", "C")
                                .WriteEndElement() 'Fin Amount

                                .WriteEndElement() 'Fin Allowance
                            End If

                            ' Once any entry is usable, every entry in the list gets its own
                            ' cac:AllowanceCharge, including entries whose fields are all zero,
                            ' and DescuentoIncIgv is ignored. An all-zero entry writes only a
                            ' "false" charge indicator.
                            If existeIGV Then
                                For d As Integer = 0 To oLinea.DescuentoCargoDetalleIGV.Count - 1
                                    .WriteStartElement("cac:AllowanceCharge")

                                    ' As with the line allowances, only Indicador 1 is written as
                                    ' "true".
                                    If oLinea.DescuentoCargoDetalleIGV(d).Indicador = 1 Then
                                        p_WriteElementString(writer, "true", "cbc:ChargeIndicator", "Indicador", "C")
                                    Else
                                        p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", "C")
                                    End If

                                    If oLinea.DescuentoCargoDetalleIGV(d).Porcentaje > 0 Then
                                        p_WriteElementString(writer, oLinea.DescuentoCargoDetalleIGV(d).Porcentaje, "cbc:MultiplierFactorNumeric", "Porcentaje", "C")
                                    End If

                                    If oLinea.DescuentoCargoDetalleIGV(d).Monto > 0 Then

                                        .WriteStartElement("cbc:Amount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                        p_WriteValues(writer, procesaFactura.f_transformar_decimales(oLinea.DescuentoCargoDetalleIGV(d).Monto), "Monto", "C")
                                        .WriteEndElement() 'Fin Amount


                                    End If
                                    ' This closes each per-entry cac:AllowanceCharge before the
                                    ' loop moves on to the next entry.
                                    .WriteEndElement() 'Fin Allowance
                                Next
                            End If
                        End If
                        ' Closing cac:Price here is what places all the allowances written above
                        ' inside the price element.
                        .WriteEndElement() 'Fin cac:Price
                        ' cac:InvoiceLine closes last, after its price block, so each line is
                        ' fully balanced before the next one starts.
                        .WriteEndElement() 'Fin cac:InvoiceLine
                    Next
                End If

            End With

        Catch ex As Exception
            ' p_Genera_ImpuestoDetalles overwrites _strGrupo with its own name. A failure inside
            ' it, or later in the same line, is therefore reported under that name. Its own
            ' wrapped message gets wrapped a second time here.
            Throw New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

#Region " Impuestos "

    ''' <summary>
    ''' Writes one cac:TaxTotal, containing one cac:TaxSubtotal, for each tax entry of a line that
    ''' has all of its required fields. An entry missing any required field is skipped silently.
    ''' Both levels carry the same rounded tax amount.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As XmlTextWriter, _
                                          ByVal listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos), _
                                          ByVal comprobante As ENComprobante)

        'IMPUESTOS Y TOTALES POR ITEM
        'cbc:TaxAmount
        'cac:TaxSubTotal
        'cbc:TaxableAmount
        'cbc:TaxAmount
        'cbc:Percent
        'cac:TaxCategory
        'cbc:TierRange: ISC (Sistema de impuesto)
        'cbc:TaxExemptionReasonCode: IGV (Tipo de afectación)
        'cac:TaxScheme          
        'cbc:ID:Codigo de tributo
        'cbc:Name:Descripcion del tributo
        _strGrupo = "p_Genera_ImpuestoDetalles"

        ' The group name set just above is what this method's catch reports. It also stays in
        ' _strGrupo for the caller once this method returns.
        Try
            ' A Nothing tax list writes nothing, and the line continues with cac:Item.
            If Not listaDetalleImpuestos Is Nothing Then
                For Each oTax As ENComprobanteDetalleImpuestos In listaDetalleImpuestos

                    With writer

                        ' Each field is checked once, and the flags are reused by the nested
                        ' conditions below.
                        Dim etiquetaImporteTotal As Boolean = p_ValidaNuloVacio(oTax.ImporteTributo)
                        Dim etiquetaAfectacionIgv As Boolean = p_ValidaNuloVacio(oTax.AfectacionIGV)
                        Dim etiquetaCodigoTributo As Boolean = p_ValidaNuloVacio(oTax.CodigoTributo)
                        Dim etiquetaSistemaISC As Boolean = p_ValidaNuloVacio(oTax.SistemaISC) ''Añadido el 22 Enero
                        Dim etiquetaDescripcion As Boolean = p_ValidaNuloVacio(oTax.DesTributo)
                        Dim etiquetaCodigoUN As Boolean = p_ValidaNuloVacio(oTax.CodigoUN)

                        p_ValidaMontos(oTax.ImporteTributo)

                        ' All of the following must pass before anything is written for the entry:
                        ' tax amount, tax code, tax name and UN code, plus either the IGV
                        ' affectation or the ISC system.
                        If etiquetaImporteTotal And (etiquetaAfectacionIgv Or etiquetaSistemaISC) _
                        And etiquetaCodigoTributo And etiquetaDescripcion _
                        And etiquetaCodigoUN Then

                            ' Each accepted tax entry gets its own cac:TaxTotal, so a line taxed
                            ' with both IGV and ISC holds two of them.
                            .WriteStartElement("cac:TaxTotal")

                            ' The total-level tax amount is rounded and formatted with "#0.00",
                            ' for example 18 gives "18.00".
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M-")
                            p_WriteValues(writer, Math.Round(oTax.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")


                            .WriteEndElement()

                            'CAC:TAXSUBTOTAL
                            .WriteStartElement("cac:TaxSubtotal")
                            ' The subtotal repeats the same rounded amount, because each
                            ' cac:TaxTotal holds exactly one subtotal.
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(oTax.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()

                            ' The rate is written only when p_ValidaMontos accepts it. Otherwise
                            ' cbc:Percent is left out.
                            If p_ValidaMontos(oTax.ImpuestoPorcentual) Then
                                p_WriteElementString(writer, oTax.ImpuestoPorcentual, "cbc:Percent", "ImpuestoPorcentual", "C")
                            End If

                            'CAC:TAXCATEGORY
                            If (etiquetaAfectacionIgv Or etiquetaSistemaISC) _
                            And etiquetaCodigoTributo And etiquetaDescripcion _
                            And etiquetaCodigoUN Then

                                .WriteStartElement("cac:TaxCategory")

                                ' The name comparison chooses the child element. ISC writes the
                                ' ISC system as cbc:TierRange, IGV or IVAP write the affectation
                                ' as cbc:TaxExemptionReasonCode, and any other name writes
                                ' neither.
                                If oTax.DesTributo = "ISC" Then
                                    p_WriteElementString(writer, oTax.SistemaISC, "cbc:TierRange", "AfectacionIgv", "M")
                                Else
                                    If oTax.DesTributo = "IGV" Or oTax.DesTributo = "IVAP" Then
                                        p_WriteElementString(writer, oTax.AfectacionIGV, "cbc:TaxExemptionReasonCode", "AfectacionIgv", "M")
                                    End If
                                End If

                                'CAC:TAXCATEGORY->CAC:TAXSCHEME
                                If etiquetaCodigoTributo And etiquetaDescripcion _
                                   And etiquetaCodigoUN Then

                                    ' The tax scheme carries the tax code, its name and the UN tax
                                    ' type code, in that order.
                                    .WriteStartElement("cac:TaxScheme")

                                    p_WriteElementString(writer, oTax.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                                    p_WriteElementString(writer, oTax.DesTributo, "cbc:Name", "Descripcion", "M")
                                    p_WriteElementString(writer, oTax.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                    ' These four end calls close cac:TaxScheme, cac:TaxCategory,
                                    ' cac:TaxSubtotal and cac:TaxTotal in turn. They sit inside
                                    ' conditions that the opening condition already guarantees. If
                                    ' either inner condition is changed on its own, the subtotal
                                    ' and total would be left unclosed.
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
            ' As in the other methods, only the message is carried forward, prefixed with this
            ' method's group name.
            Throw New System.Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region


#End Region


End Class

' Writes sections of a UBL credit note into one XmlTextWriter: header allowances and charges with
' document tax totals, the legal monetary totals, one cac:CreditNoteLine per detail, and despatch
' and additional document references. Each method keeps a local alias writerd that points to the
' same writer object, so elements it opens and values written through the p_Write helpers land in
' one stream. Every start element therefore needs its matching end in the same branch. Each method
' stores its own name in the shared _strGrupo field first. Any exception is rethrown as a new
' Exception whose message has the form "|Grupo;<name> Motivo;<original message>", without the
' original exception attached.
Imports System.Xml
Imports log4net
Imports Libreria.XML.Facturacion.ModUtil
Partial Public Class GeneraNCXML


    ''' <summary>
    ''' Calls p_Genera_TipoCambio first, then writes one cac:AllowanceCharge per header discount or
    ''' charge, then one cac:TaxTotal per qualifying global tax. If listaImpuestoGlobales is
    ''' Nothing, the For Each throws; the error is caught and rewrapped with this group name.
    ''' </summary>
    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, ByVal listaImpuestoGlobales As List(Of ENComprobanteImpuestos), ByVal comprobante As ENComprobante)
        Dim bolImporteExplicito As Boolean
        Dim bolImporteTributo As Boolean
        Dim bolCodigoTributo As Boolean
        Dim bolDesTributo As Boolean
        Dim bolCodigoUN As Boolean
        Dim bolMontoImpuesto As Boolean
        Dim bolMontoBase As Boolean
        Dim oENDatoSunat As ENDescuentoCargoCabecera
        Dim oListaDatoSunat As List(Of ENDescuentoCargoCabecera)
        Dim writerd As XmlTextWriter

        ' Set before any writing so the wrapped error message names this method.
        _strGrupo = "p_Genera_ImpuestoGlobales"
        Try
            p_Genera_TipoCambio(writer, comprobante)

            ' A Nothing DescuentoCargoCabecera skips the allowance block entirely, and the tax
            ' totals are still written.
            If comprobante.DescuentoCargoCabecera IsNot Nothing Then
                oListaDatoSunat = comprobante.DescuentoCargoCabecera
                For Each oENDatoSunat In oListaDatoSunat
                    ' writerd is a second reference to the same writer, not a copy, so a start
                    ' element opened here closes through the same object that p_WriteValues writes
                    ' into.
                    writerd = writer

                    ' VB Or does not short-circuit, so all three checks run. The block is written
                    ' when any one of IdComprobante, Monto or Indicador passes p_ValidaNuloVacio.
                    If p_ValidaNuloVacio(oENDatoSunat.IdComprobante) = True Or p_ValidaNuloVacio(oENDatoSunat.Monto) = True Or p_ValidaNuloVacio(oENDatoSunat.Indicador) = True Then
                        writerd.WriteStartElement("cac:AllowanceCharge")
                        writerd.WriteStartElement("cbc:ChargeIndicator")
                        ' Only an Indicador of exactly 1 writes "true"; 0, 2 or any other value
                        ' writes "false".
                        If oENDatoSunat.Indicador = 1 Then
                            p_WriteValues(writer, "true", "IndicadorDescuentoCargoCabecera", "M")
                        Else
                            p_WriteValues(writer, "false", "IndicadorDescuentoCargoCabecera", "M")
                        End If
                        writerd.WriteEndElement()

                        ' The reason element is written only for a Descripcion that is set and
                        ' not empty.
                        If oENDatoSunat.Descripcion IsNot Nothing AndAlso oENDatoSunat.Descripcion.ToString.Length > 0 Then
                            writerd.WriteStartElement("cbc:AllowanceChargeReason")
                            p_WriteValues(writer, oENDatoSunat.Descripcion, "MotivoDescuentoCargoCabecera", "C")
                            writerd.WriteEndElement()
                        End If

                        writerd.WriteStartElement("cbc:Amount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoCabecera", "M")
                        ' Rounds to two places and formats with "#0.00", which keeps at least one
                        ' integer digit: 0.456 becomes "0.46" and 7.5 becomes "7.50".
                        p_WriteValues(writer, Math.Round(oENDatoSunat.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoCabecera", "M")
                        writerd.WriteEndElement()

                        ' Closes cac:AllowanceCharge, which was opened at the start of this block.
                        writerd.WriteEndElement()
                    End If
                    ' Clears only the local alias; the caller's writer stays open.
                    writerd = Nothing
                Next
            End If

            ' Each tax first needs CodigoTributo, DesTributo and CodigoUN to pass
            ' p_ValidaNuloVacio. The amount checks then differ by branch.
            For Each oENImpuesto As ENComprobanteImpuestos In listaImpuestoGlobales
                writerd = writer
                bolImporteExplicito = p_ValidaNuloVacio(oENImpuesto.ImporteExplicito)
                bolImporteTributo = p_ValidaNuloVacio(oENImpuesto.ImporteTributo)
                bolCodigoTributo = p_ValidaNuloVacio(oENImpuesto.CodigoTributo)
                bolDesTributo = p_ValidaNuloVacio(oENImpuesto.DesTributo)
                bolCodigoUN = p_ValidaNuloVacio(oENImpuesto.CodigoUN)
                ' p_ValidaMontos results are used only by the non-IGV branch below. An IGV entry
                ' is written even when its amounts fail this check.
                bolMontoImpuesto = p_ValidaMontos(oENImpuesto.ImporteExplicito)
                bolMontoBase = p_ValidaMontos(oENImpuesto.ImporteTributo)

                If bolCodigoTributo = True And bolDesTributo = True And bolCodigoUN = True Then
                    ' Equals is an exact, case-sensitive comparison, so "igv" or "IGV " take this
                    ' non-IGV path and must also pass both p_ValidaMontos checks.
                    If oENImpuesto.DesTributo.ToString.Equals("IGV") = False And bolMontoImpuesto = True And bolImporteExplicito = True And bolMontoBase = True And bolImporteTributo = True Then
                        writerd.WriteStartElement("cac:TaxTotal")


                        ' The outer TaxAmount carries ImporteTributo, while the subtotal below
                        ' carries ImporteExplicito; both are rounded to two places.
                        writerd.WriteStartElement("cbc:TaxAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(oENImpuesto.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                        writerd.WriteEndElement()

                        writerd.WriteStartElement("cac:TaxSubtotal")
                        writerd.WriteStartElement("cbc:TaxAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(oENImpuesto.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                        writerd.WriteEndElement()

                        ' A percentage of zero or less is left out instead of being written as 0.
                        If oENImpuesto.Porcentaje > 0 Then
                            p_WriteElementString(writer, oENImpuesto.Porcentaje, "cbc:Percent", "Porcentaje", "C")
                        End If

                        writerd.WriteStartElement("cac:TaxCategory")
                        writerd.WriteStartElement("cac:TaxScheme")

                        ' ID, Name and TaxTypeCode go inside cac:TaxScheme, which is nested in
                        ' cac:TaxCategory.
                        p_WriteElementString(writer, oENImpuesto.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                        p_WriteElementString(writer, oENImpuesto.DesTributo, "cbc:Name", "Descripcion", "M")
                        p_WriteElementString(writer, oENImpuesto.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                        ' These four ends close TaxScheme, TaxCategory, TaxSubtotal and TaxTotal,
                        ' in that order.
                        writerd.WriteEndElement()
                        writerd.WriteEndElement()
                        writerd.WriteEndElement()
                        writerd.WriteEndElement()

                    ElseIf oENImpuesto.DesTributo.ToString.Equals("IGV") = True And bolImporteExplicito = True And bolImporteTributo = True Then
                        writerd.WriteStartElement("cac:TaxTotal")


                        writerd.WriteStartElement("cbc:TaxAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(oENImpuesto.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                        writerd.WriteEndElement()

                        writerd.WriteStartElement("cac:TaxSubtotal")
                        writerd.WriteStartElement("cbc:TaxAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(oENImpuesto.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                        writerd.WriteEndElement()

                        If oENImpuesto.Porcentaje > 0 Then
                            p_WriteElementString(writer, oENImpuesto.Porcentaje, "cbc:Percent", "Porcentaje", "C")
                        End If

                        writerd.WriteStartElement("cac:TaxCategory")
                        writerd.WriteStartElement("cac:TaxScheme")
                        p_WriteElementString(writer, oENImpuesto.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                        p_WriteElementString(writer, oENImpuesto.DesTributo, "cbc:Name", "Descripcion", "M")
                        p_WriteElementString(writer, oENImpuesto.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                        writerd.WriteEndElement()
                        writerd.WriteEndElement()
                        writerd.WriteEndElement()
                        writerd.WriteEndElement()
                    End If
                End If
                ' Clears the local alias for this tax before the next entry reassigns it.
                writerd = Nothing
            Next
        Catch ex As Exception
            ' A new Exception is raised with only the message text, so the original type and stack
            ' trace are not carried.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always writes a cac:LegalMonetaryTotal element, even when every optional child below is
    ''' skipped. The children follow a fixed order: allowance total, charge total, prepaid amount,
    ''' payable amount.
    ''' </summary>
    Private Sub p_Genera_Totales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Dim writerd As XmlTextWriter

        _strGrupo = "p_Genera_Totales"
        Try
            writerd = writer

            writerd.WriteStartElement("cac:LegalMonetaryTotal")

            If p_ValidaNuloVacio(comprobante.DescuentoGlobal) = True Then
                writerd.WriteStartElement("cbc:AllowanceTotalAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                ' Writes the rounded value directly through the writer instead of through
                ' p_WriteValues, unlike the prepaid and payable amounts.
                writerd.WriteValue(Math.Round(comprobante.DescuentoGlobal, 2).ToString("#0.00"))
                writerd.WriteEndElement()
            End If

            If p_ValidaNuloVacio(comprobante.TotalCargo) = True Then
                writerd.WriteStartElement("cbc:ChargeTotalAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                writerd.WriteValue(Math.Round(comprobante.TotalCargo, 2).ToString("#0.00"))
                writerd.WriteEndElement()
            End If

            ' Uses a plain greater-than-zero test rather than p_ValidaNuloVacio, so a zero or
            ' negative TotalPrepago writes no PrepaidAmount.
            If comprobante.TotalPrepago > 0 Then
                Dim objFactura As New ProcesaFactura
                writerd.WriteStartElement("cbc:PrepaidAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ' The prepaid value is formatted by ProcesaFactura.f_transformar_decimales rather
                ' than by Math.Round with "#0.00".
                p_WriteValues(writer, objFactura.f_transformar_decimales(comprobante.TotalPrepago), "TotalPrepago", "C")
                writerd.WriteEndElement()
            End If

            If p_ValidaNuloVacio(comprobante.ImporteTotal) = True Then
                writerd.WriteStartElement("cbc:PayableAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, 2).ToString("#0.00"), "Total", "M")
                writerd.WriteEndElement()
            End If
            ' Closes cac:LegalMonetaryTotal.
            writerd.WriteEndElement()
            writerd = Nothing
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one cac:CreditNoteLine per detail: ID, note, quantity, line amount, pricing
    ''' reference, line taxes through p_Genera_ImpuestoDetalles, item data, and price. Quantities
    ''' and unit prices go through ProcesaFactura.f_transformar_decimales, while line totals are
    ''' rounded to two places.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle), ByVal comprobante As ENComprobante)
        Dim oEntDecimales As New ProcesaFactura
        _strGrupo = "p_Genera_Detalles"
        Dim objFactura As ProcesaFactura
        Dim writerd As XmlTextWriter

        Try
            objFactura = New ProcesaFactura

            writerd = writer

            For Each comprobanteDetalle As ENComprobanteDetalle In comprobanteDetalles
                ' Exit For ends the whole loop, so no line after the first Nothing entry is
                ' written.
                If comprobanteDetalle Is Nothing Then
                    Exit For
                End If

                writerd.WriteStartElement("cac:CreditNoteLine")

                p_WriteElementString(writer, comprobanteDetalle.Item, "cbc:ID", "Item", "M")
                p_WriteElementString(writer, comprobanteDetalle.Nota, "cbc:Note", "Nota", "C")
                ' A quantity is written only when both Cantidad and UnidadComercial pass; the unit
                ' becomes the unitCode attribute.
                If p_ValidaNuloVacio(comprobanteDetalle.Cantidad) = True And p_ValidaNuloVacio(comprobanteDetalle.UnidadComercial) = True Then
                    writerd.WriteStartElement("cbc:CreditedQuantity")

                    p_WriteAtributotString(writer, comprobanteDetalle.UnidadComercial, "unitCode", "CodigoUnidad", "M")
                    p_WriteValues(writer, objFactura.f_transformar_decimales(comprobanteDetalle.Cantidad), "Cantidad", "M")
                    writerd.WriteEndElement()
                End If

                If p_ValidaNuloVacio(comprobanteDetalle.Total) = True Then
                    writerd.WriteStartElement("cbc:LineExtensionAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(comprobanteDetalle.Total, 2).ToString("#0.00"), "Total", "M")
                    writerd.WriteEndElement()
                End If

                ' The outer test passes if either field passes. The inner test still needs a
                ' nonzero ValorVentaUnitarioIncIgv, so a set CodigoTipoPrecio alone does not
                ' produce a pricing reference.
                If p_ValidaNuloVacio(comprobanteDetalle.ValorVentaUnitarioIncIgv) = True Or p_ValidaNuloVacio(comprobanteDetalle.CodigoTipoPrecio) = True Then
                    If comprobanteDetalle.ValorVentaUnitarioIncIgv <> 0 Then
                        writerd.WriteStartElement("cac:PricingReference")
                        ' Determinante 1 writes one alternative price. With 2, two are written: a
                        ' fixed 0.00 with type "01", then the real price with CodigoTipoPrecio.
                        ' For example, price 11.8 with code "02" gives 0.00/"01" followed by the
                        ' transformed 11.8/"02". Any other Determinante leaves
                        ' cac:PricingReference empty.
                        If comprobanteDetalle.Determinante = 1 Then
                            writerd.WriteStartElement("cac:AlternativeConditionPrice")
                            If p_ValidaNuloVacio(comprobanteDetalle.ValorVentaUnitarioIncIgv) = True Then
                                writerd.WriteStartElement("cbc:PriceAmount")

                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                                p_WriteValues(writer, objFactura.f_transformar_decimales(comprobanteDetalle.ValorVentaUnitarioIncIgv), "PrecioIgv", "C")

                                writerd.WriteEndElement()
                            End If
                            p_WriteElementString(writer, comprobanteDetalle.CodigoTipoPrecio, "cbc:PriceTypeCode", "CodigoTipoPrecio", "C")
                            writerd.WriteEndElement()

                        ElseIf comprobanteDetalle.Determinante = 2 Then
                            writerd.WriteStartElement("cac:AlternativeConditionPrice")

                            writerd.WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, "0.00", "PrecioIgv", "C")
                            writerd.WriteEndElement()

                            p_WriteElementString(writer, "01", "cbc:PriceTypeCode", "CodigoTipoPrecio", "C")
                            writerd.WriteEndElement()

                            writerd.WriteStartElement("cac:AlternativeConditionPrice")

                            If p_ValidaNuloVacio(comprobanteDetalle.ValorVentaUnitarioIncIgv) = True Then
                                writerd.WriteStartElement("cbc:PriceAmount")

                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                                p_WriteValues(writer, objFactura.f_transformar_decimales(comprobanteDetalle.ValorVentaUnitarioIncIgv), "PrecioIgv", "C")

                                writerd.WriteEndElement()
                            End If

                            p_WriteElementString(writer, comprobanteDetalle.CodigoTipoPrecio, "cbc:PriceTypeCode", "CodigoTipoPrecio", "C")
                            writerd.WriteEndElement()

                        End If
                        ' Closes cac:PricingReference.
                        writerd.WriteEndElement()
                    End If
                End If


                ' Line taxes are written here, after the pricing reference and before cac:Item,
                ' which fixes their position in the line.
                p_Genera_ImpuestoDetalles(writer, comprobanteDetalle.ComprobanteDetalleImpuestos, comprobante)

                ' The Item block opens if Descripcion passes p_ValidaNuloVacio or Codigo passes
                ' p_ValidaNuloVacio_Cadena. Inside, each child has its own string check, so the
                ' block can open yet write few children.
                If p_ValidaNuloVacio(comprobanteDetalle.Descripcion) = True Or p_ValidaNuloVacio_Cadena(comprobanteDetalle.Codigo) = True Then
                    writerd.WriteStartElement("cac:Item")

                    If p_ValidaNuloVacio_Cadena(comprobanteDetalle.Descripcion) = True Then
                        writerd.WriteStartElement("cbc:Description")
                        ' The description is trimmed and written as CDATA, so markup characters in
                        ' it need no escaping.
                        p_WriteCData(writer, comprobanteDetalle.Descripcion.Trim.ToString, "Descripcion", "M")
                        writerd.WriteEndElement()
                    End If

                    If comprobanteDetalle.MultiDescripcion IsNot Nothing Then
                        If comprobanteDetalle.MultiDescripcion.Count > 0 Then
                            ' Each MultiDescripcion entry that passes the string check adds
                            ' another cbc:Description after the main one, in list order.
                            For Each str As String In comprobanteDetalle.MultiDescripcion
                                If (p_ValidaNuloVacio_Cadena(str) = True) Then
                                    writerd.WriteStartElement("cbc:Description")
                                    p_WriteCData(writer, str.Trim.ToString, "Descripcion", "C")
                                    writerd.WriteEndElement()
                                End If
                            Next
                        End If
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobanteDetalle.InformacionAdicional) = True Then
                        writerd.WriteStartElement("cbc:AdditionalInformation")
                        p_WriteCData(writer, comprobanteDetalle.InformacionAdicional, "InformacionAdicional", "C")
                        writerd.WriteEndElement()
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobanteDetalle.Marca) = True Then
                        writerd.WriteStartElement("cbc:BrandName")
                        p_WriteCData(writer, comprobanteDetalle.Marca, "Marca", "C")
                        writerd.WriteEndElement()
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobanteDetalle.Modelo) = True Then
                        writerd.WriteStartElement("cbc:ModelName")
                        p_WriteCData(writer, comprobanteDetalle.Modelo, "Modelo", "C")
                        writerd.WriteEndElement()
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobanteDetalle.Codigo) = True Then
                        writerd.WriteStartElement("cac:SellersItemIdentification")
                        p_WriteElementStringNulo(writer, comprobanteDetalle.Codigo, "cbc:ID", "Codigo", "C")
                        writerd.WriteEndElement()
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobanteDetalle.CodigoProductoGS1) = True Then
                        writerd.WriteStartElement("cac:StandardItemIdentification")

                        ' When EstructuraGTIN is present, it becomes the schemeID attribute of the
                        ' ID. The next test writes a plain ID with no attribute when
                        ' EstructuraGTIN is absent.
                        If p_ValidaNuloVacio_Cadena(comprobanteDetalle.EstructuraGTIN) = True AndAlso p_ValidaNuloVacio_Cadena(comprobanteDetalle.CodigoProductoGS1) = True Then
                            writerd.WriteStartElement("cbc:ID")
                            p_WriteAtributotString(writer, comprobanteDetalle.EstructuraGTIN, "schemeID", "schemeID", "M")
                            p_WriteValues(writer, comprobanteDetalle.CodigoProductoGS1, "CodigoProductoGS1", "M")
                            writerd.WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobanteDetalle.EstructuraGTIN) = False AndAlso p_ValidaNuloVacio_Cadena(comprobanteDetalle.CodigoProductoGS1) = True Then
                            p_WriteElementString(writer, comprobanteDetalle.CodigoProductoGS1, "cbc:ID", "CodigoProductoGS1", "C")
                        End If

                        writerd.WriteEndElement()

                    End If

                    If p_ValidaNuloVacio_Cadena(comprobanteDetalle.CodigoProductoSunat) = True Then
                        writerd.WriteStartElement("cac:CommodityClassification")
                        writerd.WriteStartElement("cbc:ItemClassificationCode")
                        p_WriteValues(writer, comprobanteDetalle.CodigoProductoSunat, "CodigoProductoSunat", "M")
                        writerd.WriteEndElement()
                        writerd.WriteEndElement()
                    End If
                    ' Closes cac:Item.
                    writerd.WriteEndElement()
                End If


                ' cac:Price is written for every line whether or not ValorVentaUnitario is set,
                ' and its amount goes through the separate oEntDecimales instance.
                writerd.WriteStartElement("cac:Price")
                writerd.WriteStartElement("cbc:PriceAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                p_WriteValues(writer, oEntDecimales.f_transformar_decimales(comprobanteDetalle.ValorVentaUnitario), "ValorVentaUnitario", "M")

                writerd.WriteEndElement()

                ' This allowance is opened while cac:Price is still open, so it becomes a child of
                ' Price. Only a DescuentoIncIgv above zero writes it, always with ChargeIndicator
                ' "false".
                If comprobanteDetalle.DescuentoIncIgv > 0 Then
                    writerd.WriteStartElement("cac:AllowanceCharge")
                    p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", "C")
                    writerd.WriteStartElement("cbc:Amount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                    p_WriteValues(writer, objFactura.f_transformar_decimales(comprobanteDetalle.DescuentoIncIgv), "Monto", "C")
                    writerd.WriteEndElement()
                    writerd.WriteEndElement()
                End If

                ' The first of these two ends closes cac:Price and the second closes
                ' cac:CreditNoteLine.
                writerd.WriteEndElement()
                writerd.WriteEndElement()
            Next

            writerd = Nothing

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Writes one cac:DespatchDocumentReference for each guide that passes the checks; a Nothing
    ''' list writes nothing.
    ''' </summary>
    Private Sub p_Genera_DatosGuiaRemision(ByRef writer As XmlTextWriter, ByVal listaGuiaRemision As List(Of ENComprobanteGuia))
        Dim writerd As XmlTextWriter

        _strGrupo = "p_Genera_DatosGuiaRemision"
        Try
            If listaGuiaRemision IsNot Nothing Then
                For Each oENGuia As ENComprobanteGuia In listaGuiaRemision
                    writerd = writer

                    ' Both TipoDocReferencia and Numero must pass. The ID joins Serie and
                    ' Numero with a hyphen: Serie "T001" and Numero "45" give "T001-45".
                    If p_ValidaNuloVacio(oENGuia.TipoDocReferencia) = True And p_ValidaNuloVacio(oENGuia.Numero) = True Then
                        writerd.WriteStartElement("cac:DespatchDocumentReference")

                        p_WriteElementString(writer, oENGuia.Serie & "-" & oENGuia.Numero, "cbc:ID", "NumeroGuia", "M")
                        ' An unset date formats as "0001-01-01", and in that case the IssueDate
                        ' element is omitted.
                        If oENGuia.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            p_WriteElementString(writer, oENGuia.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                        End If
                        ' The document type code follows the ID and optional date, so it stays the
                        ' last child of the reference.
                        p_WriteElementString(writer, oENGuia.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                        writerd.WriteEndElement()
                    End If
                    writerd = Nothing
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one cac:AdditionalDocumentReference for each entry that passes the checks; a Nothing
    ''' list writes nothing. The ID takes one of two forms depending on whether Serie is present.
    ''' </summary>
    Private Sub p_Genera_DatosOtrosDocumentos(ByRef writer As XmlTextWriter, ByVal listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos))
        Dim writerd As XmlTextWriter

        _strGrupo = "p_Genera_DatosOtrosDocumentos"

        Try
            If listaOtrosDocumentos IsNot Nothing Then
                For Each oENOtrosDoc As ENComprobantesOtrosDocumentos In listaOtrosDocumentos
                    writerd = writer

                    ' With all three fields present, the ID is Serie, a hyphen and Numero: Serie
                    ' "F001" and Numero "123" give "F001-123".
                    If p_ValidaNuloVacio(oENOtrosDoc.TipoDocReferencia) = True And p_ValidaNuloVacio(oENOtrosDoc.Numero) = True And p_ValidaNuloVacio(oENOtrosDoc.Serie) = True Then
                        writerd.WriteStartElement("cac:AdditionalDocumentReference")

                        p_WriteElementString(writer, oENOtrosDoc.Serie & "-" & oENOtrosDoc.Numero, "cbc:ID", "NumeroGuia", "M")
                        p_WriteElementString(writer, oENOtrosDoc.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                        writerd.WriteEndElement()

                    ElseIf p_ValidaNuloVacio(oENOtrosDoc.TipoDocReferencia) = True And p_ValidaNuloVacio(oENOtrosDoc.Numero) = True Then
                        writerd.WriteStartElement("cac:AdditionalDocumentReference")

                        p_WriteElementString(writer, oENOtrosDoc.Numero, "cbc:ID", "NumeroGuia", "M")
                        p_WriteElementString(writer, oENOtrosDoc.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                        writerd.WriteEndElement()

                    End If
                    ' Clears the local alias; the shared writer remains open for the caller.
                    writerd = Nothing
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

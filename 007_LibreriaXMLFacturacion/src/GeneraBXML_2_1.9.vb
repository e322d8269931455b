Imports System.Math
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Libreria.XML.Facturacion.ENFactura_ENV_Partial_V2_1
Imports log4net
Imports ProyPruebaFirma_v1._2.ENUtil
Imports System.Collections.Generic


Partial Public Class GeneraBXML_2_1

    ''' <summary>
    ''' Walks comprobante.DescuentoCargoCabecera, writing one AllowanceCharge per qualifying row. It
    ''' then writes at most one perception AllowanceCharge from the first
    ''' ComprobanteMontosAdicionalesPercepcion item, and ends by calling p_Genera_TipoCambio. All
    ''' output goes through the p_Write* helpers, which also receive a field label and an "M"/"C"
    ''' flag.
    ''' </summary>
    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, ByVal listaImpuestoGlobales As List(Of ENComprobanteImpuestos), ByVal comprobante As ENComprobante, _
                                              ByVal listaComprobanteMontosAdicionales As List(Of ENComprobanteMontosAdicionales))


        ' _strGrupo is shared by the class, so it holds whichever section set it last; the catch
        ' below reads it to label the error.
        _strGrupo = "p_Genera_ImpuestoGlobales"

        Try
            With writer
                ' The perception block is nested inside this check. When DescuentoCargoCabecera is
                ' Nothing, neither the discount rows nor the perception charge are written, and
                ' only the exchange-rate call at the end runs.
                If comprobante.DescuentoCargoCabecera IsNot Nothing Then
                    For Each DescuentoCargoCabecera_Row As ENDescuentoCargoCabecera In comprobante.DescuentoCargoCabecera
                        With writer
                            ' These are plain Or operators, so all four checks are evaluated. A
                            ' row is written when at least one of IdComprobante, Monto, Indicador
                            ' or CodigoMotivo passes p_ValidaNuloVacio.
                            If p_ValidaNuloVacio(DescuentoCargoCabecera_Row.IdComprobante) Or _
                                p_ValidaNuloVacio(DescuentoCargoCabecera_Row.Monto) Or _
                                p_ValidaNuloVacio(DescuentoCargoCabecera_Row.Indicador) Or _
                                p_ValidaNuloVacio(DescuentoCargoCabecera_Row.CodigoMotivo) Then

                                .WriteStartElement("cac:AllowanceCharge")
                                .WriteStartElement("cbc:ChargeIndicator")
                                ' Only Indicador = 1 becomes "true" (a charge). Every other value,
                                ' including 0 or a negative number, writes "false".
                                If DescuentoCargoCabecera_Row.Indicador = 1 Then
                                    p_WriteValues(writer, "true", "IndicadorDescuentoCargoCabecera", "M")
                                Else
                                    p_WriteValues(writer, "false", "IndicadorDescuentoCargoCabecera", "M")
                                End If
                                .WriteEndElement()

                                ' The reason code is written only when CodigoMotivo passes the
                                ' check. Its three list attributes point to SUNAT catalog 53 for
                                ' charge/discount codes.
                                If p_ValidaNuloVacio(DescuentoCargoCabecera_Row.CodigoMotivo) Then
                                    .WriteStartElement("cbc:AllowanceChargeReasonCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                                    p_WriteAtributotString(writer, "Cargo/descuento", "listName", "Cargo/descuento", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "M")
                                    p_WriteValues(writer, DescuentoCargoCabecera_Row.CodigoMotivo, "M", "")
                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio(DescuentoCargoCabecera_Row.Descripcion) Then
                                    .WriteStartElement("cbc:AllowanceChargeReason")
                                    p_WriteValues(writer, DescuentoCargoCabecera_Row.Descripcion, "MotivoDescuentoCargoCabecera", "C")
                                    .WriteEndElement()
                                End If

                                ' A zero or negative percentage leaves out MultiplierFactorNumeric
                                ' entirely. A positive one is converted by GenerarFactor before it
                                ' is written.
                                If DescuentoCargoCabecera_Row.PorcentajeAplicado > 0 Then
                                    p_WriteElementString(writer, GenerarFactor(DescuentoCargoCabecera_Row.PorcentajeAplicado), "cbc:MultiplierFactorNumeric", "PorcentajeAplicado", "C")
                                End If

                                ' The condition is >= 0, so a zero amount is still written. The
                                ' value is rounded to two places and formatted with "#0.00": 7
                                ' becomes "7.00" and 3.14159 becomes "3.14".
                                If DescuentoCargoCabecera_Row.Monto >= 0 Then
                                    .WriteStartElement("cbc:Amount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoCabecera", "M")
                                    p_WriteValues(writer, Math.Round(DescuentoCargoCabecera_Row.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoCabecera", "M")
                                    .WriteEndElement()
                                End If

                                ' BaseAmount needs a strictly positive MontoBase. Unlike Amount,
                                ' it is passed to p_WriteValues without rounding or formatting.
                                If DescuentoCargoCabecera_Row.MontoBase > 0 Then
                                    .WriteStartElement("cbc:BaseAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                                    p_WriteValues(writer, DescuentoCargoCabecera_Row.MontoBase, "MontoBase", "C")
                                    .WriteEndElement()
                                End If

                                ' Closes the cac:AllowanceCharge opened for this row. It stays
                                ' inside the same If so that start and end elements stay balanced.
                                .WriteEndElement()
                            End If
                        End With
                    Next

                    ' Three guards run in turn: the list is not Nothing, it has items, and item 0
                    ' is not Nothing. Only item 0 is used; any later items are ignored.
                    If comprobante.ComprobanteMontosAdicionalesPercepcion IsNot Nothing Then
                        If comprobante.ComprobanteMontosAdicionalesPercepcion.Count > 0 Then
                            If comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0) IsNot Nothing Then
                                Dim ComprobanteMontosAdicionalesPercepcion_Cabecera_Row As ENComprobanteMontosAdicionalesPercepcion = comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0)
                                .WriteStartElement("cac:AllowanceCharge")
                                ' The perception entry is always written as a charge, with the
                                ' indicator fixed to "true".
                                p_WriteElementString(writer, "true", "cbc:ChargeIndicator", "ChargeIndicator", "M")

                                ' Uses the string-specific check p_ValidaNuloVacio_Cadena, because
                                ' CodigoRegimen is validated as text. The list attributes match
                                ' the catalog-53 ones used for discount rows.
                                If p_ValidaNuloVacio_Cadena(ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.CodigoRegimen) Then
                                    .WriteStartElement("cbc:AllowanceChargeReasonCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                                    p_WriteAtributotString(writer, "Cargo/descuento", "listName", "Cargo/descuento", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "M")
                                    p_WriteValues(writer, ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.CodigoRegimen, "CodigoRegimen", "M")
                                    .WriteEndElement()

                                End If


                                ' Because the condition is >= 0, a zero rate still produces
                                ' MultiplierFactorNumeric. TasaAplicada is converted to Double
                                ' before GenerarFactor is called.
                                If ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.TasaAplicada >= 0 Then
                                    p_WriteElementString(writer, GenerarFactor(Convert.ToDouble(ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.TasaAplicada)), "cbc:MultiplierFactorNumeric", "TasaAplicada", "C")
                                End If

                                If ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.MontoPercepcion >= 0 Then
                                    .WriteStartElement("cbc:Amount")
                                    ' The perception amount is always tagged "PEN", whatever
                                    ' comprobante.Moneda holds. It is rounded and formatted the
                                    ' same way as the discount amounts, so 0 writes "0.00".
                                    p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMonedaDescuentoCargoCabecera", "M")
                                    p_WriteValues(writer, Math.Round(ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.MontoPercepcion, 2).ToString("#0.00"), "MontoTotal", "M")
                                    .WriteEndElement()
                                End If

                                ' A zero BasePercepcion still writes BaseAmount. As with the
                                ' discount rows, the base is passed through unformatted.
                                If ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.BasePercepcion >= 0 Then
                                    .WriteStartElement("cbc:BaseAmount")
                                    p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "C")
                                    p_WriteValues(writer, ComprobanteMontosAdicionalesPercepcion_Cabecera_Row.BasePercepcion, "BasePercepcion", "C")
                                    .WriteEndElement()
                                End If


                                ' Closes the perception cac:AllowanceCharge opened above.
                                .WriteEndElement()

                            End If
                        End If
                    End If

                End If

                ' Runs whether or not any AllowanceCharge was written, and after all of them, so
                ' the exchange-rate output always follows these elements.
                p_Genera_TipoCambio(writer, comprobante)
            End With
        Catch ex As Exception
            ' Only ex.Message is carried into the new exception, prefixed with "|Grupo;<section>
            ' Motivo;". The original exception is not attached as an inner exception.
            Throw New Exception("|" + "Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:TaxTotal and then cac:LegalMonetaryTotal, in that fixed order. Each tax category
    ''' under comprobante.MontosTotales gets a TaxSubtotal through p_Genera_SubTotal only when its
    ''' object is not Nothing.
    ''' </summary>
    Private Sub p_Genera_Totales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_Totales"
        ' The ProcesaFactura instance is used only for f_transformar_decimales, which formats some
        ' of the totals here. Other totals use Math.Round with "#0.00" instead.
        Dim operacionFactura As New ProcesaFactura
        Try
            With writer
                ' TaxTotal and its TaxAmount are always written, even when none of the category
                ' objects below exist.
                .WriteStartElement("cac:TaxTotal")

                .WriteStartElement("cbc:TaxAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                p_WriteValues(writer, operacionFactura.f_transformar_decimales(comprobante.TotalImpuesto), "TotalImpuesto", "M")
                .WriteEndElement()

                '----------------- INICIO GRAVADO -------------------------
                If comprobante.MontosTotales.Gravado IsNot Nothing Then
                    If comprobante.MontosTotales.Gravado.GravadoIGV IsNot Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoIGV
                            ' Each call passes the tax code, name, type code, currency, tax amount
                            ' with its "M"/"C" flag, base with its flag, a Boolean, a percentage
                            ' and a flag. IGV, ISC and IVAP pass True together with their
                            ' Porcentaje.
                            p_Genera_SubTotal(writer, "1000", "IGV", "VAT", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", True, .Porcentaje, "C")
                        End With
                    End If
                    If comprobante.MontosTotales.Gravado.GravadoISC IsNot Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoISC
                            p_Genera_SubTotal(writer, "2000", "ISC", "EXC", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", True, .Porcentaje, "C")
                        End With
                    End If
                    If comprobante.MontosTotales.Gravado.GravadoOTROS IsNot Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoOTROS
                            ' OTROS is the only taxed category whose tax amount carries "C" rather
                            ' than "M". It passes False and 0 in place of a percentage.
                            p_Genera_SubTotal(writer, "9999", "OTROS", "OTH", comprobante.Moneda, .ValorImpuesto, "C", .Base, "M", False, 0, "C")
                        End With
                    End If

                    If comprobante.MontosTotales.Gravado.GravadoIVAP IsNot Nothing Then
                        With comprobante.MontosTotales.Gravado.GravadoIVAP
                            p_Genera_SubTotal(writer, "1016", "IVAP", "VAT", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", True, .Porcentaje, "C")
                        End With
                    End If
                End If
                '----------------- FIN GRAVADO -------------------------

                '----------------- INICIO GRATUITO -------------------------
                If comprobante.MontosTotales.Gratuito IsNot Nothing Then
                    If comprobante.MontosTotales.Gratuito.GratuitoImpuesto IsNot Nothing Then
                        With comprobante.MontosTotales.Gratuito.GratuitoImpuesto
                            ' Free goods use code 9996 with type "FRE". Their tax value and base
                            ' come from GratuitoImpuesto, and no percentage is passed.
                            p_Genera_SubTotal(writer, "9996", "GRA", "FRE", comprobante.Moneda, .ValorImpuesto, "M", .Base, "M", False, 0, "C")
                        End With
                    End If
                End If
                '----------------- FIN GRATUITO -------------------------

                '----------------- INICIO EXPORTACION -------------------------
                If comprobante.MontosTotales.Exportacion IsNot Nothing Then
                    With comprobante.MontosTotales.Exportacion
                        ' Export, exonerated and unaffected sales pass a fixed tax amount of 0 and
                        ' use their Total as the base. Exonerated uses type "VAT"; the other two
                        ' use "FRE".
                        p_Genera_SubTotal(writer, "9995", "EXP", "FRE", comprobante.Moneda, 0, "M", .Total, "M", False, 0, "C")
                    End With
                End If
                '----------------- FIN EXPORTACION -------------------------

                '----------------- INICIO EXONERADO -------------------------
                If comprobante.MontosTotales.Exonerado IsNot Nothing Then
                    With comprobante.MontosTotales.Exonerado
                        p_Genera_SubTotal(writer, "9997", "EXO", "VAT", comprobante.Moneda, 0, "M", .Total, "M", False, 0, "C")
                    End With
                End If
                '----------------- FIN EXONERADO -------------------------

                '----------------- INICIO INAFECTO -------------------------
                If comprobante.MontosTotales.Inafecto IsNot Nothing Then
                    With comprobante.MontosTotales.Inafecto
                        p_Genera_SubTotal(writer, "9998", "INA", "FRE", comprobante.Moneda, 0, "M", .Total, "M", False, 0, "C")
                    End With
                End If
                '----------------- FIN INAFECTO -------------------------

                .WriteEndElement()

                '-------------------- INICIO LEGAL ---------------------------
                .WriteStartElement("cac:LegalMonetaryTotal")

                ' LineExtensionAmount and TaxInclusiveAmount are each written only for a strictly
                ' positive total, so a zero value leaves the element out.
                If comprobante.TotalValorVenta > 0 Then

                    .WriteStartElement("cbc:LineExtensionAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                    p_WriteValues(writer, operacionFactura.f_transformar_decimales(comprobante.TotalValorVenta), "TotalValorVenta", "C")
                    .WriteEndElement()
                End If

                If comprobante.TotalPrecioVenta > 0 Then
                    .WriteStartElement("cbc:TaxInclusiveAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                    p_WriteValues(writer, operacionFactura.f_transformar_decimales(comprobante.TotalPrecioVenta), "TotalPrecioVenta", "C")
                    .WriteEndElement()
                End If

                If comprobante.DescuentoNoAfecto > 0 Then         'si hay descuentos globales poner etiqueta de descuento NO AFECto de la base imponible
                    .WriteStartElement("cbc:AllowanceTotalAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' Rounded to two decimals and formatted "#0.00": 5.5 becomes "5.50".
                    p_WriteValues(writer, Math.Round(comprobante.DescuentoNoAfecto, 2).ToString("#0.00"), "DescuentoNoAfecto", "C")
                    .WriteEndElement()
                End If

                ' Header charges that do not affect the taxable base go in ChargeTotalAmount, but
                ' only when the total is positive.
                If comprobante.CargoNoAfecto > 0 Then
                    .WriteStartElement("cbc:ChargeTotalAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(comprobante.CargoNoAfecto, 2).ToString("#0.00"), "CargoNoAfecto", "C")
                    .WriteEndElement()
                End If

                ' PrepaidAmount is written only for a positive TotalPrepago, formatted through
                ' f_transformar_decimales.
                If comprobante.TotalPrepago > 0 Then
                    .WriteStartElement("cbc:PrepaidAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, operacionFactura.f_transformar_decimales(comprobante.TotalPrepago), "TotalPrepago", "C")
                    .WriteEndElement()
                End If

                ' Every rounding row with a positive MontoRedondeo adds its own
                ' PayableRoundingAmount. Two positive rows therefore produce two elements, while
                ' zero or negative rows are skipped.
                If comprobante.redondeo IsNot Nothing Then
                    If comprobante.redondeo.Count > 0 Then
                        For Each redondeos_row As ENRedondeo In comprobante.redondeo
                            If redondeos_row.MontoRedondeo > 0 Then
                                .WriteStartElement("cbc:PayableRoundingAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, operacionFactura.f_transformar_decimales(redondeos_row.MontoRedondeo), "TotalPrepago", "C")
                                .WriteEndElement()
                            End If
                        Next
                    End If
                End If

                ' PayableAmount depends on p_ValidaNuloVacio rather than a positive check. When it
                ' is written, it is rounded to two places: 118 becomes "118.00".
                If p_ValidaNuloVacio(comprobante.ImporteTotal) Then
                    .WriteStartElement("cbc:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, 2).ToString("#0.00"), "Total", "M")
                    .WriteEndElement()
                End If

                ' Closes cac:LegalMonetaryTotal, which is opened unconditionally above, so the
                ' element is present even if every child was left out.
                .WriteEndElement()
                '-------------------- FIN LEGAL ---------------------------
            End With
        Catch ex As Exception
            Throw New Exception("|" + "Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try


    End Sub

End Class

Imports Libreria.XML.Facturacion.ModUtil
Imports log4net
Imports System.Xml

Partial Public Class GeneraNCXML_2_1

    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, ByVal listaImpuestoGlobales As List(Of ENComprobanteImpuestos), ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_ImpuestoGlobales"
        Try
            p_Genera_TipoCambio(writer, comprobante)
            'SEC_010 Inicio
            If comprobante.DescuentoCargoCabecera IsNot Nothing Then
                For Each oDescuentoCargo As ENDescuentoCargoCabecera In comprobante.DescuentoCargoCabecera
                    With writer
                        If p_ValidaNuloVacio(oDescuentoCargo.IdComprobante) Or p_ValidaNuloVacio(oDescuentoCargo.Monto) Or p_ValidaNuloVacio(oDescuentoCargo.Indicador) Then
                            .WriteStartElement("cac:AllowanceCharge")
                            .WriteStartElement("cbc:ChargeIndicator")
                            If oDescuentoCargo.Indicador = 1 Then
                                p_WriteValues(writer, "true", "IndicadorDescuentoCargoCabecera", "M")
                            Else
                                p_WriteValues(writer, "false", "IndicadorDescuentoCargoCabecera", "M")
                            End If
                            .WriteEndElement()

                            If p_ValidaNuloVacio_Cadena(oDescuentoCargo.Descripcion) Then
                                .WriteStartElement("cbc:AllowanceChargeReason")
                                p_WriteValues(writer, oDescuentoCargo.Descripcion, "MotivoDescuentoCargoCabecera", "C")
                                .WriteEndElement()
                            End If

                            .WriteStartElement("cbc:Amount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoCabecera", "M")
                            p_WriteValues(writer, Math.Round(oDescuentoCargo.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoCabecera", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End With
                Next
            End If
            'SEC_010 Fin
            writer.WriteStartElement("cac:TaxTotal")
            writer.WriteStartElement("cbc:TaxAmount")
            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
            p_WriteValues(writer, Math.Round(comprobante.TotalImpuesto, 2).ToString("#0.00"), "TotalImpuesto", "M")
            writer.WriteEndElement()

            If comprobante.MontosTotales IsNot Nothing Then
                If comprobante.MontosTotales.Gravado IsNot Nothing Then
                    'Inc-008
                    If comprobante.MontosTotales.Gravado.GravadoIGV IsNot Nothing Then
                        If (comprobante.MontosTotales.Gravado.GravadoIGV.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoIGV.ValorImpuesto >= 0) _
                            OrElse comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje > 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                If comprobante.MontosTotales.Gravado.GravadoIGV.Base >= 0 Then
                                    .WriteStartElement("cbc:TaxableAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIGV.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                End If
                                'EDV CP260
                                If comprobante.MontosTotales.Gravado.GravadoIGV.ValorImpuesto >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje > 0 Then
                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIGV.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                    'RI_010 INICIO
                                    If comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje > 0 Then
                                        p_WriteElementString(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje, 2).ToString("#0.00"), "cbc:Percent", "Porcentaje", "C")
                                    End If
                                    'RI_010 FIN
                                    .WriteStartElement("cac:TaxCategory")
                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, "1000", "1000", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, "IGV", "cbc:Name", "Name", "C")
                                    p_WriteElementString(writer, "VAT", "cbc:TaxTypeCode", "VAT", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End With
                        End If
                    End If

                    'Inc-008 Se actualiza logica c3
                    If comprobante.MontosTotales.Gravado.GravadoISC IsNot Nothing Then
                        If (comprobante.MontosTotales.Gravado.GravadoISC.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto >= 0) OrElse comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje > 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                If comprobante.MontosTotales.Gravado.GravadoISC.Base >= 0 Then
                                    .WriteStartElement("cbc:TaxableAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoISC.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                End If
                                If comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje > 0 Then
                                    If comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto >= 0 Then
                                        .WriteStartElement("cbc:TaxAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                    End If
                                    'RI_010 INICIO
                                    If comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje > 0 Then
                                        p_WriteElementString(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje, 2).ToString("#0.00"), "cbc:Percent", "Porcentaje", "C")
                                    End If
                                    ' RI_010 FIN

                                    .WriteStartElement("cac:TaxCategory")
                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, "2000", "2000", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, "ISC", "cbc:Name", "ISC", "C")
                                    p_WriteElementString(writer, "EXC", "cbc:TaxTypeCode", "EXC", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End With
                        End If
                    End If

                    If comprobante.MontosTotales.Gravado.GravadoOTROS IsNot Nothing Then
                        If comprobante.MontosTotales.Gravado.GravadoOTROS.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoOTROS.ValorImpuesto >= 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                If comprobante.MontosTotales.Gravado.GravadoOTROS.Base >= 0 Then
                                    .WriteStartElement("cbc:TaxableAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoOTROS.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                End If
                                If comprobante.MontosTotales.Gravado.GravadoOTROS.ValorImpuesto >= 0 Then
                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoOTROS.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                    .WriteStartElement("cac:TaxCategory")
                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, "9999", "9999", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, "OTH", "cbc:Name", "OTH", "C")
                                    p_WriteElementString(writer, "OTR", "cbc:TaxTypeCode", "OTR", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End With
                        End If
                    End If

                    If comprobante.MontosTotales.Gravado.GravadoIVAP IsNot Nothing Then
                        If (comprobante.MontosTotales.Gravado.GravadoIVAP.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0) _
                            OrElse comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje > 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                If comprobante.MontosTotales.Gravado.GravadoIVAP.Base >= 0 Then
                                    .WriteStartElement("cbc:TaxableAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIVAP.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                End If
                                If comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje > 0 Then
                                    If comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0 Then
                                        .WriteStartElement("cbc:TaxAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                    End If
                                    'RI_010 INICIO
                                    If comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje > 0 Then
                                        p_WriteElementString(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje, 2).ToString("#0.00"), "cbc:Percent", "Porcentaje", "C")
                                    End If
                                    If comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0 Then
                                        .WriteStartElement("cac:TaxCategory")
                                        .WriteStartElement("cac:TaxScheme")
                                        .WriteStartElement("cbc:ID")
                                        p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                        p_WriteValues(writer, "1016", "1016", "M")
                                        .WriteEndElement()
                                        p_WriteElementString(writer, "IVAP", "cbc:Name", "IVAP", "C")
                                        p_WriteElementString(writer, "VAT", "cbc:TaxTypeCode", "VAT", "C")
                                        .WriteEndElement()
                                        .WriteEndElement()
                                    End If
                                End If
                                .WriteEndElement()
                            End With
                        End If
                    End If
                End If


                If comprobante.MontosTotales.Gratuito IsNot Nothing Then
                    If comprobante.MontosTotales.Gratuito.GratuitoImpuesto IsNot Nothing Then
                        If comprobante.MontosTotales.Gratuito.GratuitoImpuesto.Base >= 0 OrElse comprobante.MontosTotales.Gratuito.GratuitoImpuesto.ValorImpuesto >= 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                If comprobante.MontosTotales.Gratuito.GratuitoImpuesto.Base >= 0 Then
                                    .WriteStartElement("cbc:TaxableAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gratuito.GratuitoImpuesto.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                End If
                                If comprobante.MontosTotales.Gratuito.GratuitoImpuesto.ValorImpuesto >= 0 Then
                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gratuito.GratuitoImpuesto.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                    .WriteEndElement()
                                    .WriteStartElement("cac:TaxCategory")
                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, "9996", "9996", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, "GRA", "cbc:Name", "GRA", "C")
                                    p_WriteElementString(writer, "FRE", "cbc:TaxTypeCode", "FRE", "C")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End With
                        End If
                    End If
                End If


                If comprobante.MontosTotales.Exportacion IsNot Nothing Then
                    If comprobante.MontosTotales.Exportacion.Total >= 0 Then
                        With writer
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Exportacion.Total, 2).ToString("#0.00"), "Total", "M")
                            .WriteEndElement()
                            If comprobante.MontosTotales.Exportacion.Total >= 0 Then
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, "0.00", "ValorImpuesto", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:TaxCategory")
                                .WriteStartElement("cac:TaxScheme")
                                .WriteStartElement("cbc:ID")
                                p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                p_WriteValues(writer, "9995", "9995", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, "EXP", "cbc:Name", "EXO", "C")
                                p_WriteElementString(writer, "FRE", "cbc:TaxTypeCode", "VAT", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End With
                    End If
                End If

                If comprobante.MontosTotales.Exonerado IsNot Nothing Then
                    If comprobante.MontosTotales.Exonerado.Total >= 0 Then
                        With writer
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Exonerado.Total, 2).ToString("#0.00"), "Total", "M")
                            .WriteEndElement()
                            If comprobante.MontosTotales.Exonerado.Total >= 0 Then
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, "0.00", "ValorImpuesto", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:TaxCategory")
                                .WriteStartElement("cac:TaxScheme")
                                .WriteStartElement("cbc:ID")
                                p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                p_WriteValues(writer, "9997", "9997", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, "EXO", "cbc:Name", "EXO", "C")
                                p_WriteElementString(writer, "VAT", "cbc:TaxTypeCode", "VAT", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End With
                    End If
                End If

                If comprobante.MontosTotales.Inafecto IsNot Nothing Then
                    If comprobante.MontosTotales.Inafecto.Total >= 0 Then
                        With writer
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Inafecto.Total, 2).ToString("#0.00"), "ValorImpuesto", "M")
                            .WriteEndElement()
                            If comprobante.MontosTotales.Inafecto.Total >= 0 Then
                                .WriteStartElement("cbc:TaxAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, "0.00", "ValorImpuesto", "M")
                                .WriteEndElement()
                                .WriteStartElement("cac:TaxCategory")
                                .WriteStartElement("cac:TaxScheme")
                                .WriteStartElement("cbc:ID")
                                p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                p_WriteValues(writer, "9998", "9998", "M")
                                .WriteEndElement()
                                p_WriteElementString(writer, "INA", "cbc:Name", "INA", "C")
                                p_WriteElementString(writer, "FRE", "cbc:TaxTypeCode", "FRE", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End With
                    End If
                End If
            End If


            writer.WriteEndElement()

        Catch ex As Exception

            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

End Class

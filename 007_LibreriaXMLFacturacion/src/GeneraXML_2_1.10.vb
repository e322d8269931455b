' Writes the cac:LegalMonetaryTotal element of an invoice XML from a comprobante's totals, using a
' writer the caller has already positioned inside the document. Each child amount carries the
' comprobante's Moneda as its currencyID, and its value is written through ModUtil helpers. Most
' children appear only when their amount is positive. Any failure is rethrown as a single
' Exception whose message names the method held in _strGrupo.
Imports System.Xml
Imports log4net


Partial Public Class GeneraXML_2_1
    Private Sub p_Genera_Totales(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        ' Set first so that the Catch block can put this method's name in the error message.
        _strGrupo = "p_Genera_Totales"
        Try
            Dim documentoXML As System.Xml.XmlTextWriter = writer
            ' This opens the parent element, and every child block below closes its own element,
            ' so the final WriteEndElement closes exactly this one.
            documentoXML.WriteStartElement("cac:LegalMonetaryTotal")

            If comprobante.TotalValorVenta > 0 Then
                documentoXML.WriteStartElement("cbc:LineExtensionAmount")
                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ' Rounded to two places and then formatted with at least one integer digit, so
                ' 1234.567 becomes "1234.57" and 5 becomes "5.00".
                ModUtil.p_WriteValues(writer, Math.Round(comprobante.TotalValorVenta, 2).ToString("#0.00"), "TotalValorVenta", "C")
                documentoXML.WriteEndElement()
            End If

            If comprobante.TotalPrecioVenta > 0 Then
                documentoXML.WriteStartElement("cbc:TaxInclusiveAmount")
                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ModUtil.p_WriteValues(writer, Math.Round(comprobante.TotalPrecioVenta, 2).ToString("#0.00"), "TotalPrecioVenta", "C")
                documentoXML.WriteEndElement()
            End If

            If comprobante.DescuentoNoAfecto > 0 Then
                documentoXML.WriteStartElement("cbc:AllowanceTotalAmount")
                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ModUtil.p_WriteValues(writer, Math.Round(comprobante.DescuentoNoAfecto, 2).ToString("#0.00"), "DescuentoNoAfecto", "C")
                documentoXML.WriteEndElement()
            End If

            If comprobante.CargoNoAfecto > 0 Then
                documentoXML.WriteStartElement("cbc:ChargeTotalAmount")
                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ModUtil.p_WriteValues(writer, Math.Round(comprobante.CargoNoAfecto, 2).ToString("#0.00"), "CargoNoAfecto", "C")
                documentoXML.WriteEndElement()
            End If

            If comprobante.TotalPrepago > 0 Then
                Dim procesafactura As New ProcesaFactura
                documentoXML.WriteStartElement("cbc:PrepaidAmount")
                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ' Unlike the other amounts, this value is converted with CDec and formatted by
                ' f_transformar_decimales rather than rounded here.
                ModUtil.p_WriteValues(writer, procesafactura.f_transformar_decimales(CDec(comprobante.TotalPrepago)), "TotalPrepago", "C")
                documentoXML.WriteEndElement()
            End If
            'FIN DE VENTA ANTICIPADA
            'INICIO DE REDONDEOS
            If Not comprobante.redondeo Is Nothing Then
                Dim redondeosPositivos As New List(Of ENRedondeo)
                Dim sinRedondeos As Boolean = True
                ' Zero and negative rounding entries are dropped, and each positive entry produces
                ' its own PayableRoundingAmount element, so two positive entries give two
                ' elements.
                redondeosPositivos = comprobante.redondeo.Where(Function(ePar) ePar.MontoRedondeo > 0).ToList
                If redondeosPositivos.Count > 0 Then
                    sinRedondeos = False
                End If

                If sinRedondeos = False Then
                    For Each item As ENRedondeo In redondeosPositivos
                        documentoXML.WriteStartElement("cbc:PayableRoundingAmount")
                        ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ModUtil.p_WriteValues(writer, Math.Round(item.MontoRedondeo, 2).ToString("#0.00"), "MontoRedondeo", "M")
                        documentoXML.WriteEndElement()
                    Next
                End If
            End If
            'FIN DE REDONDEOS
            If ModUtil.p_ValidaNuloVacio(CStr(comprobante.ImporteTotal)) Then
                documentoXML.WriteStartElement("cbc:PayableAmount")
                ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ModUtil.p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, 2).ToString("#0.00"), "Total", "M")
                documentoXML.WriteEndElement()
            End If
            documentoXML.WriteEndElement()
            documentoXML = Nothing
        Catch ex As Exception
            ' The message takes the form "|Proc;p_Genera_Totales Motivo;" followed by the original
            ' exception's message.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
        End Try
    End Sub
End Class

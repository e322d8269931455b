' Writes the cac:LegalMonetaryTotal block: an optional ChargeTotalAmount, one
' PayableRoundingAmount per positive rounding entry, and PayableAmount, each tagged with the
' comprobante currency and rounded to two decimals, with any error rethrown prefixed by the group
' name.
Imports System.Xml
Imports log4net
Partial Public Class GeneraNCXML_2_1

#Region "Totales"

   Private Sub p_Genera_Totales(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

       ' Set first so the Catch below names this group in its message.
       _strGrupo = "p_Genera_Totales"

       Try

           With writer

               .WriteStartElement("cac:LegalMonetaryTotal")

               ' A zero or negative CargoNoAfecto omits the element entirely.
               If comprobante.CargoNoAfecto > 0 Then

                   .WriteStartElement("cbc:ChargeTotalAmount") '---ET Opcional---------'
                   p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                   p_WriteValues(writer, Math.Round(comprobante.CargoNoAfecto, 2).ToString("#0.00"), "CargoNoAfecto", "C")
                   .WriteEndElement()

               End If

               If Not comprobante.redondeo Is Nothing Then

                   Dim redondeos As New List(Of ENRedondeo)
                   Dim sinRedondeos As Boolean = True

                   ' Entries with MontoRedondeo of zero or less are dropped, and each remaining
                   ' entry gets its own element.
                   redondeos = comprobante.redondeo.Where(Function(ePar) ePar.MontoRedondeo > 0).ToList()

                   If redondeos.Count > 0 Then
                       sinRedondeos = False
                   End If

                   If Not sinRedondeos Then

                       For Each Elemento As ENRedondeo In redondeos

                           .WriteStartElement("cbc:PayableRoundingAmount") '---ET Opcional---------'
                           p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                           p_WriteValues(writer, Math.Round(Elemento.MontoRedondeo, 2).ToString("#0.00"), "MontoRedondeo", "M")
                           .WriteEndElement()

                       Next

                   End If

               End If


               If p_ValidaNuloVacio(CStr(comprobante.ImporteTotal)) Then

                   .WriteStartElement("cbc:PayableAmount")
                   p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                   ' The "#0.00" format pads to two decimals, e.g. 7.5 becomes "7.50".
                   p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, 2).ToString("#0.00"), "Total", "M")
                   .WriteEndElement()

               End If


               ' Closes LegalMonetaryTotal, since every child element above was already closed.
               .WriteEndElement()

           End With

       Catch ex As Exception

           ' The message reads "|Grupo;p_Genera_Totales Motivo;" followed by the caught
           ' exception's message.
           Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)

       End Try

   End Sub

#End Region

End Class

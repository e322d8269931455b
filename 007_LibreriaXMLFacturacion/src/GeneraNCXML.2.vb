' Builds the payment part of the credit note XML. It writes one UBL extension that holds the
' payment type and the due date of each payment form, and skips the whole block when there are no
' payment forms. Failures are rethrown with the group name stored in _strGrupo.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Security.Cryptography.Xml
Imports System
Imports log4net

Partial Public Class GeneraNCXML


    
    
    Private Sub p_Genera_TipoPago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        Dim strfechaVencimiento As String
        ' This sets the group name so that the Catch message says which section failed.
        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                If Not comprobante.FormaPago Is Nothing Then
                    ' With an empty or missing FormaPago nothing is written, not even TipoPago.
                    If comprobante.FormaPago.Count > 0 Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalPaymentMeans")

                        If p_ValidaNuloVacio_Cadena(comprobante.TipoPago) Then
                            p_WriteElementString(writer, comprobante.TipoPago.ToString(), "cac:PaymentMeans", "TipoPago", "C")
                        End If

                        For Index = 0 To comprobante.FormaPago.Count - 1
                            strfechaVencimiento = comprobante.FormaPago(Index).FechaVencimiento.ToString("yyyy-MM-dd").Trim()
                            ' "0001-01-01" is DateTime.MinValue, the default for an unset date, so
                            ' those forms get no PaymentDueDate.
                            If strfechaVencimiento <> "0001-01-01" Then
                                p_WriteElementString(writer, comprobante.FormaPago(Index).FechaVencimiento.ToString("yyyy-MM-dd").Trim(), "cbc:PaymentDueDate", "FechaVencimiento", "C")
                            End If
                        Next

                        ' These three closes match the three opens above, in reverse order.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            ' This gives a message such as "|Grupo;p_Genera_TipoPago Motivo;<error>" and does not
            ' keep the original exception as inner.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

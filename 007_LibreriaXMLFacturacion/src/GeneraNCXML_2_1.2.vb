' Writes the payment type into the XML as a UBL extension, nested under UBLExtension,
' ExtensionContent and AdditionalPaymentMeans.
Imports System.Xml

Partial Public Class GeneraNCXML_2_1


    ''' <summary>
    ''' Genera el componente de extension con el tipo de pago
    ''' </summary>
    ''' <param name="writer">Documento enviado por referencia</param>
    ''' <param name="comprobante">Trama de entrada</param>
    Private Sub p_Genera_TipoPago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Stored so the error message below names this routine.
        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                ' Nothing is written unless this check on TipoPago passes.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoPago) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalPaymentMeans")
                    Call ModUtil.p_WriteElementString(writer, comprobante.TipoPago.ToString, "evdaria:PaymentMeans", "TipoPago", "M")
                    ' Closes the three elements opened above, innermost first, so the writer's
                    ' nesting stays balanced.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            ' Rethrows as a message shaped "|Grupo;name Motivo;message".
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

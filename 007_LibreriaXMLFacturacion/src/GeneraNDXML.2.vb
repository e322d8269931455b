' Writes two debit-note fragments into an open XmlTextWriter at its current position: one
' reference element per related document, and a UBL extension holding the payment type and due
' dates. Each method first stores its group name in the shared _strGrupo field. Its catch rethrows
' any failure as a new exception carrying that name and the original message. Nothing is written
' when a list is Nothing or empty.
Imports System.Xml
Imports System.Xml.Schema
Imports System
Partial Public Class GeneraNDXML

#Region "*** PROCEDIMIENTOS PARA NOTA DE DÉBITO ***"
    Private Sub p_Genera_NotaReferenciaActivos(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Set before any writing so the catch below can report which group failed.
        _strGrupo = "p_NotaReferenciaActivos"
        Try
            If comprobante.ComprobanteRefActivos Is Nothing = False Then
                If comprobante.ComprobanteRefActivos.Count > 0 Then
                    For Each item As ENComprobanteNotaDocRefActivos In comprobante.ComprobanteRefActivos
                        With writer
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            ' The ID joins serie and numero with a hyphen, so serie F001 and
                            ' numero 123 give F001-123.
                            p_WriteElementString(writer, item.serie & "-" & item.numero, "cbc:ID", "NumeroDocumento", "C")
                            p_WriteElementString(writer, item.TipoComprobante, "cbc:DocumentTypeCode", "TipoDocumento", "C")
                            .WriteEndElement()
                        End With
                    Next
                End If
            End If
        Catch ex As Exception
            ' Only the text is carried over, in the form |Grupo;name Motivo;message.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    Private Sub p_Genera_TipoPago(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                If comprobante.FormaPago Is Nothing = False Then
                    If comprobante.FormaPago.Count > 0 Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalPaymentMeans")
                        If p_ValidaNuloVacio_Cadena(comprobante.TipoPago) Then
                            p_WriteElementString(writer, comprobante.TipoPago.ToString, "cac:PaymentMeans", "TipoPago", "M")
                        End If
                        For t As Int32 = 0 To comprobante.FormaPago.Count - 1
                            ' An unset DateTime formats as 0001-01-01, so entries without a due
                            ' date write no PaymentDueDate.
                            If comprobante.FormaPago(t).FechaVencimiento.ToString("yyyy-MM-dd").Trim <> "0001-01-01" Then
                                p_WriteElementString(writer, comprobante.FormaPago(t).FechaVencimiento.ToString("yyyy-MM-dd").Trim, "cbc:PaymentDueDate", "FechaVencimiento", "C")
                            End If
                        Next
                        ' These three calls close AdditionalPaymentMeans, ExtensionContent and
                        ' UBLExtension, in reverse of the order they were opened.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region
End Class

' Writes two optional groups of XML into a caller-supplied XmlTextWriter: one
' cac:AdditionalDocumentReference per referenced document, and a UBL extension holding the payment
' type. Each method stores its group name in the shared _strGrupo first, so any failure is
' rethrown with that name. The writer must already be positioned where these elements belong.
Imports log4net
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports ArchivoCertificado = ProyPruebaFirma_v1._2.clsArchCertificado
Imports Firma = ProyPruebaFirma_v1._2.clsFirmaDigital

Partial Public Class GeneraNDXML_2_1

    ''' <summary>
    ''' Genera el grupo Nota Referencia Activos
    ''' Datos del documento de referencia.
    ''' </summary>
    Private Sub p_Genera_NotaReferenciaActivos(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_NotaReferenciaActivos"
        Try
            ' A null or empty reference list writes nothing.
            If Not comprobante.ComprobanteRefActivos Is Nothing Then
                If comprobante.ComprobanteRefActivos.Count > 0 Then
                    For Each item As ENComprobanteNotaDocRefActivos In comprobante.ComprobanteRefActivos
                        With writer
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            ' The ID joins series and number with a hyphen, e.g. serie "F001" and
                            ' numero "45" give "F001-45".
                            p_WriteElementString(writer, item.serie & "-" & item.numero, "cbc:ID", "NumeroDocumento", "C")
                            p_WriteElementString(writer, item.TipoComprobante, "cbc:DocumentTypeCode", "TipoDocumento", "C")
                            .WriteEndElement()
                        End With
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors surface as "|Grupo;<group> Motivo;<message>", keeping only the inner message
            ' text.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Tipo de pago (API)
    ''' </summary>
    Private Sub p_Genera_TipoPago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                '<ext:UBLExtension>
                '<ext:ExtensionContent>
                '<evdaria:AdditionalPaymentMeans>
                If p_ValidaNuloVacio_Cadena(comprobante.TipoPago) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalPaymentMeans")
                    p_WriteElementString(writer, comprobante.TipoPago.ToString, "evdaria:PaymentMeans", "TipoPago", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                    ' Closes the three elements opened above in reverse order; without all three
                    ' closes, later output would nest inside them.
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
End Class

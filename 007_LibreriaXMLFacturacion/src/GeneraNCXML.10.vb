' Writes optional UBL fragments of a credit note into an XmlTextWriter that the caller has already
' positioned: additional properties filtered by code, an integration extension with emission
' system and branch, and an email authentication code. Each routine first stores its own name in
' the shared _strGrupo field, so the text of an error names the routine that ran last. Each
' routine closes every element it opens, in reverse order, and writes nothing when its input data
' is absent.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Security.Cryptography.X509Certificates
Imports Libreria.XML.Facturacion.ModUtil
Imports Libreria.XML.Facturacion.ENUtil
Imports Libreria.XML.Facturacion.ModConstantes

Partial Public Class GeneraNCXML

#Region "Datos Facturacion Electronica"

    ''' <summary>
    ''' Only entries whose Codigo is exactly "1000" are written. For example, a list with codes
    ''' "1000", "2000" and "1000" produces two sac:AdditionalProperty elements.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(ByRef writer As XmlTextWriter, _
                                                                 ByVal listaComprobantePropiedadesAdicionales As List(Of ENComprobantePropiedadesAdicionales), _
                                                                 ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales"

        Dim bolGeneraXML As Boolean = False
        Dim listado As List(Of ENComprobantePropiedadesAdicionales)
        Try
            If Not listaComprobantePropiedadesAdicionales Is Nothing Then
                If listaComprobantePropiedadesAdicionales.Count > 0 Then
                    listado = New List(Of ENComprobantePropiedadesAdicionales)
                    listado = (From eTexto As ENComprobantePropiedadesAdicionales In listaComprobantePropiedadesAdicionales _
                               Where eTexto.Codigo = "1000").ToList()
                    ' bolGeneraXML becomes true only when the filter keeps at least one entry. An
                    ' empty or Nothing input list leaves the writer untouched.
                    If listado.Count > 0 Then
                        bolGeneraXML = True
                    End If
                    If bolGeneraXML Then

                        For Each ePropiedadesAdicionales In listado
                            With writer
                                ' An entry is written only when both Codigo and Valor pass
                                ' p_ValidaNuloVacio_Cadena. An entry missing either one is skipped
                                ' whole, so no AdditionalProperty element is opened without its
                                ' children.
                                If p_ValidaNuloVacio_Cadena(ePropiedadesAdicionales.Codigo) And p_ValidaNuloVacio_Cadena(ePropiedadesAdicionales.Valor) Then
                                    .WriteStartElement("sac:AdditionalProperty")
                                    If p_ValidaNuloVacio_Cadena(ePropiedadesAdicionales.Codigo) Then p_WriteElementString(writer, ePropiedadesAdicionales.Codigo.Trim, "cbc:ID", _
                                                                                                                          "Codigo", "C")
                                    If p_ValidaNuloVacio_Cadena(ePropiedadesAdicionales.Valor) Then p_WriteElementString(writer, ePropiedadesAdicionales.Valor.Trim, "cbc:Value", _
                                                                                                                          "Valor", "C")
                                    ' Closes the sac:AdditionalProperty opened above, keeping the
                                    ' writer balanced for the next entry.
                                    .WriteEndElement()
                                End If
                            End With
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only the message of the caught exception survives, prefixed with "|Grupo;" and the
            ' routine name and followed by " Motivo;".
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
  
    Private Sub p_Genera_IntegracionExtension(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_IntegracionExtension"

        Try

            With writer
                ' Either field is enough to emit the extension; a field that fails the check is
                ' left out of cac:Integration.
                If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) OrElse p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then

                    ' These three start elements must be matched by the three WriteEndElement
                    ' calls below, or later output would nest inside cac:Integration.
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:Integration")

                    If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) Then p_WriteElementString(writer, comprobante.SistemaEmision, "cac:EmissionSystem", _
                                                                                                      "SistemaEmision", "C")

                    If p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then p_WriteElementString(writer, comprobante.SucursalEmision, "cac:EmissionBranch", _
                                                                                                       "SucursalEmision", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With

        Catch ex As Exception
            ' This wrapper uses the "|Proc;" prefix rather than "|Grupo;", so anything that reads
            ' these messages must handle both forms.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal Ruc As String)
        _strGrupo = "p_Genera_AutenticacionCorreo"
        ' With no AutenticacionCorreo the routine returns before writing anything. Because there
        ' is no Try block here, writer exceptions reach the caller without the wrapping that the
        ' other routines add.
        If comprobante.AutenticacionCorreo Is Nothing Then Exit Sub
        If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
            With writer

                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("cac:AdditionalEmailAuthentication")

                ' The code is combined with the Ruc argument and is not trimmed; for example, Ruc
                ' "20123456789" and Codigo "ABC" produce "20123456789-ABC".
                If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then p_WriteElementString(writer, Ruc + "-" + comprobante.AutenticacionCorreo.Codigo, "cac:Code", _
                                                                                                                  "comprobante.AutenticacionCorreo.Codigo", "C")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()

            End With
        End If
       
    End Sub

#End Region

End Class

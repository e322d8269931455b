Imports System.Security.Cryptography.Pkcs
Partial Public Class GeneraBXML


    'Crear tags del Vendedor
    Private Sub p_Genera_DatosVendedor(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Records the current method name in the shared _strGrupo field so the exception handler
        ' at the end can tag its message with where the failure happened.
        _strGrupo = "p_Genera_DatosVendedor"
        ' Set once any delivery-address or seller field passes the presence test; it decides
        ' whether the SellerSupplierParty block is written at all.
        Dim NecesitaTag As Boolean = False
        Try
            ' With both lists missing there is nothing to write; if only one is missing, the
            ' checks below skip that one on their own.
            If comprobante.DireccionEntregaBienServicio Is Nothing AndAlso comprobante.Vendedor Is Nothing Then
                Exit Sub
            End If
            If comprobante.DireccionEntregaBienServicio IsNot Nothing Then
                If comprobante.DireccionEntregaBienServicio.Count > 0 Then
                    ' Only the first delivery address is written, so only it is checked.
                    Dim oEDirecEntrega As ENDireccionEntregaBienServicio = comprobante.DireccionEntregaBienServicio(0)
                        If p_ValidaNuloVacio_Cadena(oEDirecEntrega.Calle) Or p_ValidaNuloVacio_Cadena(oEDirecEntrega.CodDistrito) _
                            Or p_ValidaNuloVacio_Cadena(oEDirecEntrega.CodPais) Or p_ValidaNuloVacio_Cadena(oEDirecEntrega.Departamento) _
                            Or p_ValidaNuloVacio_Cadena(oEDirecEntrega.Distrito) Or p_ValidaNuloVacio_Cadena(oEDirecEntrega.Provincia) _
                            Or p_ValidaNuloVacio_Cadena(oEDirecEntrega.Urbanizacion) Then
                            NecesitaTag = True
                        End If
                End If
            End If
            ' Every seller is inspected, not just the first, and one seller with any filled field
            ' is enough: two sellers where only the second has a name still set the flag.
            If comprobante.Vendedor IsNot Nothing Then
                If comprobante.Vendedor.Count > 0 Then
                    For i = 0 To comprobante.Vendedor.Count - 1
                        If p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Codigo) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Nombre) Or _
                           p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Telefono) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor(i).Correo) Then
                            NecesitaTag = True
                        End If
                    Next
                End If
            End If

            ' Without this gate an empty cac:SellerSupplierParty element would be emitted when
            ' every field is blank.
            If NecesitaTag = False Then Exit Sub

            With writer
                ' Opened here and closed by the last WriteEndElement; the writer always closes the
                ' innermost open element, so every Start/End pair below must stay balanced and
                ' nested in this order.
                .WriteStartElement("cac:SellerSupplierParty")
                If comprobante.DireccionEntregaBienServicio IsNot Nothing Then
                    If comprobante.DireccionEntregaBienServicio.Count > 0 Then
                        Dim oItem As ENDireccionEntregaBienServicio = comprobante.DireccionEntregaBienServicio(0)
                        ' In Visual Basic a Nothing string compares equal to "", so a missing
                        ' value counts as empty here just like a blank one.
                        If oItem.CodDistrito <> "" Or oItem.Calle <> "" Or oItem.Urbanizacion <> "" Or _
                          oItem.Provincia <> "" Or oItem.Departamento <> "" Or oItem.Distrito <> "" Or oItem.CodPais <> "" Then
                            .WriteStartElement("cac:Party")
                            If oItem.CodDistrito <> "" Or oItem.Calle <> "" Or oItem.Urbanizacion <> "" Or _
                              oItem.Provincia <> "" Or oItem.Departamento <> "" Or oItem.Distrito <> "" Or oItem.CodPais <> "" Then
                                ' Inside PostalAddress the ubigeo ID and the five named wrapper
                                ' elements are always written, whatever their values; only
                                ' cac:Country depends on its code being non-empty.
                                .WriteStartElement("cac:PostalAddress")
                                p_WriteElementString(writer, oItem.CodDistrito, "cbc:ID", "Codigo Ubigeo", "C")
                                .WriteStartElement("cbc:StreetName")
                                p_WriteCData(writer, oItem.Calle, "Direccion completa", "C")
                                .WriteEndElement()
                                .WriteStartElement("cbc:CitySubdivisionName")
                                p_WriteCData(writer, oItem.Urbanizacion, "Urbanización", "C")
                                .WriteEndElement()
                                .WriteStartElement("cbc:CityName")
                                p_WriteCData(writer, oItem.Provincia, "Provincia", "C")
                                .WriteEndElement()
                                .WriteStartElement("cbc:CountrySubentity")
                                p_WriteCData(writer, oItem.Departamento, "Departamento", "C")
                                .WriteEndElement()
                                .WriteStartElement("cbc:District")
                                p_WriteCData(writer, oItem.Distrito, "Distrito", "C")
                                .WriteEndElement()
                                If oItem.CodPais <> "" Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, oItem.CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            End If
                            ' Closes cac:Party; the WriteEndElement just before it closes
                            ' cac:PostalAddress.
                            .WriteEndElement()
                        End If
                    End If
                End If

                If comprobante.Vendedor IsNot Nothing Then
                    ' A For loop from 0 to Count - 1 runs zero times on an empty list, so no
                    ' separate Count check is needed here.
                    For i = 0 To comprobante.Vendedor.Count - 1
                        Dim oItem As ENVendedor = comprobante.Vendedor(i)
                        ' Same presence test as the pre-check, so a seller whose four fields all
                        ' fail it gets no SellerContact; in the two-seller example only one
                        ' contact is written, holding just cbc:Name.
                        If p_ValidaNuloVacio_Cadena(oItem.Codigo) Or p_ValidaNuloVacio_Cadena(oItem.Nombre) Or p_ValidaNuloVacio_Cadena(oItem.Telefono) Or p_ValidaNuloVacio_Cadena(oItem.Correo) Then
                            .WriteStartElement("cac:SellerContact")
                            ' Each child is written only when its own value passes the test, so a
                            ' contact can hold any subset of ID, Name, Telephone and
                            ' ElectronicMail, always in that order.
                            If p_ValidaNuloVacio_Cadena(oItem.Codigo) Then
                                p_WriteElementString(writer, oItem.Codigo, "cbc:ID", "Codigo", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(oItem.Nombre) Then
                                p_WriteElementString(writer, oItem.Nombre, "cbc:Name", "Nombre", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(oItem.Telefono) Then
                                p_WriteElementString(writer, oItem.Telefono, "cbc:Telephone", "Telefono", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(oItem.Correo) Then
                                p_WriteElementString(writer, oItem.Correo, "cbc:ElectronicMail", "Correo", "C")
                            End If
                            .WriteEndElement()
                        End If
                    Next
                End If
                ' Closes cac:SellerSupplierParty, after the optional Party and all SellerContact
                ' children.
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is the group tag built
            ' from _strGrupo followed by the original message text.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


End Class

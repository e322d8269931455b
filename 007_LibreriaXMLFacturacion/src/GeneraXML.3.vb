' Writes three optional blocks of a voucher's XML through a shared XmlTextWriter: lodging data as
' numbered sac:AdditionalProperty entries, notification data as cac:BuyerCustomerParty, and
' delivery address plus sellers as cac:SellerSupplierParty. Each method first records its own name
' in _strGrupo. It returns without writing when its source data is absent or blank, and it pairs
' every WriteStartElement with a WriteEndElement, so on success the writer ends at the depth it
' started from. Field values go out through p_WriteElementString and p_WriteCData. Any failure is
' rethrown as a new Exception whose message carries the method name from _strGrupo and the
' original message.
Imports System
Imports System.Xml
Imports System.Object
Imports System.Security.Cryptography.X509Certificates
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Math
Imports ProyPruebaFirma_v1.Libreria.XML
Imports log4net.Config

Partial Public Class GeneraXML

#Region "Procedimientos privados"

    ''' <summary>
    ''' Emits one sac:AdditionalProperty per filled lodging field, each holding a fixed code in
    ''' cbc:ID and the value in cbc:Value, in code order 4000 to 4009. Fields left empty, zero or at
    ''' the default date produce nothing, so a lodging object with only PaisResidencia set yields
    ''' the single 4001 entry.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Hospedaje(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' _strGrupo is set before the Try so the catch below can name this method in its message.
        _strGrupo = "p_Genera_DatosComprobante_Hospedaje"
        Try
            ' This check is inside the Try, so a Nothing comprobante throws here and is reported
            ' through the catch with the method name attached.
            If comprobante.Hospedaje Is Nothing Then Exit Sub

            With writer
                ' VB string comparison treats Nothing as equal to "", so an unset country is
                ' skipped just like an empty one.
                If comprobante.Hospedaje.PaisPasaporte <> "" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4000", "cbc:ID", "CodigoPaisPasaporte", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisPasaporte, "cbc:Value", "ValorPaisPasaporte", "M")
                    .WriteEndElement()
                End If
                If comprobante.Hospedaje.PaisResidencia <> "" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4001", "cbc:ID", "CodigoPaisResidencia", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisResidencia, "cbc:Value", "ValorPaisResidencia", "M")
                    .WriteEndElement()
                End If
                ' Comparing the date with this string makes VB convert the string to a Date, which
                ' gives the default Date value, so an unassigned date is skipped; any other date
                ' is written in yyyy-MM-dd form.
                If comprobante.Hospedaje.FechaIngresoPais <> "01/01/0001" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4002", "cbc:ID", "CodigoFechaIngresoPais", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd"), "cbc:Value", "ValorFechaIngresoPais", "M")
                    .WriteEndElement()
                End If
                If comprobante.Hospedaje.FechaIngresoHospedaje <> "01/01/0001" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4003", "cbc:ID", "CodigoFechaIngresoHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd"), "cbc:Value", "ValorFechaIngresoHospedaje", "M")
                    .WriteEndElement()
                End If
                If comprobante.Hospedaje.FechaSalidaHospedaje <> "01/01/0001" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4004", "cbc:ID", "CodigoFechaSalidaHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd"), "cbc:Value", "ValorFechaSalidaHospedaje", "M")
                    .WriteEndElement()
                End If

                ' Only a positive count of days is written; zero, which is the default, and
                ' negative values leave out code 4005.
                If comprobante.Hospedaje.DiasPermanencia > 0 Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4005", "cbc:ID", "CodigoDiasPermanencia", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.DiasPermanencia, "cbc:Value", "ValorDiasPermanencia", "M")
                    .WriteEndElement()
                End If

                ' FechaConsumo uses the same default-date test and yyyy-MM-dd format as the three
                ' dates above.
                If comprobante.Hospedaje.FechaConsumo <> "01/01/0001" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4006", "cbc:ID", "CodigoFechaConsumo", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd"), "cbc:Value", "FechaConsumo", "M")
                    .WriteEndElement()
                End If

                ' The tourist-package entries 4007 to 4009 depend on PaqueteTuristico being
                ' present; when it is Nothing all three are skipped without touching its fields.
                If comprobante.Hospedaje.PaqueteTuristico IsNot Nothing Then
                    If comprobante.Hospedaje.PaqueteTuristico.NombreApellido <> "" Then
                        .WriteStartElement("sac:AdditionalProperty")
                        p_WriteElementString(writer, "4007", "cbc:ID", "CodigoNombreApellido", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NombreApellido, "cbc:Value", "NombreApellido", "M")
                        .WriteEndElement()
                    End If
                    If comprobante.Hospedaje.PaqueteTuristico.TipoDocumento <> "" Then
                        .WriteStartElement("sac:AdditionalProperty")
                        p_WriteElementString(writer, "4008", "cbc:ID", "CodigoTipoDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.TipoDocumento, "cbc:Value", "TipoDocumento", "M")
                        .WriteEndElement()
                    End If
                    If comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento <> "" Then
                        .WriteStartElement("sac:AdditionalProperty")
                        p_WriteElementString(writer, "4009", "cbc:ID", "CodigoNumeroDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento, "cbc:Value", "NumeroDocumento", "M")
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            ' Wraps the error as "|Grupo;<method> Motivo;<message>"; if it happens between a start
            ' and an end element, that element stays open in the writer.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the buyer's notification data from the first entry of comprobante.Notificacion as
    ''' cac:BuyerCustomerParty/cac:Party, containing in order an optional PostalAddress, an optional
    ''' PartyLegalEntity and an optional Contact. Later entries in the list are ignored.
    ''' </summary>
    Private Sub p_Genera_DatosNotificacion(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosNotificacion"
        Try
            If comprobante.Notificacion Is Nothing Then Exit Sub
            ' An empty list leaves nothing to write; without this check Item(0) would throw.
            If comprobante.Notificacion.Count < 1 Then Exit Sub
            Dim itemNotificacion As ENNotificacion = comprobante.Notificacion.Item(0)
            ' The outer elements are opened only when at least one of the nine fields is
            ' non-empty, so a blank entry adds no empty cac:BuyerCustomerParty. Example: with only
            ' Telefono set, the output is BuyerCustomerParty/Party/Contact/Telephone and nothing
            ' else.
            If itemNotificacion.Ubigeo <> "" Or itemNotificacion.Calle <> "" Or itemNotificacion.Urbanizacion <> "" Or _
                itemNotificacion.Provincia <> "" Or itemNotificacion.Departamento <> "" Or itemNotificacion.Distrito <> "" Or _
                itemNotificacion.CodPais <> "" Or itemNotificacion.NombreComercial <> "" Or itemNotificacion.Telefono <> "" Then
                With writer
                    .WriteStartElement("cac:BuyerCustomerParty")
                    .WriteStartElement("cac:Party")
                    ' The address block looks at the seven address fields only; the name and phone
                    ' are handled after it, outside cac:PostalAddress.
                    If itemNotificacion.Ubigeo <> "" Or itemNotificacion.Calle <> "" Or itemNotificacion.Urbanizacion <> "" Or _
                        itemNotificacion.Provincia <> "" Or itemNotificacion.Departamento <> "" Or itemNotificacion.Distrito <> "" Or _
                        itemNotificacion.CodPais <> "" Then
                        .WriteStartElement("cac:PostalAddress")
                        ' Ubigeo, street, province, department and district are passed to
                        ' p_WriteElementString as they are, with no emptiness test in this method;
                        ' only Urbanizacion and CodPais are gated here.
                        p_WriteElementString(writer, itemNotificacion.Ubigeo, "cbc:ID", "Codigo Ubigeo", "C")
                        p_WriteElementString(writer, itemNotificacion.Calle, "cbc:StreetName", "Direccion completa", "C")
                        ' Urbanizacion goes out through p_WriteCData inside an element opened
                        ' here, and only when p_ValidaNuloVacio_Cadena returns True for it.
                        If p_ValidaNuloVacio_Cadena(itemNotificacion.Urbanizacion) Then
                            .WriteStartElement("cbc:CitySubdivisionName")
                            p_WriteCData(writer, itemNotificacion.Urbanizacion, "Urbanizacion", "C")
                            .WriteEndElement()
                        End If
                        p_WriteElementString(writer, itemNotificacion.Provincia, "cbc:CityName", "Provincia", "C")
                        p_WriteElementString(writer, itemNotificacion.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                        p_WriteElementString(writer, itemNotificacion.Distrito, "cbc:District", "Distrito", "C")
                        ' cac:Country is only a wrapper, so it is opened just for a non-empty
                        ' country code and no empty Country element is produced.
                        If itemNotificacion.CodPais <> "" Then
                            .WriteStartElement("cac:Country")
                            p_WriteElementString(writer, itemNotificacion.CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                            .WriteEndElement()
                        End If
                        .WriteEndElement()
                    End If
                    ' The registration name needs two wrapper elements opened here, with the value
                    ' itself written through p_WriteCData.
                    If p_ValidaNuloVacio_Cadena(itemNotificacion.NombreComercial) Then
                        .WriteStartElement("cac:PartyLegalEntity")
                        .WriteStartElement("cbc:RegistrationName")
                        p_WriteCData(writer, itemNotificacion.NombreComercial, "NombreComercial", "C")
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                    If itemNotificacion.Telefono <> "" Then
                        .WriteStartElement("cac:Contact")
                        p_WriteElementString(writer, itemNotificacion.Telefono, "cbc:Telephone", "Telefono", "C")
                        .WriteEndElement()
                    End If
                    .WriteEndElement() ' Cerrar cac:Party
                    .WriteEndElement() ' Cerrar cac:BuyerCustomerParty
                End With
            End If
        Catch ex As Exception
            ' Same wrapping as the other methods, except the message starts with "|Proc;" instead
            ' of "|Grupo;".
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:SellerSupplierParty, with the first delivery address as Party and one
    ''' SellerContact for each seller that has data. The element is opened only when the first
    ''' address or some seller has at least one field set.
    ''' </summary>
    Private Sub p_Genera_DatosVendedor(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosVendedor"
        ' lExistenDatos collects, over both sources, whether there is anything to write; it alone
        ' decides whether cac:SellerSupplierParty is opened.
        Dim lExistenDatos As Boolean = False
        Try
            ' The method returns early only when both lists are Nothing; if just one of them is
            ' Nothing, the other is still checked below.
            If comprobante.DireccionEntregaBienServicio Is Nothing AndAlso comprobante.Vendedor Is Nothing Then Exit Sub

            If comprobante.DireccionEntregaBienServicio IsNot Nothing Then
                If comprobante.DireccionEntregaBienServicio.Count > 0 Then
                    ' Only the first delivery address is written, so only it is checked.
                    Dim item As ENDireccionEntregaBienServicio = comprobante.DireccionEntregaBienServicio.Item(0)
                        If p_ValidaNuloVacio_Cadena(item.Calle) Or p_ValidaNuloVacio_Cadena(item.CodDistrito) Or p_ValidaNuloVacio_Cadena(item.CodPais) Or _
                               p_ValidaNuloVacio_Cadena(item.Departamento) Or p_ValidaNuloVacio_Cadena(item.Distrito) Or p_ValidaNuloVacio_Cadena(item.Provincia) Or _
                               p_ValidaNuloVacio_Cadena(item.Urbanizacion) Then
                            lExistenDatos = True
                        End If
                End If
            End If
            ' Scans every seller. A single seller with any of code, name, phone or mail set is
            ' enough to set lExistenDatos, and the loop carries on after a match without changing
            ' the result.
            If comprobante.Vendedor IsNot Nothing Then
                If comprobante.Vendedor.Count > 0 Then
                    For i As Integer = 0 To comprobante.Vendedor.Count - 1
                        If p_ValidaNuloVacio_Cadena(comprobante.Vendedor.Item(i).Codigo) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor.Item(i).Nombre) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor.Item(i).Telefono) Or p_ValidaNuloVacio_Cadena(comprobante.Vendedor.Item(i).Correo) Then
                            lExistenDatos = True
                        End If
                    Next
                End If
            End If
            If lExistenDatos Then

                With writer
                    .WriteStartElement("cac:SellerSupplierParty")
                    ' From here the address is tested with <> "" instead of
                    ' p_ValidaNuloVacio_Cadena. With no address and two sellers that have data,
                    ' SellerSupplierParty holds just two SellerContact elements and no cac:Party.
                    If comprobante.DireccionEntregaBienServicio IsNot Nothing Then
                        If comprobante.DireccionEntregaBienServicio.Count > 0 Then
                            Dim itemDireccion As ENDireccionEntregaBienServicio = comprobante.DireccionEntregaBienServicio.Item(0)
                            If itemDireccion.CodDistrito <> "" Or itemDireccion.Calle <> "" Or itemDireccion.Urbanizacion <> "" Or _
                                itemDireccion.Provincia <> "" Or itemDireccion.Departamento <> "" Or itemDireccion.Distrito <> "" Or _
                                itemDireccion.CodPais <> "" Then
                                .WriteStartElement("cac:Party")

                                ' Repeats the enclosing condition on the same fields, so
                                ' PostalAddress is written whenever Party is.
                                If itemDireccion.CodDistrito <> "" Or itemDireccion.Calle <> "" Or itemDireccion.Urbanizacion <> "" Or _
                                itemDireccion.Provincia <> "" Or itemDireccion.Departamento <> "" Or itemDireccion.Distrito <> "" Or _
                                itemDireccion.CodPais <> "" Then
                                    .WriteStartElement("cac:PostalAddress")
                                    ' CodDistrito fills cbc:ID here, the element that the
                                    ' notification address fills from Ubigeo.
                                    p_WriteElementString(writer, itemDireccion.CodDistrito, "cbc:ID", "Codigo Ubigeo", "C")
                                    ' Once PostalAddress is open, the street, urbanization,
                                    ' province, department and district elements are always opened
                                    ' whatever their values, and each value is handed to
                                    ' p_WriteCData.
                                    .WriteStartElement("cbc:StreetName")
                                    p_WriteCData(writer, itemDireccion.Calle, "Direccion completa", "C")
                                    .WriteEndElement()
                                    .WriteStartElement("cbc:CitySubdivisionName")
                                    p_WriteCData(writer, itemDireccion.Urbanizacion, "Urbanización", "C")
                                    .WriteEndElement()
                                    .WriteStartElement("cbc:CityName")
                                    p_WriteCData(writer, itemDireccion.Provincia, "Provincia", "C")
                                    .WriteEndElement()
                                    .WriteStartElement("cbc:CountrySubentity")
                                    p_WriteCData(writer, itemDireccion.Departamento, "Departamento", "C")
                                    .WriteEndElement()
                                    .WriteStartElement("cbc:District")
                                    p_WriteCData(writer, itemDireccion.Distrito, "Distrito", "C")
                                    .WriteEndElement()
                                    ' As in the notification address, cac:Country appears only
                                    ' with a non-empty country code.
                                    If itemDireccion.CodPais <> "" Then
                                        .WriteStartElement("cac:Country")
                                        p_WriteElementString(writer, itemDireccion.CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                        .WriteEndElement()
                                    End If
                                    .WriteEndElement()
                                End If
                                ' Closes cac:Party, after cac:PostalAddress was closed just above.
                                .WriteEndElement()
                            End If
                        End If
                    End If
                    ' No Count check is needed here: with zero sellers the loop runs from 0 to -1
                    ' and does nothing.
                    If comprobante.Vendedor IsNot Nothing Then
                        For i As Integer = 0 To comprobante.Vendedor.Count - 1
                            Dim itemVendedor As ENVendedor = comprobante.Vendedor.Item(i)
                            ' Sellers with all four fields blank are skipped by the same test that
                            ' set lExistenDatos. Inside each SellerContact, a child element is
                            ' added only for a field that passes p_ValidaNuloVacio_Cadena.
                            If p_ValidaNuloVacio_Cadena(itemVendedor.Codigo) Or p_ValidaNuloVacio_Cadena(itemVendedor.Nombre) Or p_ValidaNuloVacio_Cadena(itemVendedor.Telefono) Or p_ValidaNuloVacio_Cadena(itemVendedor.Correo) Then
                                .WriteStartElement("cac:SellerContact")
                                If p_ValidaNuloVacio_Cadena(itemVendedor.Codigo) Then
                                    p_WriteElementString(writer, itemVendedor.Codigo, "cbc:ID", "Codigo", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(itemVendedor.Nombre) Then
                                    p_WriteElementString(writer, itemVendedor.Nombre, "cbc:Name", "Nombre", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(itemVendedor.Telefono) Then
                                    p_WriteElementString(writer, itemVendedor.Telefono, "cbc:Telephone", "Telefono", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(itemVendedor.Correo) Then
                                    p_WriteElementString(writer, itemVendedor.Correo, "cbc:ElectronicMail", "Correo", "C")
                                End If
                                .WriteEndElement()
                            End If
                        Next
                    End If

                    ' Closes cac:SellerSupplierParty, matching the start that was written because
                    ' lExistenDatos was True.
                    .WriteEndElement()
                End With
            End If

        Catch ex As Exception
            ' Rethrows with the "|Grupo;" prefix and this method's name; any element already
            ' started at that point stays open in the writer.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

End Class

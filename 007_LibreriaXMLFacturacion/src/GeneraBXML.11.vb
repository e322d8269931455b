' Writes optional UBL extension blocks for an electronic invoice into a shared XmlTextWriter,
' taking the data from an ENComprobante. These blocks cover per-item selling data, rounding, the
' EVDARIA network, a copy recipient, foreign-trade data and a free-form grid. Each method opens an
' ext:UBLExtension, an ext:ExtensionContent and its own container only when there is data to
' write, then fills it through the class's p_Write* helpers. It closes exactly the elements it
' opened, so the writer's nesting is balanced again when it returns. Each method first stores its
' own name in the shared _strGrupo field, and any failure is rethrown as a message of the form
' "|Proc;<name> Motivo;<original message>".
Imports System.Data.SqlClient
Imports System.Xml
Imports log4net
Imports System.Security.Cryptography

Partial Public Class GeneraBXML

    ''' <summary>
    ''' Two passes over ComprobanteDetalle. The first pass only decides whether any item carries a
    ''' value worth reporting, and if so opens the wrapper once. The second pass writes the per-item
    ''' content. For example, with the items [A, B, Nothing, C] where only B has a Sku, the wrapper
    ''' opens when B is checked, Details are written for A and B, and C is never read because the
    ''' Nothing entry stops both loops.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_PrecioVentaItem"
        Dim oProcesaFactura As New ProcesaFactura
        Try
            Dim i As Integer
            Dim flag As Boolean = False
            ' escritor refers to the same writer object as writer, so the elements it opens and
            ' the ones the helpers write through writer nest together in a single stream.
            Dim escritor As XmlTextWriter = writer
            If comprobante.ComprobanteDetalle IsNot Nothing Then
                If comprobante.ComprobanteDetalle.Count > 0 Then

                    For i = 0 To comprobante.ComprobanteDetalle.Count - 1
                        ' A Nothing entry ends the scan. Items after it are not checked, so they
                        ' cannot trigger the wrapper.
                        If comprobante.ComprobanteDetalle(i) Is Nothing Then
                            Exit For
                        End If

                        ' A string field counts when p_ValidaNuloVacio_Cadena returns True for it,
                        ' and a numeric field counts when it is above zero. The same tests guard
                        ' each element in the second pass. As a result, an item that passes here
                        ' has at least one optional child in its Detail.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).GlosaLibreDescripcion) OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).Sku) OrElse
                            comprobante.ComprobanteDetalle(i).PrecioVentaItem > 0 OrElse
                            comprobante.ComprobanteDetalle(i).PesoNeto > 0 OrElse
                            comprobante.ComprobanteDetalle(i).ImporteBrutoItem > 0 OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).CodigoAlmacenItem) OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).BultoUnidad) OrElse
                            comprobante.ComprobanteDetalle(i).Bulto > 0 OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).GuiaRemision) OrElse
                            comprobante.ComprobanteDetalle(i).BaseComision > 0 OrElse
                            comprobante.ComprobanteDetalle(i).Costo > 0 OrElse
                            comprobante.ComprobanteDetalle(i).Comision > 0 OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).Poliza) Or
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).OrigenDestino) OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).OrdenFabricacion) OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).Lote) OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).UnidadMedidaEmisor) OrElse
                            comprobante.ComprobanteDetalle(i).Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" OrElse
                            comprobante.ComprobanteDetalle(i).FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" OrElse
                            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(i).OrdenCompraCliente) Then
                            ' These three elements stay open through the whole second pass and are
                            ' closed in reverse order after it.
                            escritor.WriteStartElement("ext:UBLExtension")
                            escritor.WriteStartElement("ext:ExtensionContent")
                            escritor.WriteStartElement("sac:Additionalsellingprice")
                            ' flag records that the wrapper was opened. Without it the closing
                            ' WriteEndElement calls would run without matching start elements.
                            flag = True
                            Exit For
                        End If
                    Next
                    ' The second pass writes a sac:Detail for every item up to the first empty
                    ' entry, including items with no optional data. Each Detail always holds at
                    ' least cbc:Item.
                    If flag Then
                        For Each row As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                            If row Is Nothing Then
                                Exit For
                            End If
                            escritor.WriteStartElement("sac:Detail")

                            ' cbc:Item is written unconditionally, so every Detail has at least
                            ' this child.
                            p_WriteElementString(writer, row.Item, "cbc:Item", "Item", "C")

                            If row.BaseComision > 0 Then
                                p_WriteElementString(writer, row.BaseComision, "cbc:BasedCommission", "BaseComision", "C")
                            End If

                            If row.Costo > 0 Then
                                p_WriteElementString(writer, row.Costo, "cbc:Cost", "Costo", "C")
                            End If

                            If row.Comision > 0 Then
                                p_WriteElementString(writer, row.Comision, "cbc:Commission", "Comision", "C")
                            End If
                            If row.PrecioVentaItem > 0 Then

                                escritor.WriteStartElement("cbc:PriceAmountItem")
                                ' The currencyID attribute has to be written right after
                                ' WriteStartElement and before the amount text, because the writer
                                ' accepts attributes only before element content.
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")

                                ' The price is written as the text of cbc:PriceAmountItem after it
                                ' passes through ProcesaFactura.f_transformar_decimales.
                                p_WriteValues(writer, oProcesaFactura.f_transformar_decimales(row.PrecioVentaItem), "Monto", "C")
                                escritor.WriteEndElement()
                            End If

                            If row.Bulto > 0 Then
                                ' When a package unit is present, Bulto is written as the text of
                                ' cbc:packages, with the unit in a UnitCode attribute. Otherwise
                                ' cbc:packages holds only the converted Bulto value. Either way,
                                ' nothing is written unless Bulto is above zero.
                                If p_ValidaNuloVacio_Cadena(row.BultoUnidad) Then 'solo se escribe para el XML si es que trae atributo unitCode
                                    escritor.WriteStartElement("cbc:packages")
                                    p_WriteAtributotString(writer, row.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                    p_WriteValues(writer, oProcesaFactura.f_transformar_decimales(row.Bulto), "Bulto", "M")
                                    escritor.WriteEndElement()
                                Else
                                    p_WriteElementString(writer, oProcesaFactura.f_transformar_decimales(row.Bulto), "cbc:packages", "Bulto", "C")
                                End If
                            End If

                            If row.PesoNeto > 0 Then
                                p_WriteElementString(writer, row.PesoNeto, "cbc:NetWT", "PesoNeto", "C")
                            End If

                            If row.ImporteBrutoItem > 0 Then
                                p_WriteElementString(writer, row.ImporteBrutoItem, "cbc:GrossAmountItem", "ImporteBrutoItem", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.GuiaRemision) Then
                                p_WriteElementStringNulo(writer, row.GuiaRemision, "cbc:Guide", "GuiaRemision", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.CodigoAlmacenItem) Then
                                p_WriteElementStringNulo(writer, row.CodigoAlmacenItem, "cbc:StockCode", "CodigoAlmacenItem", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.Lote) Then
                                p_WriteElementStringNulo(writer, row.Lote, "cbc:Lote", "Lote", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.OrdenFabricacion) Then
                                p_WriteElementStringNulo(writer, row.OrdenFabricacion, "cbc:ManufacturingOrder", "OrdenFabricacion", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.Poliza) Then
                                p_WriteElementStringNulo(writer, row.Poliza, "cbc:Policy", "Poliza", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.OrigenDestino) Then
                                p_WriteElementStringNulo(writer, row.OrigenDestino, "cbc:OriginDestiny", "OrigenDestino", "C")
                            End If

                            ' The date is written in yyyy-MM-dd form, the same format the sentinel
                            ' test compares against.
                            If row.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                p_WriteElementString(writer, row.Fecha.ToString("yyyy-MM-dd"), "cbc:Date", "Fecha", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.UnidadMedidaEmisor) Then
                                p_WriteElementStringNulo(writer, row.UnidadMedidaEmisor, "cbc:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                            End If

                            If row.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                p_WriteElementString(writer, row.FechaCaducidad.ToString("yyyy-MM-dd"), "cbc:Expirydate", "FechaCaducidad", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.Sku) Then
                                p_WriteElementStringNulo(writer, row.Sku, "cbc:Sku", "Sku", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(row.OrdenCompraCliente) Then
                                p_WriteElementStringNulo(writer, row.OrdenCompraCliente, "cbc:CustomerPurchaseOrder", "OrdenCompraCliente", "C")
                            End If

                            ' The free-text description is wrapped in a CDATA section inside its
                            ' element, so its characters go out without entity escaping.
                            If ModUtil.p_ValidaNuloVacio_Cadena(row.GlosaLibreDescripcion) Then
                                escritor.WriteStartElement("cbc:GlosaLibreDescripcion")
                                p_WriteCData(writer, row.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                escritor.WriteEndElement()
                            End If

                            ' Closes the sac:Detail opened at the top of this iteration.
                            escritor.WriteEndElement()
                        Next
                        escritor.WriteEndElement() 'Cierra Eslemento additionalsellingprice
                        escritor.WriteEndElement() 'Cierra Eslemento extension contenct
                        escritor.WriteEndElement() 'Cierra Eslemento ubl extension
                    End If
                End If
            End If

            ' This clears only the local alias. The caller's writer stays open and usable.
            escritor = Nothing
        Catch ex As Exception
            ' The new exception carries the original message text, prefixed with this method's
            ' name from _strGrupo.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Writes the rounding rows. A row is used only when both MontoRedondeo and TotalAPagar are
    ''' above zero, and the first pass opens the wrapper as soon as one row qualifies. For example,
    ''' with the rows (0.5, 100) and (0, 50), the wrapper opens and a single sac:round is written
    ''' for (0.5, 100). If no row qualifies, nothing is written at all.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_redondeo"
        Try
            Dim flag As Boolean = False
            Dim escritor As XmlTextWriter = writer

            If comprobante.redondeo IsNot Nothing Then
                If comprobante.redondeo.Count > 0 Then
                    ' Unlike the detail loop, this loop reads each entry's properties without
                    ' checking for Nothing first.
                    For Each rowc As ENRedondeo In comprobante.redondeo
                        If rowc.MontoRedondeo > 0 And rowc.TotalAPagar > 0 Then
                            escritor.WriteStartElement("ext:UBLExtension")
                            escritor.WriteStartElement("ext:ExtensionContent")
                            escritor.WriteStartElement("sac:AdditionalRound")
                            flag = True
                            Exit For
                        End If
                    Next

                    If flag Then
                        For Each row As ENRedondeo In comprobante.redondeo

                            ' The second pass applies the same test as the first, so the rows it
                            ' skips are exactly the ones that could not have opened the wrapper.
                            If row.MontoRedondeo > 0 And row.TotalAPagar > 0 Then
                                escritor.WriteStartElement("sac:round")
                                ' Each qualifying row produces a pair: the rounding amount
                                ' followed by the amount payable.
                                p_WriteElementString(writer, row.MontoRedondeo, "cbc:PayableRoundingAmount", "MontoRedondeo", "C")
                                p_WriteElementString(writer, row.TotalAPagar, "cbc:PayableAmount", "TotalAPagar", "C")
                                escritor.WriteEndElement() 'Cierra elemento round
                            End If
                        Next

                        escritor.WriteEndElement() 'Cierra Eslemento additionalround
                        escritor.WriteEndElement() 'Cierra Eslemento extension contenct
                        escritor.WriteEndElement() 'Cierra Eslemento ubl extension
                    End If
                End If
            End If
            escritor = Nothing
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Writes the customer's network value inside a four-level EVDARIA wrapper. The method writes
    ''' nothing when Network is Nothing or when its string form is empty.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_EVDARIA"
        Try
            If comprobante.Network IsNot Nothing Then

                If comprobante.Network.ToString <> "" Then
                    Dim escritor As XmlTextWriter = writer
                    escritor.WriteStartElement("ext:UBLExtension")
                    escritor.WriteStartElement("ext:ExtensionContent")
                    escritor.WriteStartElement("sac:AdditionalInformationEVDARIA")
                    escritor.WriteStartElement("sac:EVDARIACustomer")
                    ' This is the only leaf in the block. The four WriteEndElement calls that
                    ' follow unwind sac:EVDARIACustomer, sac:AdditionalInformationEVDARIA,
                    ' ext:ExtensionContent and ext:UBLExtension, in that order.
                    p_WriteElementString(writer, comprobante.Network, "cbc:Network", "Network", "C")
                    escritor.WriteEndElement() 'Cierra Eslemento tcicustomer
                    escritor.WriteEndElement() 'Cierra Eslemento additionalinformationtci
                    escritor.WriteEndElement() 'Cierra Eslemento extension contenct
                    escritor.WriteEndElement() 'Cierra Eslemento ubl extension
                    escritor = Nothing
                End If
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Writes the third-party copy address, but only when p_ValidaNuloVacio_Cadena returns True for
    ''' CorreoJsonTercero.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ReceptorOpcionales"
        Try
            If p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) Then
                Dim escritor As XmlTextWriter = writer
                escritor.WriteStartElement("ext:UBLExtension")
                escritor.WriteStartElement("ext:ExtensionContent")
                escritor.WriteStartElement("sac:AdditionalInformationCustomer")
                escritor.WriteStartElement("sac:MailCopy")
                escritor.WriteStartElement("cbc:CopyRecipient")
                ' The address goes into cbc:CopyRecipient as CDATA, so the text is written as it
                ' is, without entity escaping.
                p_WriteCData(writer, comprobante.CorreoJsonTercero, "CorreoJsonTercero", "C")
                ' There are five nested elements, so five closes are needed to get back to the
                ' level where this method started.
                escritor.WriteEndElement() 'Cierra Eslemento copyrecipient
                escritor.WriteEndElement() 'Cierra Eslemento mailcopy
                escritor.WriteEndElement() 'Cierra Eslemento additionalinformationcustomer
                escritor.WriteEndElement() 'Cierra Eslemento extension contenct
                escritor.WriteEndElement() 'Cierra Eslemento ubl extension
                escritor = Nothing
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Opens the foreign-trade container whenever ComercioExterior has at least one entry, then
    ''' delegates the content to two helpers.
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ComercioExterior"
        Try
            Dim escritor As XmlTextWriter = writer
            If comprobante.ComercioExterior IsNot Nothing AndAlso comprobante.ComercioExterior.Count >= 1 Then
                escritor.WriteStartElement("ext:UBLExtension")
                escritor.WriteStartElement("ext:ExtensionContent")
                escritor.WriteStartElement("cac:AdditionalInformationComex")
                ' The header helper runs before the detail helper, so the header data comes first
                ' inside cac:AdditionalInformationComex. Both helpers must leave their own
                ' elements closed before the three closes below run.
                p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)
                ' The detail helper receives the invoice's ComprobanteDetalle list, not the
                ' ComercioExterior entries.
                p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)
                escritor.WriteEndElement() 'Cierra Eslemento additionalinformationcomex
                escritor.WriteEndElement() 'Cierra Eslemento extensioncontenct
                escritor.WriteEndElement() 'Cierra Eslemento ublextension
            End If
            escritor = Nothing
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid rows as sac:Linea elements. The wrapper is opened as soon as the list is
    ''' non-empty, before any row is checked, so if no row qualifies the container is still emitted
    ''' with no children.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComprobante"
        Try
            If comprobante.ComprobanteGrilla IsNot Nothing Then
                If comprobante.ComprobanteGrilla.Count > 0 Then
                    Dim escritor As XmlTextWriter = writer
                    escritor.WriteStartElement("ext:UBLExtension")
                    escritor.WriteStartElement("ext:ExtensionContent")
                    escritor.WriteStartElement("cac:AdditionalInformationGrilla")
                    For i As Integer = 0 To comprobante.ComprobanteGrilla.Count - 1
                        ' A row is written when either its Description or its valor passes
                        ' p_ValidaNuloVacio_Cadena. Both child elements are then written, even if
                        ' only one of the two fields passed. For example, a row with a description
                        ' and no value still yields a cbc:Value element. Because Or is not
                        ' short-circuiting, both checks always run.
                        If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(i).Descripcion) Or
                            p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(i).valor) Then

                            escritor.WriteStartElement("sac:Linea")
                            p_WriteElementString(writer, comprobante.ComprobanteGrilla(i).Descripcion, "cbc:Description", "Descripcion", "C")
                            p_WriteElementString(writer, comprobante.ComprobanteGrilla(i).valor, "cbc:Value", "valor", "C")
                            escritor.WriteEndElement()
                        End If

                    Next
                    escritor.WriteEndElement() 'Cierra Eslemento additionalinformationgrilla
                    escritor.WriteEndElement() 'Cierra Eslemento extensioncontenct
                    escritor.WriteEndElement() 'Cierra Eslemento ublextension
                    ' This clears only the local alias. The caller's writer keeps its state.
                    escritor = Nothing
                End If
            End If
        Catch ex As Exception
            ' The rethrown exception is labelled with this method's name through the shared
            ' _strGrupo field.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
        End Try
    End Sub

End Class

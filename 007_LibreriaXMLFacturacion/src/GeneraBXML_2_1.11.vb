' Writes parts of a UBL electronic invoice through a shared XmlTextWriter: the per-line tax block,
' and several ext:UBLExtension blocks with evdaria data (extra line data, rounding, network, a
' copy-recipient mail, foreign trade and a free description/value grid). Each method reads the
' ENComprobante it is given and checks its fields to decide whether anything qualifies. If
' something does, it writes the elements and, when it completes, closes as many as it opened, so
' the writer is back at the depth it was called at. The extension writers start with
' ext:UBLExtension, so the caller must already have ext:UBLExtensions open with the ext and
' evdaria prefixes declared. Every method stores its own name in the shared _strGrupo field and
' rethrows any failure as a new exception carrying that name.
Imports system
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml

Partial Public Class GeneraBXML_2_1

#Region "IMPUESTOS_por_detalle"

    ''' <summary>
    ''' Writes one cac:TaxTotal for a detail line. The total amount comes from
    ''' comprobanteDetalle.ImpuestoTotal, and one cac:TaxSubtotal is added for each qualifying entry
    ''' of listaDetalleImpuestos. The code does not check that the subtotals add up to the total;
    ''' the two figures are written independently.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As System.Xml.XmlTextWriter, ByVal listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos), ByVal comprobante As ENComprobante, ByVal comprobanteDetalle As ENComprobanteDetalle)
        ' Set before any writing so that the catch below reports this method's name. The value
        ' sits in a class-level field, so it holds whatever name was stored last when the catch
        ' reads it.
        _strGrupo = "p_Genera_ImpuestoDetalles"
        Try

            ' A Nothing list writes nothing at all. An empty list still writes a TaxTotal that
            ' holds only the TaxAmount.
            If Not (listaDetalleImpuestos Is Nothing) Then
                With writer
                    .WriteStartElement("cac:TaxTotal")
                    .WriteStartElement("cbc:TaxAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' Rounding happens before formatting. For example, 18.456 becomes "18.46" and
                    ' 5 becomes "5.00". For Decimal values the default midpoint rule rounds to
                    ' even, so 2.345 becomes "2.34".
                    p_WriteValues(writer, Math.Round(comprobanteDetalle.ImpuestoTotal, 2).ToString("#0.00"), "Importe", "C")
                    .WriteEndElement()

                    '20200317 - se habilita emision con ISC de un solo detalle
                    For Each objImpuesto As ENComprobanteDetalleImpuestos In listaDetalleImpuestos
                        ' These flags are computed once per tax entry. The subtotal test and the
                        ' nested tests below reuse them instead of re-reading the fields.
                        Dim blnImporteTributo = p_ValidaNuloVacio(objImpuesto.ImporteTributo)
                        Dim blnAfectacionIGV = p_ValidaNuloVacio(objImpuesto.AfectacionIGV)
                        Dim blnCodigoTributo = p_ValidaNuloVacio(objImpuesto.CodigoTributo)
                        Dim blnDesTributo = p_ValidaNuloVacio(objImpuesto.DesTributo)
                        Dim blnCodigoUN = p_ValidaNuloVacio(objImpuesto.CodigoUN)
                        Dim blnISCMontoBase = p_ValidaMontos(objImpuesto.ImporteTributo)
                        Dim blnSistemaISC = p_ValidaNuloVacio(objImpuesto.SistemaISC)
                        '20201120 - se permite pasar detalle con MontoBase distinto de cero sin impuesto
                        If (blnImporteTributo And (blnAfectacionIGV Or blnSistemaISC) And blnCodigoTributo And blnDesTributo And blnCodigoUN) Then
                            .WriteStartElement("cac:TaxSubtotal")
                            '20201302 - se agrega monto base por tipo impuesto
                            .WriteStartElement("cbc:TaxableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            ' MontoBase is rounded and formatted the same way as the total. For
                            ' example, 100 becomes "100.00" and 0.5 becomes "0.50".
                            p_WriteValues(writer, Math.Round(objImpuesto.MontoBase, 2).ToString("#0.00"), "MontoBase", "M")
                            .WriteEndElement()

                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(objImpuesto.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()

                            '20200717 - se agrega porcentaje impuesto al total y subtotal de impuesto
                            If p_ValidaMontos(objImpuesto.ImpuestoPorcentual) = True Then
                                p_WriteElementString(writer, objImpuesto.ImpuestoPorcentual, "cbc:Percent", "ImpuestoPorcentual", "C")
                            End If


                            ' The subtotal is opened only when these same flags hold, so every
                            ' TaxSubtotal written here also gets a TaxCategory.
                            If ((blnAfectacionIGV Or blnSistemaISC) And blnCodigoTributo And blnDesTributo And blnCodigoUN) Then
                                .WriteStartElement("cac:TaxCategory")
                                ' Zero still passes this test and is written as a Percent of 0.
                                ' Only negative rates are left out: a rate of 18 writes 18, while
                                ' -1 writes nothing.
                                If objImpuesto.TasaAplicada >= 0 Then
                                    p_WriteElementString(writer, objImpuesto.TasaAplicada, "cbc:Percent", "Name", "C")
                                End If

                                ' The string checks on SistemaISC and AfectacionIGV are separate
                                ' from the flags above. An entry can therefore have TierRange, an
                                ' exemption code, or both.
                                If p_ValidaNuloVacio_Cadena(objImpuesto.SistemaISC) Then
                                    p_WriteElementString(writer, objImpuesto.SistemaISC, "cbc:TierRange", "SistemaISC", "M")
                                End If

                                If p_ValidaNuloVacio_Cadena(objImpuesto.AfectacionIGV) Then
                                    ' The list agency, name and catalogue URI attributes are
                                    ' constant literals. Only the element's text comes from
                                    ' AfectacionIGV.
                                    .WriteStartElement("cbc:TaxExemptionReasonCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Afectacion del IGV", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo07", "listURI", "listURI", "M")
                                    p_WriteValues(writer, objImpuesto.AfectacionIGV, "AfectacionIGV", "M")
                                    .WriteEndElement()
                                End If


                                ' The outer test already required these three flags, so every
                                ' TaxCategory written here gets a TaxScheme. Its ID carries
                                ' constant catalogue attributes and CodigoTributo as text.
                                If blnCodigoTributo And blnDesTributo And blnCodigoUN Then
                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, objImpuesto.CodigoTributo, "CodigoTributo", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, objImpuesto.DesTributo, "cbc:Name", "Descripcion", "M")
                                    p_WriteElementString(writer, objImpuesto.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                    .WriteEndElement()
                                End If
                                ' Closes TaxCategory. The next two closes end the TaxSubtotal and
                                ' then the TaxTotal that was opened before the loop.
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If
                    Next
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            ' Only the message text is carried over, in the form "|Proc;p_Genera_ImpuestoDetalles
            ' Motivo;" followed by the original message. Every method in this class uses the same
            ' format.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "PRECIOS_VENTA"

    ''' <summary>
    ''' Writes one evdaria:Additionalsellingprice extension that holds an evdaria:Detail for each
    ''' line. This happens in two passes: the first pass only decides whether any line has extra
    ''' data, and the second pass writes the block.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_PrecioVentaItem"
        ' This instance is used only for f_transformar_decimales on the sale price and the package
        ' count. All other amounts are passed through unchanged.
        Dim objTruncate As New ProcesaFactura

        Try
            ' Records whether the three wrapper elements were opened, so the second pass and the
            ' three closes at the end run only in that case.
            Dim SunatFieldEExtensionOpen As Boolean = False

            With writer
                If Not (comprobante.ComprobanteDetalle Is Nothing) Then
                    If (comprobante.ComprobanteDetalle.Count > 0) Then
                        ' The scan stops at the first line that qualifies. For example, with three
                        ' lines where only the second has a Sku, the block opens at index 1 and
                        ' index 2 is never checked.
                        For intCont = 0 To comprobante.ComprobanteDetalle.Count - 1
                            ' te sale del ciclo for porque no hay mas objetos en la lista
                            If comprobante.ComprobanteDetalle(intCont) Is Nothing Then Exit For

                            ' Any listed field, positive amount or date other than 0001-01-01
                            ' opens the block.
                            If (
                                 (
                                   (
                                      p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).GlosaLibreDescripcion) OrElse
                                      p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).Sku) OrElse
                                      (comprobante.ComprobanteDetalle(intCont).PrecioVentaItem > 0) OrElse
                                      (comprobante.ComprobanteDetalle(intCont).PesoNeto > 0) OrElse
                                      (comprobante.ComprobanteDetalle(intCont).ImporteBrutoItem > 0) OrElse
                                      p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).CodigoAlmacenItem) OrElse
                                      p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).BultoUnidad) OrElse
                                      (comprobante.ComprobanteDetalle(intCont).Bulto > 0) OrElse
                                      p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).GuiaRemision) OrElse
                                      (comprobante.ComprobanteDetalle(intCont).BaseComision > 0) OrElse
                                      (comprobante.ComprobanteDetalle(intCont).Costo > 0) OrElse
                                      (comprobante.ComprobanteDetalle(intCont).Comision > 0)
                                   ) OrElse
                                   p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).Poliza)
                                 ) Or
                                 p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).OrigenDestino)
                               ) _
                               OrElse p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).OrdenFabricacion) _
                               OrElse p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).Lote) _
                               OrElse p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).UnidadMedidaEmisor) _
                               OrElse comprobante.ComprobanteDetalle(intCont).Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" _
                               OrElse comprobante.ComprobanteDetalle(intCont).FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" _
                               OrElse (p_ValidaNuloVacio_Cadena(comprobante.ComprobanteDetalle(intCont).OrdenCompraCliente)) Then

                                ' The ext and evdaria prefixes are part of the literal names, so
                                ' they must be declared on an ancestor element. The writer must be
                                ' inside ext:UBLExtensions here.
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:Additionalsellingprice")
                                ' Once the flag is set, the loop is left at once. This keeps the
                                ' wrappers from being opened twice when several lines qualify.
                                SunatFieldEExtensionOpen = True
                                Exit For

                            End If
                        Next

                        ' After the block is open, every line up to the first Nothing gets a
                        ' Detail, not only the lines that qualified. In the Sku example, all three
                        ' lines get a Detail with an Item, and only the second gets a Sku.
                        If SunatFieldEExtensionOpen Then
                            For Each objDetallePrecioVenta As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                                ' te sale del ciclo for porque no hay mas objetos en la lista
                                If objDetallePrecioVenta Is Nothing Then Exit For

                                .WriteStartElement("evdaria:Detail")

                                ' Item is written for every Detail without any check, so each
                                ' Detail carries at least this element.
                                p_WriteElementString(writer, objDetallePrecioVenta.Item, "evdaria:Item", "Item", "C")

                                If objDetallePrecioVenta.BaseComision > 0 Then
                                    p_WriteElementString(writer, objDetallePrecioVenta.BaseComision, "evdaria:BasedCommission", "BaseComision", "C")
                                End If

                                If objDetallePrecioVenta.Costo > 0 Then
                                    p_WriteElementString(writer, objDetallePrecioVenta.Costo, "evdaria:Cost", "Costo", "C")
                                End If

                                If objDetallePrecioVenta.Comision > 0 Then
                                    p_WriteElementString(writer, objDetallePrecioVenta.Comision, "evdaria:Commission", "Comision", "C")
                                End If

                                ' The price is written with a currencyID attribute taken from the
                                ' document's Moneda. Its text is passed through
                                ' f_transformar_decimales.
                                If objDetallePrecioVenta.PrecioVentaItem > 0 Then
                                    .WriteStartElement("evdaria:PriceAmountItem")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                    p_WriteValues(writer, objTruncate.f_transformar_decimales(objDetallePrecioVenta.PrecioVentaItem), "Monto", "C")
                                    .WriteEndElement()
                                End If

                                ' The packages element depends only on BultoUnidad. A line whose
                                ' Bulto is above zero but whose BultoUnidad is empty can still
                                ' open the block, but it gets no packages element.
                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.BultoUnidad) Then
                                    .WriteStartElement("evdaria:packages")
                                    p_WriteAtributotString(writer, objDetallePrecioVenta.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                    p_WriteValues(writer, objTruncate.f_transformar_decimales(objDetallePrecioVenta.Bulto), "Bulto", "M")
                                    .WriteEndElement()
                                End If

                                If objDetallePrecioVenta.PesoNeto > 0 Then
                                    p_WriteElementString(writer, objDetallePrecioVenta.PesoNeto, "evdaria:NetWT", "PesoNeto", "C")
                                End If

                                If objDetallePrecioVenta.ImporteBrutoItem > 0 Then
                                    p_WriteElementString(writer, objDetallePrecioVenta.ImporteBrutoItem, "evdaria:GrossAmountItem", "ImporteBrutoItem", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.GuiaRemision) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.GuiaRemision, "evdaria:Guide", "GuiaRemision", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.CodigoAlmacenItem) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.CodigoAlmacenItem, "evdaria:StockCode", "CodigoAlmacenItem", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.Lote) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.Lote, "evdaria:Lote", "Lote", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.OrdenFabricacion) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.OrdenFabricacion, "evdaria:ManufacturingOrder", "OrdenFabricacion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.Poliza) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.Poliza, "evdaria:Policy", "Poliza", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.OrigenDestino) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.OrigenDestino, "evdaria:OriginDestiny", "OrigenDestino", "C")
                                End If


                                ' An unset DateTime formats as "0001-01-01", so comparing against
                                ' that text skips dates that were never filled in. Any other date
                                ' is written as yyyy-MM-dd, for example "2024-03-05".
                                If Not objDetallePrecioVenta.Fecha.ToString("yyyy-MM-dd") = "0001-01-01" Then
                                    p_WriteElementString(writer, objDetallePrecioVenta.Fecha.ToString("yyyy-MM-dd"), "evdaria:Date", "Fecha", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.UnidadMedidaEmisor) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.UnidadMedidaEmisor, "evdaria:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                                End If

                                If Not objDetallePrecioVenta.FechaCaducidad.ToString("yyyy-MM-dd") = "0001-01-01" Then
                                    p_WriteElementString(writer, objDetallePrecioVenta.FechaCaducidad.ToString("yyyy-MM-dd"), "evdaria:Expirydate", "FechaCaducidad", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.Sku) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.Sku, "evdaria:Sku", "Sku", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.OrdenCompraCliente) Then
                                    p_WriteElementStringNulo(writer, objDetallePrecioVenta.OrdenCompraCliente, "evdaria:CustomerPurchaseOrder", "OrdenCompraCliente", "C")
                                End If

                                ' The free description is the only line field written through
                                ' p_WriteCData, inside its own element.
                                If p_ValidaNuloVacio_Cadena(objDetallePrecioVenta.GlosaLibreDescripcion) Then
                                    .WriteStartElement("evdaria:GlosaLibreDescripcion")
                                    p_WriteCData(writer, objDetallePrecioVenta.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                    .WriteEndElement()
                                End If
                                ' Closes this line's Detail. The three closes after the loop end
                                ' Additionalsellingprice, ExtensionContent and UBLExtension, in
                                ' reverse order of opening.
                                .WriteEndElement()
                            Next
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "REDONDEO"

    ''' <summary>
    ''' Writes an evdaria:AdditionalRound extension listing the amounts payable from the document's
    ''' rounding entries. MontoRedondeo only decides whether the block appears; its value is never
    ''' written.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_redondeo"
        Try
            Dim SunatFieldEExtensionOpen As Boolean = False
            With writer
                If Not (comprobante.redondeo Is Nothing) Then
                    If (comprobante.redondeo.Count > 0) Then
                        For Each objredondeo As ENRedondeo In comprobante.redondeo
                            ' The block opens only if some entry has both MontoRedondeo and
                            ' TotalAPagar above zero. Both comparisons are always evaluated,
                            ' because And does not short-circuit.
                            If objredondeo.MontoRedondeo > 0 And objredondeo.TotalAPagar > 0 Then
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:AdditionalRound")
                                SunatFieldEExtensionOpen = True
                                Exit For
                            End If
                        Next
                        If SunatFieldEExtensionOpen Then
                            For Each objredondeo As ENRedondeo In comprobante.redondeo
                                ' Once the block is open, every entry with TotalAPagar above zero
                                ' is listed, including entries whose MontoRedondeo is zero. For
                                ' example, (0, 100) and (0.2, 50) give two round elements with 100
                                ' and 50.
                                If objredondeo.TotalAPagar > 0 Then
                                    .WriteStartElement("evdaria:round")
                                    p_WriteElementString(writer, objredondeo.TotalAPagar, "evdaria:PayableAmount", "TotalAPagar", "C")
                                    .WriteEndElement()
                                End If
                            Next
                            ' These three closes match the UBLExtension, ExtensionContent and
                            ' AdditionalRound opened in the first loop.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "EVDARIA"

    ''' <summary>
    ''' Writes Network under EVDARIACustomer. Nothing is written when Network is Nothing or its text
    ''' is empty.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_EVDARIA"
        Try

            If Not comprobante.Network Is Nothing Then
                ' Both Nothing and an empty text leave the writer untouched, so no empty
                ' UBLExtension is produced.
                If comprobante.Network.ToString <> "" Then
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationEVDARIA")
                        .WriteStartElement("evdaria:EVDARIACustomer")

                        p_WriteElementString(writer, comprobante.Network, "evdaria:Network", "Network", "C")

                        ' Four closes, in reverse order of the four opens above, end with the
                        ' writer back inside ext:UBLExtensions.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With
                End If
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "Información_adicional_Receptor"

    ''' <summary>
    ''' Writes an evdaria:AdditionalInformationCustomer extension with one copy recipient taken from
    ''' CorreoJsonTercero. Nothing is written when the check on that text fails.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ReceptorOpcionales"
        Try

            If p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationCustomer")

                    ' MailCopy wraps a single CopyRecipient. The two closes that follow end these
                    ' two, and the last three end the extension wrappers.
                    .WriteStartElement("evdaria:MailCopy")
                    .WriteStartElement("evdaria:CopyRecipient")
                    p_WriteCData(writer, comprobante.CorreoJsonTercero, "CorreoJsonTercero", "C")
                    .WriteEndElement()
                    .WriteEndElement()

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#Region "ComercioExterior"

    ''' <summary>
    ''' Writes an evdaria:AdditionalInformationComex extension. Its header part comes from another
    ''' class and its detail part from this class, and both write into the same writer inside the
    ''' wrapper opened here.
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ComercioExterior"
        Try

            With writer
                If Not comprobante.ComercioExterior Is Nothing Then
                    ' A Nothing list and an empty list both write nothing. One or more entries
                    ' open the wrapper before any entry is examined.
                    If comprobante.ComercioExterior.Count >= 1 Then

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationComex")
                        ' A new GeneraXML_2_1 instance is created for each call. It shares only
                        ' the writer and the document with this object, and its output lands
                        ' inside AdditionalInformationComex.
                        Call New GeneraXML_2_1().p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)
                        ' The detail part is fed the document's line list, not the
                        ' ComercioExterior list that opened the block.
                        p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()

                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes an evdaria:AdditionalInformationGrilla extension with one evdaria:Linea for each grid
    ''' row that has a description or a value.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComprobante"
        Try
            If Not comprobante.ComprobanteGrilla Is Nothing Then
                If comprobante.ComprobanteGrilla.Count > 0 Then
                    With writer
                        ' The wrapper is opened as soon as the list has entries. If no row passes
                        ' the check, an empty AdditionalInformationGrilla is still written.
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationGrilla")
                        ' Unlike the detail loops, there is no Nothing check here. A Nothing row
                        ' fails when its fields are read, and the catch below rethrows that
                        ' failure.
                        For IntCont2 = 0 To comprobante.ComprobanteGrilla.Count - 1
                            ' Or evaluates both checks. A row needs only one of the two texts to
                            ' pass to get a Linea.
                            If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(IntCont2).Descripcion) Or p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(IntCont2).valor) Then
                                .WriteStartElement("evdaria:Linea")
                                ' Description and Value are both passed to the writer even when
                                ' only one of them passed the check. For example, a row with
                                ' description "Ruta" and an empty value still writes both
                                ' elements.
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(IntCont2).Descripcion, "evdaria:Description", "Descripcion", "C")
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(IntCont2).valor, "evdaria:Value", "valor", "C")
                                .WriteEndElement()
                            End If
                        Next
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With
                End If
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


#End Region
End Class

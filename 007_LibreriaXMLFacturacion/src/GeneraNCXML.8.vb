' Writes optional fragments of a UBL-style XML document into an XmlTextWriter supplied by the
' caller: per-line tax totals, and a series of ext:UBLExtension blocks for selling-price details,
' payable rounding, a network code, a customer mail copy, foreign-trade data and a free-form grid.
' Each method checks its source data first and writes nothing when that data is absent, so callers
' can invoke all of them unconditionally. Every element a method opens is also closed by that
' method, so the writer is left at the depth it was at on entry. Each method first stores its own
' name in the shared _strGrupo field, and its catch block rethrows any failure with that name
' prefixed, so an error message shows which fragment failed.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Schema
Imports System.Security.Cryptography
Imports Libreria.Formatos

Partial Public Class GeneraNCXML

    ''' <summary>
    ''' Writes one cac:TaxTotal &gt; cac:TaxSubtotal &gt; cac:TaxCategory &gt; cac:TaxScheme tree
    ''' per tax row. strPosicion collects a breadcrumb of the checks reached, and the catch appends
    ''' it to the rethrown message.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As XmlTextWriter, listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos), comprobante As ENComprobante)
        _strGrupo = "p_Genera_ImpuestoDetalles"
        Dim strPosicion As String = ""
        Try
            Dim i As Integer = 0
            If listaDetalleImpuestos Is Nothing = False Then
                For Each fila As ENComprobanteDetalleImpuestos In listaDetalleImpuestos
                    i = i + 1
                    strPosicion = strPosicion + " Trama " + i.ToString + vbCr
                    With writer
                        strPosicion = strPosicion + " Null_ImporteTributo "
                        ' Each flag comes from ModUtil.p_ValidaNuloVacio on one field, and the
                        ' flags decide below whether the row is written. Cero_ImporteTributo is
                        ' computed here but not read anywhere in this method.
                        Dim tieneImporteTributo As Boolean = ModUtil.p_ValidaNuloVacio(fila.ImporteTributo)
                        strPosicion = strPosicion + " Null_AfectacionIGV "
                        Dim tieneAfectacionIGV As Boolean = ModUtil.p_ValidaNuloVacio(fila.AfectacionIGV)
                        strPosicion = strPosicion + " Null_CodigoTributo "
                        Dim tieneCodigoTributo As Boolean = ModUtil.p_ValidaNuloVacio(fila.CodigoTributo)
                        strPosicion = strPosicion + " Null_SistemaISC "
                        Dim tieneSistemaISC As Boolean = ModUtil.p_ValidaNuloVacio(fila.SistemaISC)
                        strPosicion = strPosicion + " Null_DesTributo "
                        Dim tieneDesTributo As Boolean = ModUtil.p_ValidaNuloVacio(fila.DesTributo)
                        strPosicion = strPosicion + " Null_CodigoUN "
                        Dim tieneCodigoUN As Boolean = ModUtil.p_ValidaNuloVacio(fila.CodigoUN)
                        strPosicion = strPosicion + " Cero_ImporteTributo "
                        Dim Cero_ImporteTributo As Boolean = ModUtil.p_ValidaMontos(fila.ImporteTributo)
                        strPosicion = strPosicion + " condicion inicial "
                        ' A row is skipped entirely unless it has an amount, a code, a
                        ' description, a UN code and at least one of AfectacionIGV or SistemaISC.
                        ' The inner Ifs repeat parts of this test, so once it passes they are all
                        ' true.
                        If tieneImporteTributo = True And (tieneAfectacionIGV = True Or tieneSistemaISC = True) And tieneCodigoTributo = True And tieneDesTributo = True And tieneCodigoUN = True Then
                            .WriteStartElement("cac:TaxTotal")
                            .WriteStartElement("cbc:TaxAmount")
                            strPosicion = strPosicion + " dtComprobante.Moneda 2222 "
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            strPosicion = strPosicion + " Math.Round(fila.ImporteTributo, 2).ToString(#0.00)  "
                            ' Math.Round uses its default to-even rule, so an exact midpoint such
                            ' as 2.345 becomes 2.34. The "#0.00" format then always gives two
                            ' decimals and at least one integer digit, so 0.5 becomes "0.50". The
                            ' separator follows the current culture.
                            p_WriteValues(writer, Math.Round(fila.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()
                            .WriteStartElement("cac:TaxSubtotal")
                            strPosicion = strPosicion + "  dtComprobante.Moneda  "
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            strPosicion = strPosicion + " fila.ImporteTributo  "
                            ' The subtotal repeats the same rounded amount and currency as the
                            ' total, because each row produces exactly one subtotal.
                            p_WriteValues(writer, Math.Round(fila.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()
                            strPosicion = strPosicion + " condicion Null_AfectacionIGV Null_SistemaISC Null_CodigoTributo  "
                            If (tieneAfectacionIGV = True Or tieneSistemaISC = True) And tieneCodigoTributo = True And tieneDesTributo = True And tieneCodigoUN = True Then
                                .WriteStartElement("cac:TaxCategory")
                                strPosicion = strPosicion + " condicion fila.DesTributo = ISC "
                                ' The tax description picks the category child. ISC writes the ISC
                                ' system as cbc:TierRange. IGV or IVAP writes the affectation code
                                ' as cbc:TaxExemptionReasonCode. Any other description writes
                                ' neither, and the category holds only its scheme.
                                If fila.DesTributo = "ISC" Then
                                    p_WriteElementString(writer, fila.SistemaISC, "cbc:TierRange", "AfectacionIgv", "M")
                                ElseIf fila.DesTributo = "IGV" Or fila.DesTributo = "IVAP" Then
                                    p_WriteElementString(writer, fila.AfectacionIGV, "cbc:TaxExemptionReasonCode", "AfectacionIgv", "M")
                                End If
                                strPosicion = strPosicion + " condicion Null_CodigoTributo   Null_DesTributo  Null_CodigoUN  "
                                If tieneCodigoTributo = True And tieneDesTributo = True And tieneCodigoUN = True Then
                                    .WriteStartElement("cac:TaxScheme")
                                    p_WriteElementString(writer, fila.CodigoTributo, "cbc:ID", "CodigoTributo", "C")
                                    p_WriteElementString(writer, fila.DesTributo, "cbc:Name", "Descripcion", "C")
                                    p_WriteElementString(writer, fila.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "")
                                    ' These four closes end TaxScheme, TaxCategory, TaxSubtotal
                                    ' and TaxTotal in that order. They sit inside the innermost
                                    ' If, which is always reached once the outer condition holds,
                                    ' so the tree stays balanced.
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                            End If
                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message + "---" + strPosicion)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one sac:Additionalsellingprice extension holding a sac:Detail for every detail line,
    ''' but only when at least one line carries optional per-item data.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_PrecioVentaItem"
        Dim oProcesaFactura As New ProcesaFactura

        Try
            Dim bolTieneAdditionalsellingprice As Boolean = False

            With writer
                If Not comprobante.ComprobanteDetalle Is Nothing AndAlso comprobante.ComprobanteDetalle.Count > 0 Then

                    For Each dtDetalle As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                        ' This scan only decides whether the wrapper is needed. The first line
                        ' with any optional value opens the three wrapper elements once, then Exit
                        ' For stops the scan. PorcentajeDescuento is not part of this test, so a
                        ' discount alone does not cause the block to be written.
                        If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.GlosaLibreDescripcion) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.Sku) _
                                OrElse dtDetalle.PrecioVentaItem > 0 _
                                OrElse dtDetalle.PesoNeto > 0 _
                                OrElse dtDetalle.ImporteBrutoItem > 0 _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.NumeroDeterminado) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.OrdenFabricacion) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.CodigoAlmacenItem) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.BultoUnidad) _
                                OrElse dtDetalle.Bulto > 0 _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.Lote) _
                                OrElse dtDetalle.BaseComision > 0 _
                                OrElse dtDetalle.Costo > 0 _
                                OrElse dtDetalle.Comision > 0 _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.UnidadMedidaEmisor) _
                                OrElse dtDetalle.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.OrdenCompraCliente) Then

                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:Additionalsellingprice")
                            bolTieneAdditionalsellingprice = True
                            Exit For
                        End If
                    Next

                    If bolTieneAdditionalsellingprice = True Then
                        ' Once the wrapper is open, every detail line gets a sac:Detail, including
                        ' lines with no optional data. Those lines contain only cbc:Item.
                        For Each dtDetalle As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                            .WriteStartElement("sac:Detail")
                            p_WriteElementString(writer, CStr(dtDetalle.Item), "cbc:Item", "Item", "C")
                            ' Numeric fields are written only when greater than zero, so zero or
                            ' negative values are omitted. CStr formats them with the current
                            ' culture.
                            If dtDetalle.BaseComision > 0 Then p_WriteElementString(writer, CStr(dtDetalle.BaseComision), "cbc:BasedCommission", "BaseComision", "C")
                            If dtDetalle.Costo > 0 Then p_WriteElementString(writer, CStr(dtDetalle.Costo), "cbc:Cost", "Costo", "C")
                            If dtDetalle.Comision > 0 Then p_WriteElementString(writer, CStr(dtDetalle.Comision), "cbc:Commission", "Comision", "C")
                            If dtDetalle.PrecioVentaItem > 0 Then
                                .WriteStartElement("cbc:PriceAmountItem")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                ' The price is formatted through
                                ' ProcesaFactura.f_transformar_decimales, not CStr, and carries
                                ' the document currency as its currencyID attribute.
                                p_WriteValues(writer, oProcesaFactura.f_transformar_decimales(CDec(dtDetalle.PrecioVentaItem)), "Monto", "C")
                                .WriteEndElement()
                            End If
                            If dtDetalle.Bulto > 0 Then
                                ' With a package unit present, the quantity is written with a
                                ' UnitCode attribute. Without one, it is written as a plain
                                ' cbc:packages element with the same formatted value.
                                If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.BultoUnidad) Then
                                    .WriteStartElement("cbc:packages")
                                    p_WriteAtributotString(writer, dtDetalle.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                    p_WriteValues(writer, oProcesaFactura.f_transformar_decimales(CDec(dtDetalle.Bulto)), "Bulto", "M")
                                    .WriteEndElement()
                                Else
                                    p_WriteElementString(writer, oProcesaFactura.f_transformar_decimales(CDec(dtDetalle.Bulto)), "cbc:packages", "Bulto", "C")
                                End If
                            End If
                            If dtDetalle.PorcentajeDescuento > 0 Then
                                ' The discount percentage is wrapped in its own
                                ' cac:AllowanceCharge, which is opened and closed here within the
                                ' detail.
                                .WriteStartElement("cac:AllowanceCharge")
                                p_WriteElementString(writer, CStr(dtDetalle.PorcentajeDescuento), "cbc:MultiplierFactorNumeric", "PorcentajeDescuento", "C")
                                .WriteEndElement()
                            End If
                            If dtDetalle.PesoNeto > 0 Then p_WriteElementString(writer, CStr(dtDetalle.PesoNeto), "cbc:NetWT", "PesoNeto", "C")
                            If dtDetalle.ImporteBrutoItem > 0 Then p_WriteElementString(writer, CStr(dtDetalle.ImporteBrutoItem), "cbc:GrossAmountItem", "ImporteBrutoItem", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.Lote) Then p_WriteElementStringNulo(writer, dtDetalle.Lote, "cbc:Lote", "Lote", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.OrdenFabricacion) Then p_WriteElementStringNulo(writer, dtDetalle.OrdenFabricacion, "cbc:ManufacturingOrder", "OrdenFabricacion", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.CodigoAlmacenItem) Then p_WriteElementStringNulo(writer, dtDetalle.CodigoAlmacenItem, "cbc:StockCode", "CodigoAlmacenItem", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.NumeroDeterminado) Then p_WriteElementStringNulo(writer, dtDetalle.NumeroDeterminado, "cbc:SetNumber", "NumeroDeterminado", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.UnidadMedidaEmisor) Then p_WriteElementStringNulo(writer, dtDetalle.UnidadMedidaEmisor, "cbc:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                            ' The expiry date is written in yyyy-MM-dd form and is skipped when it
                            ' equals the default date, matching the test in the scan above.
                            If dtDetalle.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, dtDetalle.FechaCaducidad.ToString("yyyy-MM-dd"), "cbc:Expirydate", "FechaCaducidad", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.Sku) Then p_WriteElementStringNulo(writer, dtDetalle.Sku, "cbc:Sku", "Sku", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.OrdenCompraCliente) Then p_WriteElementStringNulo(writer, dtDetalle.OrdenCompraCliente, "cbc:CustomerPurchaseOrder", "OrdenCompraCliente", "C")
                            If ModUtil.p_ValidaNuloVacio_Cadena(dtDetalle.GlosaLibreDescripcion) Then
                                .WriteStartElement("cbc:GlosaLibreDescripcion")
                                ' The free-text description is written through p_WriteCData inside
                                ' its own element, so characters that would otherwise need
                                ' escaping pass through as a CDATA section.
                                p_WriteCData(writer, dtDetalle.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()

                        Next

                        ' These three closes end sac:Additionalsellingprice, ext:ExtensionContent
                        ' and ext:UBLExtension, which were opened by the scan loop. They run only
                        ' when bolTieneAdditionalsellingprice confirms the wrapper was opened.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With

        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a sac:AdditionalRound extension with one sac:round entry per rounding row whose
    ''' amount and payable total are both positive.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_redondeo"

        Try
            Dim bolTieneAdditionalRound As Boolean = False

            With writer
                If Not comprobante.redondeo Is Nothing AndAlso comprobante.redondeo.Count > 0 Then
                    For Each dtRedondeo As ENRedondeo In comprobante.redondeo
                        ' Only a qualifying row opens the wrapper. For example, MontoRedondeo 0.02
                        ' with TotalAPagar 118.00 qualifies, while a zero rounding amount does
                        ' not. If no row qualifies, nothing is written.
                        If dtRedondeo.MontoRedondeo > 0 And dtRedondeo.TotalAPagar > 0 Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:AdditionalRound")
                            bolTieneAdditionalRound = True
                            Exit For
                        End If
                    Next

                    If bolTieneAdditionalRound = True Then
                        For Each dtRedondeo As ENRedondeo In comprobante.redondeo
                            ' The same test is repeated here, so rows that failed it are left out
                            ' of the block rather than written with empty values.
                            If dtRedondeo.MontoRedondeo > 0 And dtRedondeo.TotalAPagar > 0 Then
                                .WriteStartElement("sac:round")
                                p_WriteElementString(writer, CStr(dtRedondeo.MontoRedondeo), "cbc:PayableRoundingAmount", "MontoRedondeo", "C")
                                p_WriteElementString(writer, CStr(dtRedondeo.TotalAPagar), "cbc:PayableAmount", "TotalAPagar", "C")
                                .WriteEndElement()
                            End If
                        Next

                        ' These closes end AdditionalRound, ExtensionContent and UBLExtension.
                        ' They are guarded by the same flag that opened them.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With

        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a single EVDARIA customer extension holding the network code, but only when Network
    ''' is set and its text is not empty.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As XmlTextWriter, dt As ENComprobante)
        _strGrupo = "p_Genera_EVDARIA"

        Try
            If Not dt.Network Is Nothing Then
                If dt.Network.ToString() <> "" Then

                    With writer
                        'NETWORK EVDARIA
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationEVDARIA")
                        .WriteStartElement("sac:EVDARIACustomer")
                        ' The four nested elements opened above are closed by the four calls that
                        ' follow, in reverse order.
                        p_WriteElementString(writer, dt.Network, "cbc:Network", "Network", "C")
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With

                End If
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a customer mail-copy extension when CorreoJsonTercero has a value, according to
    ''' ModUtil.p_ValidaNuloVacio_Cadena.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_ReceptorOpcionales"
        Try
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) Then

                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("sac:AdditionalInformationCustomer")
                    .WriteStartElement("sac:MailCopy")
                    .WriteStartElement("cbc:CopyRecipient")
                    ' The recipient text goes into a CDATA section, so its content is written as
                    ' given. The five closes that follow end the five elements opened above, in
                    ' reverse order.
                    p_WriteCData(writer, comprobante.CorreoJsonTercero, "CorreoJsonTercero", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                End With
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens a foreign-trade extension wrapper when the ComercioExterior list has at least one
    ''' entry. It delegates the content to the header and detail writers, which must leave the
    ''' writer balanced, because the three closes here assume it.
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_ComercioExterior"

        Try
            With writer
                If comprobante.ComercioExterior IsNot Nothing AndAlso comprobante.ComercioExterior.Count >= 1 Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalInformationComex")

                    Call p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)

                    ' The detail writer is given the document's ComprobanteDetalle lines, not the
                    ' ComercioExterior list that controls whether this block exists.
                    Call p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a grid extension with one sac:Linea per row that has a description or a value. The
    ''' wrapper is opened as soon as the list is non-empty, so a list of all-empty rows still
    ''' produces an empty AdditionalInformationGrilla.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComprobante"
        Try
            If Not comprobante.ComprobanteGrilla Is Nothing AndAlso comprobante.ComprobanteGrilla.Count > 0 Then
                With writer

                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalInformationGrilla")
                    For i As Integer = 0 To comprobante.ComprobanteGrilla.Count - 1
                        ' A row qualifies if either field has a value. Both cbc:Description and
                        ' cbc:Value are then written, even when one of them is empty.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(i).Descripcion) Or
                           ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(i).valor) Then
                            .WriteStartElement("sac:Linea")
                            p_WriteElementString(writer, comprobante.ComprobanteGrilla(i).Descripcion, "cbc:Description", "Descripcion", "C")
                            p_WriteElementString(writer, comprobante.ComprobanteGrilla(i).valor, "cbc:Value", "valor", "C")
                            .WriteEndElement()
                        End If
                    Next
                    ' These three closes end the grid, the extension content and the extension
                    ' opened before the loop.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

End Class

' Writes parts of a UBL-style XML document onto an XmlTextWriter that the caller supplies:
' despatch guide references, the tax total with its subtotals, and several ext:UBLExtension blocks
' of evdaria elements for line extras, rounding, a network value, a copy recipient, foreign trade
' data and a free-form grid. Each method writes at the writer's current position and closes every
' element it opens itself, so the caller decides where each block lands. Each extension writer
' skips its block entirely when its source data is missing. Every method stores its own name in
' the shared _strGrupo field before its Try block, and its Catch rethrows with that name in a
' pipe-prefixed message.
Imports log4net
Imports System.Xml

Partial Public Class GeneraNCXML_2_1

    'Variable para almacenar el Grupo que se ejecuta en el momento del error

    Private Sub p_Genera_DatosGuiaRemision(ByRef writer As XmlTextWriter, ByVal listaGuiaRemision As List(Of ENComprobanteGuia))

        ' Writes one cac:DespatchDocumentReference per guide in the list that passes the check
        ' below. A Nothing list and an empty list both write nothing.
        Dim lComprobanteGuia As ENComprobanteGuia

        ' Set before the Try so that the Catch can report which method failed. Because it is a
        ' shared field, the Catch reports whatever value it holds at the moment of the throw.
        _strGrupo = "p_Genera_DatosGuiaRemision"

        Try
            If listaGuiaRemision IsNot Nothing Then
                For Each lComprobanteGuia In listaGuiaRemision

                    With writer

                        ' The reference is written only when both TipoDocReferencia and Numero
                        ' are present. And evaluates both checks on every guide.
                        If ModUtil.p_ValidaNuloVacio(lComprobanteGuia.TipoDocReferencia) And ModUtil.p_ValidaNuloVacio(lComprobanteGuia.Numero) Then

                            ' Opened here and closed at the WriteEndElement after the optional
                            ' DocumentTypeCode, so the ID, date and type code all nest inside this
                            ' reference.
                            .WriteStartElement("cac:DespatchDocumentReference")

                            ' The ID joins series and number with a hyphen. For example, Serie
                            ' "T001" and Numero "123" give "T001-123".
                            ModUtil.p_WriteElementString(writer, lComprobanteGuia.Serie + "-" + lComprobanteGuia.Numero, "cbc:ID", "NumeroGuia", "M")

                            ' "0001-01-01" is how an unassigned Date (Date.MinValue) formats, so a
                            ' guide with no date gets no cbc:IssueDate instead of a year-one date.
                            If lComprobanteGuia.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                ModUtil.p_WriteElementString(writer, lComprobanteGuia.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                            End If

                            ' This is a second, separate check on TipoDocReferencia, using the
                            ' _Cadena helper. If it rejects the value, the reference is still
                            ' written, but only with ID and the optional date.
                            If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteGuia.TipoDocReferencia) Then
                                .WriteStartElement("cbc:DocumentTypeCode")
                                ' The three catalogue attributes go in before p_WriteValues writes
                                ' the text. XmlTextWriter accepts attributes only before an
                                ' element's content starts, so this order cannot be swapped.
                                ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                ModUtil.p_WriteAtributotString(writer, "Tipo de Documento", "listName", "listName", "M")
                                ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "listURI", "M")
                                ModUtil.p_WriteValues(writer, lComprobanteGuia.TipoDocReferencia, "TipoDocReferencia", "M")
                                .WriteEndElement()
                            End If

                            .WriteEndElement()

                        End If

                    End With

                Next

            End If

        Catch ex As Exception

            ' The original message is kept as text after "Motivo;". For example, a failure here
            ' gives "|Proc;p_Genera_DatosGuiaRemision Motivo;<message>". Elements already opened
            ' are left unclosed in the writer.
            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes one cac:TaxTotal whose cbc:TaxAmount comes from ImpuestoTotal as the caller passes
    ''' it, not from a sum over the list. After that it writes a cac:TaxSubtotal for each qualifying
    ''' tax line. This method does not reconcile the total with the subtotals.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As XmlTextWriter, ByVal listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos), ByVal comprobante As ENComprobante, ByVal ImpuestoTotal As Double)


        Dim ComprobanteDetalleImpuesto As ENComprobanteDetalleImpuestos
        ' Per-line presence flags, recomputed at the top of every loop pass so that no value
        ' carries over from the previous tax line.
        Dim cantdetalleimp, peracionigv, Codigo, Nombre, shemeid, schemename, sisc As Boolean

        _strGrupo = "p_Genera_ImpuestoDetalles"

        Try

            ' A Nothing list writes no TaxTotal at all. An empty list still writes a TaxTotal
            ' holding only the overall TaxAmount.
            If listaDetalleImpuestos IsNot Nothing Then

                With writer

                    .WriteStartElement("cac:TaxTotal")

                    .WriteStartElement("cbc:TaxAmount")
                    ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")

                    ' Math.Round defaults to rounding half to even, so 0.125 becomes 0.12. "#0.00"
                    ' then forces two decimals and a leading zero: 5 gives "5.00" and 0.5 gives
                    ' "0.50". The decimal separator comes from the current culture.
                    ModUtil.p_WriteValues(writer, Math.Round(ImpuestoTotal, 2).ToString("#0.00"), "Importe", "C")
                    .WriteEndElement()

                    For Each ComprobanteDetalleImpuesto In listaDetalleImpuestos

                        cantdetalleimp = ModUtil.p_ValidaNuloVacio(ComprobanteDetalleImpuesto.ImporteTributo)
                        peracionigv = ModUtil.p_ValidaNuloVacio(ComprobanteDetalleImpuesto.AfectacionIGV)
                        Codigo = ModUtil.p_ValidaNuloVacio(ComprobanteDetalleImpuesto.CodigoTributo)
                        Nombre = ModUtil.p_ValidaNuloVacio(ComprobanteDetalleImpuesto.DesTributo)
                        shemeid = ModUtil.p_ValidaNuloVacio(ComprobanteDetalleImpuesto.CodigoUN)
                        schemename = ModUtil.p_ValidaMontos(ComprobanteDetalleImpuesto.ImporteTributo)
                        sisc = ModUtil.p_ValidaNuloVacio(ComprobanteDetalleImpuesto.SistemaISC)

                        ' A subtotal needs amount, tax code, tax name and UN code, plus at least
                        ' one of AfectacionIGV or SistemaISC. A line with an AfectacionIGV but no
                        ' SistemaISC qualifies. A line with neither is skipped with no subtotal.
                        If (cantdetalleimp = True) And (peracionigv = True Or sisc = True) And (Codigo = True) And (Nombre = True) And (shemeid = True) Then

                            .WriteStartElement("cac:TaxSubtotal")

                            .WriteStartElement("cbc:TaxableAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            ' TaxableAmount and TaxAmount get the same round-then-format treatment
                            ' as the header total, and each carries the invoice currency.
                            ModUtil.p_WriteValues(writer, Math.Round(ComprobanteDetalleImpuesto.MontoBase, 2).ToString("#0.00"), "MontoBase", "M")
                            .WriteEndElement()

                            .WriteStartElement("cbc:TaxAmount")
                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            ModUtil.p_WriteValues(writer, Math.Round(ComprobanteDetalleImpuesto.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()

                            ' cbc:Percent from ImpuestoPorcentual is written only when
                            ' p_ValidaMontos accepts it. Otherwise the subtotal has no Percent
                            ' directly under it.
                            If ModUtil.p_ValidaMontos(ComprobanteDetalleImpuesto.ImpuestoPorcentual) = True Then
                                ModUtil.p_WriteElementString(writer, ComprobanteDetalleImpuesto.ImpuestoPorcentual, "cbc:Percent", "ImpuestoPorcentual", "C")
                            End If

                            ' Every term here was already required by the outer test, so each
                            ' subtotal that reaches this point gets a cac:TaxCategory.
                            If (peracionigv = True Or sisc = True) And (Codigo = True) And (Nombre = True) And (shemeid = True) Then
                                .WriteStartElement("cac:TaxCategory")

                                ' The >= 0 test lets a zero rate through, so a TasaAplicada of 0
                                ' is written as cbc:Percent 0. Only a negative rate leaves this
                                ' element out.
                                If ComprobanteDetalleImpuesto.TasaAplicada >= 0 Then
                                    ModUtil.p_WriteElementString(writer, ComprobanteDetalleImpuesto.TasaAplicada, "cbc:Percent", "Name", "C")
                                End If

                                ' Because either SistemaISC or AfectacionIGV may have qualified
                                ' the line, the category can hold a TierRange, a
                                ' TaxExemptionReasonCode, or both.
                                If ModUtil.p_ValidaNuloVacio_Cadena(ComprobanteDetalleImpuesto.SistemaISC) Then
                                    ModUtil.p_WriteElementString(writer, ComprobanteDetalleImpuesto.SistemaISC, "cbc:TierRange", "SistemaISC", "M")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(ComprobanteDetalleImpuesto.AfectacionIGV) Then
                                    .WriteStartElement("cbc:TaxExemptionReasonCode")
                                    ' As with the guide type code, the catalogue attributes are
                                    ' written before the value, because XmlTextWriter cannot add
                                    ' attributes once text has been written.
                                    ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "Afectacion del IGV", "listName", "listName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo07", "listURI", "listURI", "M")
                                    ModUtil.p_WriteValues(writer, ComprobanteDetalleImpuesto.AfectacionIGV, "AfectacionIGV", "M")
                                    .WriteEndElement()
                                End If

                                ' This repeats conditions the outer test already guarantees, so
                                ' the TaxScheme is written for every category.
                                If Codigo = True And Nombre = True And shemeid = True Then

                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    ModUtil.p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")

                                    ModUtil.p_WriteValues(writer, ComprobanteDetalleImpuesto.CodigoTributo, "CodigoTributo", "M")
                                    ' Closes cbc:ID only. cbc:Name and cbc:TaxTypeCode must follow
                                    ' as siblings of the ID inside cac:TaxScheme.
                                    .WriteEndElement()

                                    ModUtil.p_WriteElementString(writer, ComprobanteDetalleImpuesto.DesTributo, "cbc:Name", "Descripcion", "M")
                                    ModUtil.p_WriteElementString(writer, ComprobanteDetalleImpuesto.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                    ' Closes cac:TaxScheme. The WriteEndElement below it closes
                                    ' cac:TaxCategory.
                                    .WriteEndElement()

                                End If
                                .WriteEndElement()

                            End If

                            ' Closes cac:TaxSubtotal. It sits inside the qualifying If, so skipped
                            ' lines leave the element stack untouched.
                            .WriteEndElement()
                        End If

                    Next

                    ' Closes cac:TaxTotal after all subtotals. It runs even when no line
                    ' qualified.
                    .WriteEndElement()

                End With


            End If

        Catch ex As Exception

            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Two passes over the lines. The first only decides whether the Additionalsellingprice block
    ''' is opened at all. The second then writes an evdaria:Detail for every line, including lines
    ''' with no extra data, which get just evdaria:Item. Without the first pass, an invoice with no
    ''' extension data would still get an empty block.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        Dim lComprobanteDetalle As ENComprobanteDetalle

        _strGrupo = "p_Genera_PrecioVentaItem"

        ' f_transformar_decimales formats only PrecioVentaItem and Bulto. The other numbers in
        ' this block, such as BaseComision, Costo and PesoNeto, go straight to
        ' p_WriteElementString without it.
        Dim lProcesaFactura As New ProcesaFactura
        Dim cont As Boolean

        Try

            cont = False

            With writer

                If comprobante.ComprobanteDetalle IsNot Nothing Then
                    If comprobante.ComprobanteDetalle.Count > 0 Then

                        For Each lComprobanteDetalle In comprobante.ComprobanteDetalle

                            ' PorcentajeDescuento is not one of these triggers. An invoice whose
                            ' only extra data is a discount therefore opens no block, although a
                            ' discount on any line is written whenever some other field opened the
                            ' block.
                            If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.Item) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.GlosaLibreDescripcion) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.Sku) _
                                OrElse lComprobanteDetalle.PrecioVentaItem > 0 _
                                OrElse lComprobanteDetalle.PesoNeto > 0 _
                                OrElse lComprobanteDetalle.ImporteBrutoItem > 0 _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.NumeroDeterminado) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.OrdenFabricacion) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.CodigoAlmacenItem) _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.BultoUnidad) _
                                OrElse lComprobanteDetalle.Bulto > 0 _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.Lote) _
                                OrElse lComprobanteDetalle.BaseComision > 0 _
                                OrElse lComprobanteDetalle.Costo > 0 _
                                OrElse lComprobanteDetalle.Comision > 0 _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.UnidadMedidaEmisor) _
                                OrElse lComprobanteDetalle.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" _
                                OrElse ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.OrdenCompraCliente) Then

                                ' The three wrapper elements are opened inside the scan loop, and
                                ' Exit For stops after the first match, so they are opened exactly
                                ' once. They are closed by the three WriteEndElement calls at the
                                ' end of the second pass.
                                .WriteStartElement("ext:UBLExtension")

                                .WriteStartElement("ext:ExtensionContent")

                                .WriteStartElement("evdaria:Additionalsellingprice")
                                cont = True
                                Exit For

                            End If

                        Next

                        ' cont records whether the wrappers were opened. Writing details or
                        ' closing elements without them would break the element nesting.
                        If cont = True Then

                            For Each lComprobanteDetalle In comprobante.ComprobanteDetalle

                                .WriteStartElement("evdaria:Detail")

                                ' Item is written for every line with no presence test, so each
                                ' evdaria:Detail has at least this child.
                                ModUtil.p_WriteElementString(writer, lComprobanteDetalle.Item, "evdaria:Item", "Item", "C")

                                If lComprobanteDetalle.BaseComision > 0 Then

                                    ModUtil.p_WriteElementString(writer, lComprobanteDetalle.BaseComision, "evdaria:BasedCommission", "BaseComision", "C")

                                End If

                                If lComprobanteDetalle.Costo > 0 Then

                                    ModUtil.p_WriteElementString(writer, lComprobanteDetalle.Costo, "evdaria:Cost", "Costo", "C")

                                End If

                                If lComprobanteDetalle.Comision > 0 Then

                                    ModUtil.p_WriteElementString(writer, lComprobanteDetalle.Comision, "evdaria:Commission", "Comision", "C")

                                End If

                                If lComprobanteDetalle.PrecioVentaItem > 0 Then

                                    .WriteStartElement("evdaria:PriceAmountItem")
                                    ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                    ' The currency attribute goes in before the value because
                                    ' XmlTextWriter accepts attributes only before content.
                                    ModUtil.p_WriteValues(writer, lProcesaFactura.f_transformar_decimales(lComprobanteDetalle.PrecioVentaItem), "Monto", "C")
                                    .WriteEndElement()

                                End If

                                ' Bulto >= 0 lets a zero count through. evdaria:packages then
                                ' depends only on BultoUnidad being present, so a unit with no
                                ' count is written as 0.
                                If lComprobanteDetalle.Bulto >= 0 Then
                                    If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.BultoUnidad) Then
                                        .WriteStartElement("evdaria:packages")
                                        ModUtil.p_WriteAtributotString(writer, lComprobanteDetalle.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                        ModUtil.p_WriteValues(writer, lProcesaFactura.f_transformar_decimales(lComprobanteDetalle.Bulto), "Bulto", "M")
                                        .WriteEndElement()
                                    End If
                                End If

                                ' The discount percentage is nested one level deeper, inside its
                                ' own evdaria:AllowanceCharge wrapper.
                                If lComprobanteDetalle.PorcentajeDescuento > 0 Then

                                    .WriteStartElement("evdaria:AllowanceCharge")
                                    ModUtil.p_WriteElementString(writer, lComprobanteDetalle.PorcentajeDescuento, "evdaria:MultiplierFactorNumeric", "PorcentajeDescuento", "C")
                                    .WriteEndElement()

                                End If

                                If lComprobanteDetalle.PesoNeto > 0 Then

                                    ModUtil.p_WriteElementString(writer, lComprobanteDetalle.PesoNeto, "evdaria:NetWT", "PesoNeto", "C")

                                End If

                                If lComprobanteDetalle.ImporteBrutoItem > 0 Then

                                    ModUtil.p_WriteElementString(writer, lComprobanteDetalle.ImporteBrutoItem, "evdaria:GrossAmountItem", "ImporteBrutoItem", "C")

                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.Lote) Then
                                    ' The free-text fields use p_WriteElementStringNulo, not
                                    ' p_WriteElementString. Each is written only after its own
                                    ' p_ValidaNuloVacio_Cadena check.
                                    ModUtil.p_WriteElementStringNulo(writer, lComprobanteDetalle.Lote, "evdaria:Lote", "Lote", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.OrdenFabricacion) Then
                                    ModUtil.p_WriteElementStringNulo(writer, lComprobanteDetalle.OrdenFabricacion, "evdaria:ManufacturingOrder", "OrdenFabricacion", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.CodigoAlmacenItem) Then
                                    ModUtil.p_WriteElementStringNulo(writer, lComprobanteDetalle.CodigoAlmacenItem, "evdaria:StockCode", "CodigoAlmacenItem", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.NumeroDeterminado) Then
                                    ModUtil.p_WriteElementStringNulo(writer, lComprobanteDetalle.NumeroDeterminado, "evdaria:SetNumber", "NumeroDeterminado", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.UnidadMedidaEmisor) Then
                                    ModUtil.p_WriteElementStringNulo(writer, lComprobanteDetalle.UnidadMedidaEmisor, "evdaria:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                                End If

                                ' Date.MinValue formats as "0001-01-01", so an expiry date that
                                ' was never set writes no evdaria:Expirydate.
                                If lComprobanteDetalle.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                    ModUtil.p_WriteElementString(writer, lComprobanteDetalle.FechaCaducidad.ToString("yyyy-MM-dd"), "evdaria:Expirydate", "FechaCaducidad", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.Sku) Then
                                    ModUtil.p_WriteElementStringNulo(writer, lComprobanteDetalle.Sku, "evdaria:Sku", "Sku", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.OrdenCompraCliente) Then
                                    ModUtil.p_WriteElementStringNulo(writer, lComprobanteDetalle.OrdenCompraCliente, "evdaria:CustomerPurchaseOrder", "OrdenCompraCliente", "C")
                                End If

                                If ModUtil.p_ValidaNuloVacio_Cadena(lComprobanteDetalle.GlosaLibreDescripcion) Then

                                    .WriteStartElement("evdaria:GlosaLibreDescripcion")
                                    ' The description is written as CDATA, so markup characters
                                    ' such as < and & in free text reach the XML without entity
                                    ' escaping.
                                    ModUtil.p_WriteCData(writer, lComprobanteDetalle.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                    .WriteEndElement()

                                End If

                                ' Closes evdaria:Detail for this line. The three closes after the
                                ' loop then unwind Additionalsellingprice, ExtensionContent and
                                ' UBLExtension.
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

            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes evdaria:AdditionalRound with one evdaria:round per entry whose rounding amount and
    ''' payable total are both positive. It uses the same two-pass pattern as the line extras.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        Dim lredondeo As ENRedondeo
        Dim cont As Boolean

        _strGrupo = "p_Genera_redondeo"

        Try

            cont = False

            With writer

                If comprobante.redondeo IsNot Nothing Then
                    If comprobante.redondeo.Count > 0 Then

                        For Each lredondeo In comprobante.redondeo

                            ' Both values must be strictly positive. An entry with MontoRedondeo
                            ' 0.03 and TotalAPagar 100 qualifies. A zero or negative rounding
                            ' amount never opens the block, even when the total is positive.
                            If lredondeo.MontoRedondeo > 0 And lredondeo.TotalAPagar > 0 Then
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")

                                .WriteStartElement("evdaria:AdditionalRound")
                                cont = True
                                Exit For
                            End If

                        Next

                        If cont = True Then

                            For Each lredondeo In comprobante.redondeo
                                ' The filter from the first pass is repeated here, so only the
                                ' qualifying entries become evdaria:round. Entries that failed the
                                ' test are skipped, not written empty.
                                If lredondeo.MontoRedondeo > 0 And lredondeo.TotalAPagar > 0 Then

                                    .WriteStartElement("evdaria:round")
                                    ' Both amounts go through p_WriteElementString as they are,
                                    ' without the rounding or formatting used in the tax section.
                                    ModUtil.p_WriteElementString(writer, lredondeo.MontoRedondeo, "evdaria:PayableRoundingAmount", "MontoRedondeo", "C")
                                    ModUtil.p_WriteElementString(writer, lredondeo.TotalAPagar, "evdaria:PayableAmount", "TotalAPagar", "C")
                                    .WriteEndElement()

                                End If
                            Next
                            ' These close evdaria:AdditionalRound, ext:ExtensionContent and
                            ' ext:UBLExtension in reverse order of opening.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                    End If

                End If

            End With

        Catch ex As Exception

            ' This uses the same wrapping as the other methods, so the message names
            ' p_Genera_redondeo and any open extension elements stay unclosed.
            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The block is written only when Network is set and its text is not empty. Otherwise the XML
    ''' gets no EVDARIA extension at all.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As XmlTextWriter, ByVal dt As ENComprobante)

        _strGrupo = "p_Genera_EVDARIA"

        Try
            If dt.Network IsNot Nothing Then
                ' The test compares Network's ToString with "". A value made only of spaces is not
                ' empty and still produces the block.
                If dt.Network.ToString <> "" Then

                    With writer
                        .WriteStartElement("ext:UBLExtension")

                        .WriteStartElement("ext:ExtensionContent")

                        .WriteStartElement("evdaria:AdditionalInformationEVDARIA")

                        .WriteStartElement("evdaria:EVDARIACustomer")

                        ' The block always holds exactly this one element, the Network value,
                        ' inside evdaria:EVDARIACustomer.
                        ModUtil.p_WriteElementString(writer, dt.Network, "evdaria:Network", "Network", "C")

                        ' These four calls close evdaria:EVDARIACustomer,
                        ' evdaria:AdditionalInformationEVDARIA, ext:ExtensionContent and
                        ' ext:UBLExtension.
                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()
                    End With
                End If
            End If
        Catch ex As Exception

            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes a five-level extension whose only content is CorreoJsonTercero, as CDATA inside
    ''' evdaria:CopyRecipient. Nothing is written when the value fails the presence check.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_ReceptorOpcionales"

        Try
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")

                    .WriteStartElement("ext:ExtensionContent")

                    .WriteStartElement("evdaria:AdditionalInformationCustomer")

                    .WriteStartElement("evdaria:MailCopy")
                    .WriteStartElement("evdaria:CopyRecipient")
                    ' CDATA lets the value pass through with any markup characters unescaped.
                    ModUtil.p_WriteCData(writer, comprobante.CorreoJsonTercero, "CorreoJsonTercero", "C")
                    ' These close evdaria:CopyRecipient and evdaria:MailCopy. The next three close
                    ' the information, content and extension elements.
                    .WriteEndElement()
                    .WriteEndElement()

                    .WriteEndElement()

                    .WriteEndElement()

                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception

            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The block is triggered by the ComercioExterior list having at least one entry. The header
    ''' helper then receives the whole comprobante, and the detail helper receives the line list
    ''' ComprobanteDetalle, not ComercioExterior itself.
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_ComercioExterior"

        Try
            With writer
                If Not comprobante.ComercioExterior Is Nothing Then

                    ' Count >= 1 is the same as Count > 0. An empty or Nothing list writes no
                    ' extension at all.
                    If comprobante.ComercioExterior.Count >= 1 Then

                        .WriteStartElement("ext:UBLExtension")

                        .WriteStartElement("ext:ExtensionContent")

                        .WriteStartElement("evdaria:AdditionalInformationComex")

                        ' Both helpers write inside evdaria:AdditionalInformationComex. They must
                        ' leave the element stack as they found it, because the three closes below
                        ' assume only the wrapper levels are open.
                        p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)
                        p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)

                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()

                    End If
                End If
            End With
        Catch ex As Exception

            ' If a helper throws, the message still uses whatever _strGrupo holds at that moment,
            ' which may have been set by the helper rather than by this method.
            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes the free-form grid as one evdaria:Linea per row, each with a description and a value.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        Dim lN As Integer
        _strGrupo = "p_Genera_GrillaComprobante"

        Try

            ' The wrappers open as soon as the list has entries, without a first pass. If no row
            ' passes the test below, the result is an empty evdaria:AdditionalInformationGrilla.
            If comprobante.ComprobanteGrilla IsNot Nothing Then
                If comprobante.ComprobanteGrilla.Count > 0 Then

                    With writer

                        .WriteStartElement("ext:UBLExtension")

                        .WriteStartElement("ext:ExtensionContent")

                        .WriteStartElement("evdaria:AdditionalInformationGrilla")

                        For lN = 0 To comprobante.ComprobanteGrilla.Count - 1
                            ' A row needs only one of its two fields to pass. Both fields are then
                            ' handed to p_WriteElementString, so a row with Descripcion "Peso" and
                            ' an empty valor still writes both elements.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(lN).Descripcion) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(lN).valor) Then
                                .WriteStartElement("evdaria:Linea")
                                ModUtil.p_WriteElementString(writer, comprobante.ComprobanteGrilla(lN).Descripcion, "evdaria:Description", "Descripcion", "C")
                                ModUtil.p_WriteElementString(writer, comprobante.ComprobanteGrilla(lN).valor, "evdaria:Value", "valor", "C")
                                .WriteEndElement()
                            End If
                        Next

                        ' These close evdaria:AdditionalInformationGrilla, ext:ExtensionContent
                        ' and ext:UBLExtension.
                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()

                    End With

                End If

            End If

        Catch ex As Exception

            ' As elsewhere, this rethrows with the method name. Wrapper elements opened before the
            ' failure stay open in the writer.
            Throw New Exception("|" & "Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

End Class

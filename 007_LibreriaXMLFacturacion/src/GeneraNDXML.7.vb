Imports System.Xml
Imports System.Security.Cryptography.X509Certificates


Partial Public Class GeneraNDXML


#Region "GeneraNDXML METODOS PRIVADOS"
    ''' <summary>
    ''' Writes one cac:TaxTotal for each usable document-level tax, after the exchange-rate block
    ''' from p_Genera_TipoCambio. A tax is usable only when its code, name and UN code are present.
    ''' A non-IGV tax also needs both amounts to pass p_ValidaMontos, while IGV only needs them
    ''' present. Entries that fit neither branch are skipped without error, so an empty or fully
    ''' filtered list writes only the exchange-rate output. Any exception is rethrown as a new
    ''' exception tagged with the method name held in _strGrupo.
    ''' </summary>
    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, listaImpuestoGlobales As List(Of ENComprobanteImpuestos), ByVal comprobante As ENComprobante)
        ' _strGrupo is a field that every p_Genera method overwrites on entry. Its value at the
        ' moment of failure is the step name that appears in the error text.
        _strGrupo = "p_Genera_ImpuestoGlobales"
        Try
            '***************************** INICIO: TIPO DE CAMBIO
            p_Genera_TipoCambio(writer, comprobante)
            ' p_Genera_TipoCambio sets _strGrupo to its own name, so the name is restored here.
            ' Without this, a failure in the tax loop would be reported under the exchange-rate
            ' step.
            _strGrupo = "p_Genera_ImpuestoGlobales"
            '***************************** FIN: TIPO DE CAMBIO
            For Each itemImp As ENComprobanteImpuestos In listaImpuestoGlobales
                With writer
                    ' Each flag is worked out once per item. VB's And does not short-circuit, so
                    ' every operand in the conditions below is evaluated even when an earlier one
                    ' is False.
                    Dim blnImporteExplicito As Boolean = p_ValidaNuloVacio(itemImp.ImporteExplicito)
                    Dim blnImporteTributo As Boolean = p_ValidaNuloVacio(itemImp.ImporteTributo)
                    Dim blnCodigoTributo As Boolean = p_ValidaNuloVacio(itemImp.CodigoTributo)
                    Dim blnDesTributo As Boolean = p_ValidaNuloVacio(itemImp.DesTributo)
                    Dim blnCodigoUN As Boolean = p_ValidaNuloVacio(itemImp.CodigoUN)
                    Dim blnImporteExplicitoValor As Boolean = p_ValidaMontos(itemImp.ImporteExplicito)
                    Dim blnImporteTributoValor As Boolean = p_ValidaMontos(itemImp.ImporteTributo)
                    ' An item missing the tax code, name or UN code produces no output at all,
                    ' whatever its amounts.
                    If blnCodigoTributo And blnDesTributo And blnCodigoUN Then
                        ' The comparison is exact and case-sensitive. "igv" or " IGV" falls into
                        ' this non-IGV branch, so such a tax must also pass the p_ValidaMontos
                        ' checks on both amounts.
                        If Not itemImp.DesTributo.ToString.Equals("IGV") And blnImporteExplicitoValor And blnImporteExplicito And blnImporteTributoValor And blnImporteTributo Then
                            ' Both branches write the same structure. Only their entry conditions
                            ' differ, so a change to one must be mirrored in the other.
                            .WriteStartElement("cac:TaxTotal")
                            ' The currency is passed to p_WriteAtributotString as currencyID
                            ' before any value is written. XmlTextWriter accepts attributes only
                            ' while a start tag is still open, so this call has to stay ahead of
                            ' p_WriteValues.
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            ' TaxTotal carries ImporteTributo, and the TaxSubtotal below carries
                            ' ImporteExplicito. Math.Round defaults to round-half-to-even, so
                            ' 0.125 becomes "0.12". "#0.00" always gives two decimals (5 becomes
                            ' "5.00"), using the current culture's decimal separator.
                            p_WriteValues(writer, Math.Round(itemImp.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                            .WriteEndElement()
                            ' TaxSubtotal nests inside the still-open TaxTotal. Each tax entry
                            ' gets exactly one subtotal.
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(itemImp.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                            .WriteEndElement()
                            ' A rate of zero or less leaves out cbc:Percent.
                            If itemImp.Porcentaje > 0 Then
                                ' Percent sits between the subtotal's TaxAmount and TaxCategory.
                                ' Moving it would change the element order.
                                p_WriteElementString(writer, itemImp.Porcentaje, "cbc:Percent", "Porcentaje", "C")
                            End If
                            ' At document level TaxCategory holds only TaxScheme: no exemption
                            ' reason and no tier range, unlike the line-level taxes.
                            .WriteStartElement("cac:TaxCategory")
                            '<!-- Totales -->
                            .WriteStartElement("cac:TaxScheme")
                            ' ID, Name and TaxTypeCode are written in that order, from the tax
                            ' code, the description and the UN code.
                            p_WriteElementString(writer, itemImp.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                            p_WriteElementString(writer, itemImp.DesTributo, "cbc:Name", "Descripcion", "M")
                            p_WriteElementString(writer, itemImp.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                            ' Closes TaxScheme, TaxCategory, TaxSubtotal and TaxTotal.
                            .WriteEndElement()
                        ElseIf itemImp.DesTributo.ToString.Equals("IGV") And blnImporteExplicito And blnImporteTributo Then
                            ' This IGV branch runs when the name is exactly "IGV" and both amounts
                            ' are present. p_ValidaMontos is not checked here, so IGV amounts that
                            ' would fail that check are still written. For example, ImporteTributo
                            ' 18 and ImporteExplicito 18 both come out as "18.00".
                            .WriteStartElement("cac:TaxTotal")
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(itemImp.ImporteTributo, 2).ToString("#0.00"), "TotalNeto", "M")
                            .WriteEndElement()
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(itemImp.ImporteExplicito, 2).ToString("#0.00"), "TotalNeto", "M")
                            .WriteEndElement()
                            If itemImp.Porcentaje > 0 Then
                                p_WriteElementString(writer, itemImp.Porcentaje, "cbc:Percent", "Porcentaje", "C")
                            End If
                            .WriteStartElement("cac:TaxCategory")
                            '<!-- Totales -->
                            .WriteStartElement("cac:TaxScheme")
                            p_WriteElementString(writer, itemImp.CodigoTributo, "cbc:ID", "CodigoTributo", "M")
                            p_WriteElementString(writer, itemImp.DesTributo, "cbc:Name", "Descripcion", "M")
                            p_WriteElementString(writer, itemImp.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                            ' This fourth close ends the cac:TaxTotal opened at the start of the
                            ' branch. It matches the closing sequence of the non-IGV branch.
                            .WriteEndElement()
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
            ' The message format is "|Grupo;<method> Motivo;<message>". The original exception is
            ' not kept as InnerException, so only its text reaches the caller. A failure in line
            ' taxes is wrapped twice, giving "|Grupo;p_Genera_Detalles
            ' Motivo;|Grupo;p_Genera_ImpuestoDetalles Motivo;...".
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes cac:RequestedMonetaryTotal with up to three amounts in a fixed order: allowance,
    ''' charge, then payable. Each amount is rounded to two decimals and formatted "#0.00", so an
    ''' ImporteTotal of 118.456 gives "118.46". A failure is rethrown tagged with this method's
    ''' name.
    ''' </summary>
    Private Sub p_Genera_Totales(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Totales"
        Try
            With writer
                .WriteStartElement("cac:RequestedMonetaryTotal")
                If p_ValidaNuloVacio(comprobante.DescuentoGlobal) Then
                    .WriteStartElement("cbc:AllowanceTotalAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                    ' The discount and the charge go straight to XmlWriter.WriteValue rather than
                    ' through p_WriteValues, so that helper and its label and flag arguments do
                    ' not apply to these two amounts.
                    .WriteValue(Math.Round(comprobante.DescuentoGlobal, 2).ToString("#0.00"))
                    .WriteEndElement()
                End If

                If p_ValidaNuloVacio(comprobante.TotalCargo) Then
                    .WriteStartElement("cbc:ChargeTotalAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                    .WriteValue(Math.Round(comprobante.TotalCargo, 2).ToString("#0.00"))
                    .WriteEndElement()
                End If
                ' PayableAmount is the last child. It is passed through p_WriteValues with the "M"
                ' flag, where the two amounts above use "C" on their currency attribute.
                If p_ValidaNuloVacio(comprobante.ImporteTotal) Then
                    .WriteStartElement("cbc:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(comprobante.ImporteTotal, 2).ToString("#0.00"), "Total", "M")
                    .WriteEndElement()
                End If
                ' RequestedMonetaryTotal is closed and written even when all three amounts are
                ' absent.
                .WriteEndElement() 'Total
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one cac:DebitNoteLine per detail, in list order. Its children come in this sequence:
    ''' ID, Note, DebitedQuantity, LineExtensionAmount, PricingReference, line taxes, Item, Price.
    ''' An optional child is left out when its source is missing, or for some amounts when it is
    ''' zero. Line totals are rounded to two decimals, while quantity and unit prices go through
    ''' ProcesaFactura.f_transformar_decimales. A Nothing detail list fails at the For Each and
    ''' reaches the caller as a wrapped exception.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter, comprobanteDetalles As List(Of ENComprobanteDetalle), comprobante As ENComprobante)
        _strGrupo = "p_Genera_Detalles"
        ' One instance is reused for every line's decimal formatting.
        Dim obj As New ProcesaFactura
        Try
            For Each item As ENComprobanteDetalle In comprobanteDetalles
                With writer
                    ' Every detail opens this element even when all of its optional fields are
                    ' empty, so the output has one line per list entry.
                    .WriteStartElement("cac:DebitNoteLine")
                    p_WriteElementString(writer, item.Item, "cbc:ID", "Item", "M")
                    p_WriteElementString(writer, item.Nota, "cbc:Note", "Nota", "C")
                    ' DebitedQuantity needs both a quantity and a unit code. With either missing,
                    ' the element is left out.
                    If p_ValidaNuloVacio(item.Cantidad) And p_ValidaNuloVacio(item.UnidadComercial) Then
                        .WriteStartElement("cbc:DebitedQuantity")
                        p_WriteAtributotString(writer, item.UnidadComercial, "unitCode", "CodigoUnidad", "C")
                        ' Quantity and unit prices go through f_transformar_decimales. Line totals
                        ' and taxes are rounded to two decimals instead.
                        p_WriteValues(writer, obj.f_transformar_decimales(item.Cantidad), "Cantidad", "C")
                        .WriteEndElement()
                    End If
                    If p_ValidaNuloVacio(item.Total) Then
                        ' A zero line total leaves out LineExtensionAmount.
                        If item.Total <> 0 Then
                            .WriteStartElement("cbc:LineExtensionAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(item.Total, 2).ToString("#0.00"), "Total", "M")
                            .WriteEndElement()
                        End If
                    End If
                    ' Either value opens the check, but the block is written only for a non-zero
                    ' price. A price type code with a zero price writes nothing.
                    If p_ValidaNuloVacio(item.ValorVentaUnitarioIncIgv) Or p_ValidaNuloVacio(item.CodigoTipoPrecio) Then
                        If item.ValorVentaUnitarioIncIgv <> 0 Then
                            .WriteStartElement("cac:PricingReference")
                            .WriteStartElement("cac:AlternativeConditionPrice")
                            ' Inside this block the price is already non-zero, so PriceAmount is
                            ' written whenever p_ValidaNuloVacio accepts it. PriceTypeCode then
                            ' follows inside the same AlternativeConditionPrice.
                            If p_ValidaNuloVacio(item.ValorVentaUnitarioIncIgv) Then
                                .WriteStartElement("cbc:PriceAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                                p_WriteValues(writer, obj.f_transformar_decimales(item.ValorVentaUnitarioIncIgv), "PrecioIgv", "C")
                                .WriteEndElement()
                            End If
                            ' PriceTypeCode is written here without its own check. What happens
                            ' with an empty code is left to p_WriteElementString.
                            p_WriteElementString(writer, item.CodigoTipoPrecio, "cbc:PriceTypeCode", "CodigoTipoPrecio", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If
                    ' Line taxes go after PricingReference and before Item. Moving this call
                    ' changes the element order inside DebitNoteLine, which follows the UBL
                    ' sequence.
                    p_Genera_ImpuestoDetalles(writer, item.ComprobanteDetalleImpuestos, comprobante)
                    ' Restores the step name after p_Genera_ImpuestoDetalles replaced it, so a
                    ' failure in the Item or Price blocks of this line is reported under
                    ' p_Genera_Detalles.
                    _strGrupo = "p_Genera_Detalles"
                    ' cac:Item opens only when the description passes p_ValidaNuloVacio or the
                    ' code passes p_ValidaNuloVacio_Cadena. Otherwise brand, model, GS1 code,
                    ' extra descriptions and classification are not written either, even if they
                    ' are set. The outer test checks Descripcion with a different helper than the
                    ' inner test, so Item can open without a main cbc:Description.
                    If p_ValidaNuloVacio(item.Descripcion) Or p_ValidaNuloVacio_Cadena(item.Codigo) Then
                        .WriteStartElement("cac:Item")
                        If p_ValidaNuloVacio_Cadena(item.Descripcion) Then
                            .WriteStartElement("cbc:Description")
                            ' Concatenating with "" turns a Nothing value into an empty string.
                            ' Trim is reached only after the check above.
                            p_WriteCData(writer, "" & item.Descripcion.Trim.ToString, "Descripcion", "M")
                            .WriteEndElement()
                        End If

                        ' Each non-blank entry adds one more trimmed cbc:Description after the
                        ' main one. Blank entries are skipped.
                        If item.MultiDescripcion IsNot Nothing Then
                            If item.MultiDescripcion.Count > 0 Then
                                For Each des As String In item.MultiDescripcion
                                    If p_ValidaNuloVacio_Cadena(des) Then
                                        .WriteStartElement("cbc:Description")
                                        p_WriteCData(writer, "" & des.Trim.ToString, "Descripcion", "C")
                                        .WriteEndElement()
                                    End If

                                Next
                            End If
                        End If

                        If p_ValidaNuloVacio_Cadena(item.InformacionAdicional) Then
                            .WriteStartElement("cbc:AdditionalInformation")
                            ' Unlike the descriptions, additional information, brand and model are
                            ' written without trimming.
                            p_WriteCData(writer, "" & item.InformacionAdicional, "InformacionAdicional", "C")
                            .WriteEndElement()
                        End If
                        If p_ValidaNuloVacio_Cadena(item.Marca) Then
                            .WriteStartElement("cbc:BrandName")
                            p_WriteCData(writer, "" & item.Marca, "Marca", "C")
                            .WriteEndElement()
                        End If
                        If p_ValidaNuloVacio_Cadena(item.Modelo) Then
                            .WriteStartElement("cbc:ModelName")
                            p_WriteCData(writer, "" & item.Modelo, "Modelo", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(item.Codigo) Then
                            .WriteStartElement("cac:SellersItemIdentification")
                            p_WriteElementStringNulo(writer, item.Codigo, "cbc:ID", "Codigo", "C")
                            .WriteEndElement()
                        End If
                        If p_ValidaNuloVacio_Cadena(item.CodigoProductoGS1) Then
                            ' Exactly one cbc:ID is written. With EstructuraGTIN present it
                            ' carries that value as schemeID; otherwise it is a plain ID. The
                            ' CodigoProductoGS1 checks repeat the outer one.
                            .WriteStartElement("cac:StandardItemIdentification")
                            ' For example, EstructuraGTIN "S" with CodigoProductoGS1 "123" writes
                            ' an ID element with schemeID "S" and text "123". With EstructuraGTIN
                            ' empty, the same code is written as a plain ID through
                            ' p_WriteElementString.
                            If p_ValidaNuloVacio_Cadena(item.EstructuraGTIN) AndAlso p_ValidaNuloVacio_Cadena(item.CodigoProductoGS1) Then
                                .WriteStartElement("cbc:ID")
                                p_WriteAtributotString(writer, item.EstructuraGTIN, "schemeID", "schemeID", "M")
                                p_WriteValues(writer, item.CodigoProductoGS1, "CodigoProductoGS1", "M")
                                .WriteEndElement()
                            End If
                            If Not p_ValidaNuloVacio_Cadena(item.EstructuraGTIN) AndAlso p_ValidaNuloVacio_Cadena(item.CodigoProductoGS1) Then

                                p_WriteElementString(writer, item.CodigoProductoGS1, "cbc:ID", "CodigoProductoGS1", "C")
                            End If
                            .WriteEndElement()
                        End If

                        ' CommodityClassification is the last child of cac:Item, after both
                        ' identification blocks.
                        If p_ValidaNuloVacio_Cadena(item.CodigoProductoSunat) Then
                            .WriteStartElement("cac:CommodityClassification")
                            .WriteStartElement("cbc:ItemClassificationCode")
                            p_WriteValues(writer, item.CodigoProductoSunat, "CodigoProductoSunat", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        ' Closes cac:Item. It is reached only when the Item was opened above, so
                        ' the nesting stays balanced.
                        .WriteEndElement()
                    End If
                    ' cac:Price is the last part of the line and follows cac:Item, so it must stay
                    ' after the Item block.
                    If p_ValidaNuloVacio(item.ValorVentaUnitario) Then
                        ' A zero unit value leaves out the whole cac:Price, including any
                        ' discount.
                        If item.ValorVentaUnitario <> 0 Then
                            .WriteStartElement("cac:Price")
                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, obj.f_transformar_decimales(item.ValorVentaUnitario), "ValorVentaUnitario", "C")
                            .WriteEndElement()
                            ' ChargeIndicator "false" marks this AllowanceCharge as a discount. A
                            ' discount of zero or less is left out.
                            If item.DescuentoIncIgv > 0 Then
                                .WriteStartElement("cac:AllowanceCharge")
                                p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", "C")
                                .WriteStartElement("cbc:Amount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                p_WriteValues(writer, obj.f_transformar_decimales(item.DescuentoIncIgv), "Monto", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If

                    End If
                    ' Closes cac:DebitNoteLine.
                    .WriteEndElement()
                End With
            Next
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a cac:DespatchDocumentReference for each referenced guide that has a type, a series
    ''' and a number. An entry missing any of the three is skipped without error. The children come
    ''' in this order: ID, the optional IssueDate, then DocumentTypeCode.
    ''' </summary>
    Private Sub p_Genera_DatosGuiaRemision(ByRef writer As XmlTextWriter, listaGuiaRemision As List(Of ENComprobanteGuia))
        _strGrupo = "p_Genera_DatosGuiaRemision"
        Try
            ' A Nothing list writes no references.
            If Not listaGuiaRemision Is Nothing Then
                For Each itemGuia As ENComprobanteGuia In listaGuiaRemision
                    With writer

                        ' VB's And evaluates all three checks for every entry. The element opens
                        ' only when all three pass.
                        If p_ValidaNuloVacio(itemGuia.TipoDocReferencia) And p_ValidaNuloVacio(itemGuia.Numero) And p_ValidaNuloVacio(itemGuia.Serie) Then
                            .WriteStartElement("cac:DespatchDocumentReference")
                            ' The ID joins series and number, e.g. Serie "T001" and Numero "123"
                            ' give "T001-123".
                            p_WriteElementString(writer, "" & itemGuia.Serie & "-" & itemGuia.Numero, "cbc:ID", "NumeroGuia", "M")
                            ' A default DateTime (0001-01-01) means no date was set, so IssueDate
                            ' is left out.
                            If itemGuia.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                p_WriteElementString(writer, "" & itemGuia.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                            End If

                            ' DocumentTypeCode must follow IssueDate, so this line has to stay
                            ' after the date block.
                            p_WriteElementString(writer, "" & itemGuia.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement()
                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a cac:AdditionalDocumentReference for each related document. When a series is present
    ''' the ID is "Serie-Numero"; without one it is the number alone, so Numero "555" with no series
    ''' gives "555". Entries missing the type or the number are skipped. Unlike guide references, no
    ''' IssueDate is written. A Nothing list writes nothing.
    ''' </summary>
    Private Sub p_Genera_DatosOtrosDocumentos(ByRef writer As XmlTextWriter, listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos))
        _strGrupo = "p_Genera_DatosOtrosDocumentos"
        Try
            If Not listaOtrosDocumentos Is Nothing Then
                For Each itemOtroDoc As ENComprobantesOtrosDocumentos In listaOtrosDocumentos
                    With writer
                        If p_ValidaNuloVacio(itemOtroDoc.TipoDocReferencia) And p_ValidaNuloVacio(itemOtroDoc.Numero) And p_ValidaNuloVacio(itemOtroDoc.Serie) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            p_WriteElementString(writer, "" & itemOtroDoc.Serie & "-" & itemOtroDoc.Numero, "cbc:ID", "NumeroGuia", "M")
                            p_WriteElementString(writer, "" & itemOtroDoc.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement()
                        ElseIf p_ValidaNuloVacio(itemOtroDoc.TipoDocReferencia) And p_ValidaNuloVacio(itemOtroDoc.Numero) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            p_WriteElementString(writer, "" & itemOtroDoc.Numero, "cbc:ID", "NumeroGuia", "M")
                            p_WriteElementString(writer, "" & itemOtroDoc.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement()
                        End If

                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one cac:TaxTotal per line tax inside the current DebitNoteLine. p_Genera_Detalles
    ''' calls it between PricingReference and Item. An entry needs an amount, a tax code, a name, a
    ''' UN code, and at least one of AfectacionIGV or SistemaISC; otherwise it is skipped. Unlike
    ''' document-level taxes, there is no Percent and no separate explicit amount.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As XmlTextWriter, listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos), comprobante As ENComprobante)
        _strGrupo = "p_Genera_ImpuestoDetalles"
        Try
            ' A Nothing list writes no line taxes.
            If Not listaDetalleImpuestos Is Nothing Then
                For Each itemDetImp As ENComprobanteDetalleImpuestos In listaDetalleImpuestos
                    With writer
                        Dim blnImporteTributo As Boolean = p_ValidaNuloVacio(itemDetImp.ImporteTributo)
                        Dim blnAfectacionIGV As Boolean = p_ValidaNuloVacio(itemDetImp.AfectacionIGV)
                        Dim blnSistemaISC As Boolean = p_ValidaNuloVacio(itemDetImp.SistemaISC)
                        Dim blnCodigoTributo As Boolean = p_ValidaNuloVacio(itemDetImp.CodigoTributo)
                        Dim blnDesTributo As Boolean = p_ValidaNuloVacio(itemDetImp.DesTributo)
                        Dim blnCodigoUN As Boolean = p_ValidaNuloVacio(itemDetImp.CodigoUN)
                        Dim blnImporteTributoValor As Boolean = p_ValidaMontos(itemDetImp.ImporteTributo)
                        ' This entry condition already covers the tests in the two nested Ifs
                        ' below. Inside this block both are True, so the four closing calls always
                        ' run and the element nesting stays balanced.
                        If blnImporteTributo And (blnAfectacionIGV Or blnSistemaISC) And blnCodigoTributo And blnDesTributo And blnCodigoUN Then
                            .WriteStartElement("cac:TaxTotal")
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            ' At line level, both TaxAmount elements carry the same
                            ' ImporteTributo.
                            p_WriteValues(writer, Math.Round(itemDetImp.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(itemDetImp.ImporteTributo, 2).ToString("#0.00"), "Importe", "C") 'adicional
                            .WriteEndElement()
                            '***************************** INICIO: TABLA 16 TIPO DE AFECTACION DEL IGV
                            If (blnAfectacionIGV Or blnSistemaISC) And blnCodigoTributo And blnDesTributo And blnCodigoUN Then
                                ' TaxCategory comes after the subtotal's TaxAmount. Its optional
                                ' code comes first, then TaxScheme.
                                .WriteStartElement("cac:TaxCategory")
                                ' The match is exact and case-sensitive. ISC writes TierRange from
                                ' SistemaISC, and IGV or IVAP write TaxExemptionReasonCode from
                                ' AfectacionIGV. Any other name writes neither, and the category
                                ' then holds only TaxScheme.
                                If itemDetImp.DesTributo = "ISC" Then
                                    ' For example, DesTributo "ISC" with SistemaISC "01" writes a
                                    ' TierRange of "01". Any AfectacionIGV value is ignored for
                                    ' ISC, even when it is present.
                                    p_WriteElementString(writer, itemDetImp.SistemaISC, "cbc:TierRange", "AfectacionIgv", "M")
                                ElseIf itemDetImp.DesTributo = "IGV" Or itemDetImp.DesTributo = "IVAP" Then
                                    ' For example, "IGV" with AfectacionIGV "10" writes a
                                    ' TaxExemptionReasonCode of "10", and SistemaISC is ignored.
                                    ' "IVAP" is handled the same way.
                                    p_WriteElementString(writer, itemDetImp.AfectacionIGV, "cbc:TaxExemptionReasonCode", "AfectacionIgv", "M")
                                End If

                                If blnCodigoTributo And blnDesTributo And blnCodigoUN Then
                                    .WriteStartElement("cac:TaxScheme")
                                    ' The scheme repeats the same three values as the
                                    ' document-level taxes, in the same order: code, name, then UN
                                    ' code.
                                    p_WriteElementString(writer, itemDetImp.CodigoTributo, "cbc:ID", "CodigoTributo", "C")
                                    p_WriteElementString(writer, itemDetImp.DesTributo, "cbc:Name", "Descripcion", "C")
                                    p_WriteElementString(writer, itemDetImp.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "")
                                    ' Closes TaxScheme, TaxCategory, TaxSubtotal and TaxTotal, in
                                    ' that order.
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If

                            End If
                            '***************************** FIN: TABLA 16 TIPO DE AFECTACION DEL IGV
                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region


End Class

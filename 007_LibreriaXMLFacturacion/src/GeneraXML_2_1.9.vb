' Builds the document-level charge, discount and tax part of the invoice XML by writing through
' the shared XmlTextWriter, reading the ENComprobante without changing it. Each block first tests
' its source collection or object for Nothing. Sign checks (>= 0 or > 0) then decide which child
' elements appear, so a zero amount is usually still written while a negative one usually is not.
' Money values pass through Math.Round(value, 2) and the "#0.00" format before p_WriteValues puts
' them into the open element. The class field _strGrupo carries a procedure name into the error
' text raised from the Catch block.
Option Explicit On

Imports System.Xml

Partial Public Class GeneraXML_2_1

#Region "Procedimientos"

    ''' <summary>
    ''' Writes in this fixed order: one cac:AllowanceCharge per qualifying FISE entry, per
    ''' qualifying perception entry and per qualifying header discount or charge, then whatever
    ''' p_Genera_TipoCambio writes, then a single cac:TaxTotal. Every element started here is also
    ''' closed here, so the writer's depth on return matches its depth on entry unless an exception
    ''' is raised.
    ''' </summary>
    Private Sub p_Genera_ImpuestoGlobales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        ' _strGrupo is a class field, not a local. The Catch block reads its value at the moment
        ' of failure, so the message names whichever procedure last assigned it.
        _strGrupo = "p_Genera_ImpuestoGlobales"

        ' Any exception from the helpers or from the writer is caught below and rethrown as a
        ' plain Exception that carries only the text.
        Try
            'Campos correspondientes a la informacion en la cabecera del documento

            If Not comprobante.Fise Is Nothing Then
                ' existeRango only records whether the filter kept anything. It has no say in
                ' which entries are written.
                Dim existeRango As Boolean = False
                Dim fise As New List(Of ENFise)
                ' The filtered list decides whether the block below runs and which entries are
                ' written. An entry passes when its reason code passes
                ' p_ValidaNuloVacio, when Monto is zero or more, or when MontoBase is above zero.
                fise = (From ePar In comprobante.Fise Where p_ValidaNuloVacio(ePar.CodigoMotivo) OrElse ePar.Monto >= 0 OrElse ePar.MontoBase > 0).ToList

                ' For example, an entry with Monto -5, MontoBase 0 and a reason code that fails
                ' p_ValidaNuloVacio is dropped. An entry with Monto 0 passes on the Monto >= 0
                ' test alone, whatever its code and base.
                If fise.Count > 0 Then
                    existeRango = True
                End If

                If existeRango Then
                    With writer

                        ' The loop walks the filtered list, so only entries that pass the filter
                        ' get an AllowanceCharge.
                        For Each eFise As ENFise In fise
                            .WriteStartElement("cac:AllowanceCharge")
                            ' ChargeIndicator is always written. An entry whose reason code fails
                            ' the check gets no AllowanceChargeReasonCode.
                            p_WriteElementString(writer, "true", "cbc:ChargeIndicator", "True", "M")
                            ' The filter used p_ValidaNuloVacio, but this test uses
                            ' p_ValidaNuloVacio_Cadena. Whether the reason code element appears
                            ' depends only on the result of this second check.
                            If p_ValidaNuloVacio_Cadena(eFise.CodigoMotivo) Then

                                .WriteStartElement("cbc:AllowanceChargeReasonCode")
                                ' The three catalog attributes are written before p_WriteValues
                                ' adds the code text, because an XmlWriter accepts attributes only
                                ' while the start tag is still open. Writing the text first would
                                ' make the later attribute calls fail.
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Cargo/descuento", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "listURI", "listURI", "M")
                                p_WriteValues(writer, eFise.CodigoMotivo, "CodigoMotivo", "M")
                                .WriteEndElement()  'cbc:AllowanceChargeReasonCode
                            End If

                            ' Zero is still written: Monto 0 gives an Amount of "0.00". A negative
                            ' Monto leaves this AllowanceCharge without any Amount.
                            If eFise.Monto >= 0 Then
                                .WriteStartElement("cbc:Amount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                ' The value is rounded to two places, then formatted with "#0.00",
                                ' which keeps at least one integer digit and exactly two decimals
                                ' with no grouping: 1234.567 becomes "1234.57" and 0.5 becomes
                                ' "0.50". No format provider is passed, so the decimal separator
                                ' follows the current culture.
                                p_WriteValues(writer, Math.Round(eFise.Monto, 2).ToString("#0.00"), "Monto", "M")
                                .WriteEndElement() 'cbc:Amount
                            End If
                            ' BaseAmount is stricter than Amount: a MontoBase of 0 is left out
                            ' entirely rather than written as "0.00".
                            If eFise.MontoBase > 0 Then
                                .WriteStartElement("cbc:BaseAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(eFise.MontoBase, 2).ToString("#0.00"), "MontoBase", "M")
                                .WriteEndElement() 'cbc:BaseAmount
                            End If

                            ' Each filtered FISE entry produces an AllowanceCharge holding at least
                            ' its ChargeIndicator.
                            .WriteEndElement()  'cac:AllowanceCharge
                        Next
                    End With
                End If

            End If

            'Genera Montos adicionales de percepcion
            If comprobante.ComprobanteMontosAdicionalesPercepcion IsNot Nothing Then
                ' noExisterango is the inverse of existeRango above. It starts True and becomes
                ' False only when the filter keeps at least one entry.
                Dim noExisterango As Boolean = True
                Dim montosadicionalesper As New List(Of ENComprobanteMontosAdicionalesPercepcion)
                ' The filter keeps an entry when any one of six fields qualifies. Codigo is tested
                ' here but is not written below. So an entry kept only because of Codigo, with a
                ' negative MontoPercepcion and a CodigoRegimen that fails its check, yields an
                ' AllowanceCharge holding just ChargeIndicator.
                montosadicionalesper = (From ePar In comprobante.ComprobanteMontosAdicionalesPercepcion
                                        Where ePar.BasePercepcion > 0 OrElse
                                        p_ValidaNuloVacio_Cadena(ePar.Codigo) OrElse p_ValidaNuloVacio_Cadena(ePar.CodigoRegimen) _
                                        OrElse ePar.MontoPercepcion > 0 OrElse ePar.MontoTotal > 0 OrElse ePar.TasaAplicada > 0).ToList
                If montosadicionalesper.Count > 0 Then
                    noExisterango = False
                End If
                If noExisterango = False Then
                    With writer
                        ' Like the FISE block, this loop walks the filtered list. Entries that
                        ' meet none of the six conditions produce no element.
                        For Each eMontos As ENComprobanteMontosAdicionalesPercepcion In montosadicionalesper
                            .WriteStartElement("cac:AllowanceCharge")
                            ' Perception entries are always written as charges. The indicator text
                            ' is the literal "true" and does not depend on any field of the entry.
                            p_WriteElementString(writer, "true", "cbc:ChargeIndicator", "ChargeIndicator", "M")  'Indica si es un cargo = true

                            If p_ValidaNuloVacio_Cadena(eMontos.CodigoRegimen) Then

                                .WriteStartElement("cbc:AllowanceChargeReasonCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Cargo/descuento", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "listURI", "listURI", "M")
                                p_WriteValues(writer, eMontos.CodigoRegimen, "CodigoRegimen", "M")
                                .WriteEndElement()  'cbc:AllowanceChargeReasonCode
                            End If

                            ' The multiplier is written only for a positive rate. Whatever text
                            ' GenerarFactor returns for TasaAplicada becomes the element's
                            ' content.
                            If eMontos.TasaAplicada > 0 Then
                                p_WriteElementString(writer, GenerarFactor(eMontos.TasaAplicada), "cbc:MultiplierFactorNumeric", "TasaAplicada", "C")
                            End If

                            ' Child order inside each AllowanceCharge is the order of these
                            ' writes: ChargeIndicator, reason code, MultiplierFactorNumeric,
                            ' Amount, BaseAmount. Moving a block changes the element order in the
                            ' output.
                            If eMontos.MontoPercepcion >= 0 Then
                                .WriteStartElement("cbc:Amount")
                                ' The currencyID here is the literal "PEN", not
                                ' comprobante.Moneda, so both perception amounts carry that code
                                ' whatever the document's currency. A MontoPercepcion of 0 is
                                ' written as "0.00".
                                p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(eMontos.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")
                                .WriteEndElement()  'cbc:Amount
                            End If

                            ' As with FISE, a zero base is left out. A BasePercepcion of 250.4 is
                            ' written as "250.40".
                            If eMontos.BasePercepcion > 0 Then
                                .WriteStartElement("cbc:BaseAmount")
                                p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(eMontos.BasePercepcion, 2).ToString("#0.00"), "BasePercepcion", "M")
                                .WriteEndElement()  'cbc:BaseAmount
                            End If

                            .WriteEndElement()  'cac:AllowanceCharge
                        Next
                    End With
                End If
            End If

            'Campos correspondientes a la informacion en la cabecera del documento
            If comprobante.DescuentoCargoCabecera IsNot Nothing Then
                ' Unlike the two blocks above, header entries are not filtered into a list first.
                ' Each one is tested inside the loop, and an entry that fails the test writes
                ' nothing at all.
                For Each eDesc As ENDescuentoCargoCabecera In comprobante.DescuentoCargoCabecera
                    With writer
                        ' Or, unlike OrElse, evaluates all three checks every time. Each field is
                        ' converted to String with CType before p_ValidaNuloVacio sees it, so a
                        ' Monto of 0 reaches the check as the text "0".
                        If p_ValidaNuloVacio(CType(eDesc.IdComprobante, String)) Or p_ValidaNuloVacio(CType(eDesc.Monto, String)) _
                            Or p_ValidaNuloVacio(CType(eDesc.Indicador, String)) Then
                            .WriteStartElement("cac:AllowanceCharge")
                            .WriteStartElement("cbc:ChargeIndicator")

                            ' Only an Indicador of exactly 1 yields "true". A value of 0, 2 or any
                            ' other number yields "false", so ChargeIndicator is always present
                            ' with one of the two texts.
                            If eDesc.Indicador = 1 Then
                                p_WriteValues(writer, "true", "IndicadorDescuentoCargoCabecera", "M")
                            Else
                                p_WriteValues(writer, "false", "IndicadorDescuentoCargoCabecera", "M")
                            End If
                            .WriteEndElement()  '</cbc:_ChargeIndicator>

                            ' These are the same three catalog attributes used for the FISE and
                            ' perception reason codes. The code is written only when CodigoMotivo
                            ' passes p_ValidaNuloVacio_Cadena.
                            If p_ValidaNuloVacio_Cadena(eDesc.CodigoMotivo) Then
                                .WriteStartElement("cbc:AllowanceChargeReasonCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                p_WriteAtributotString(writer, "Cargo/descuento", "listName", "listName", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "listURI", "listURI", "M")
                                p_WriteValues(writer, eDesc.CodigoMotivo, "PrecioIgv", "M")
                                .WriteEndElement()  '</cbc:_allowancechargereasoncode>
                            End If

                            ' The description goes into AllowanceChargeReason. It sits after the
                            ' reason code and before the multiplier, as required by the order of
                            ' the writes.
                            If p_ValidaNuloVacio_Cadena(eDesc.Descripcion) Then
                                .WriteStartElement("cbc:AllowanceChargeReason")
                                p_WriteValues(writer, eDesc.Descripcion, "MotivoDescuentoCargoCabecera", "C")
                                .WriteEndElement()  '</cbc:_AllowanceChargeReason>
                            End If

                            ' A PorcentajeAplicado of 0 or below leaves out the multiplier. The
                            ' Amount below is written either way.
                            If eDesc.PorcentajeAplicado > 0 Then
                                p_WriteElementString(writer, GenerarFactor(eDesc.PorcentajeAplicado), "cbc:MultiplierFactorNumeric", "PorcentajeAplicado", "C")
                            End If

                            ' Amount is written for every header entry that passes the test,
                            ' including a zero or negative Monto. For example, -3.456 is written
                            ' as "-3.46".
                            .WriteStartElement("cbc:Amount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaDescuentoCargoCabecera", "M")
                            p_WriteValues(writer, Math.Round(eDesc.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoCabecera", "M")
                            .WriteEndElement()  '</cbc:_Amount>

                            ' BaseAmount again requires a positive value, so a MontoBase of 0
                            ' leaves it out.
                            If eDesc.MontoBase > 0 Then
                                .WriteStartElement("cbc:BaseAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(eDesc.MontoBase, 2).ToString("#0.00"), "PrecioIgv", "M")
                                .WriteEndElement()  '</cbc:_BaseAmount>
                            End If

                            .WriteEndElement()  '</cac:_AllowanceCharge>
                        End If
                    End With
                Next
            End If

            ' This call comes after every AllowanceCharge has been closed and before TaxTotal is
            ' opened. Whatever it writes therefore lands between those two groups, and moving the
            ' call would change the element order.
            p_Genera_TipoCambio(writer, comprobante)

            With writer
                ' TaxTotal and its overall TaxAmount are written even when
                ' comprobante.MontosTotales is Nothing. In that case the TaxTotal holds only
                ' TotalImpuesto.
                .WriteStartElement("cac:TaxTotal")
                .WriteStartElement("cbc:TaxAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                ' TotalImpuesto is written as given and is not recomputed from the subtotals
                ' below. Keeping the two consistent is up to whoever fills the comprobante.
                p_WriteValues(writer, Math.Round(comprobante.TotalImpuesto, 2).ToString("#0.00"), "TotalImpuesto", "M")
                '</TaxAmount> (Información Cabecera)

                .WriteEndElement()
                'Campos correspondientes a la informacion en la cabecera del documento

                If Not comprobante.MontosTotales Is Nothing Then
                    ' Subtotals appear in a fixed order: IGV, ISC, OTROS and IVAP from Gravado,
                    ' then Gratuito, Exportacion, Exonerado and Inafecto. The Gravado If closes
                    ' before Gratuito is tested, so a Nothing Gravado skips only the first four.
                    If Not comprobante.MontosTotales.Gravado Is Nothing Then

                        'IGV
                        If Not comprobante.MontosTotales.Gravado.GravadoIGV Is Nothing Then
                            ' Base >= 0 holds for a zero Base, so a GravadoIGV whose three values
                            ' are all 0 still produces a full subtotal: TaxableAmount "0.00",
                            ' TaxAmount "0.00", no Percent, and the 1000 category. Only a negative
                            ' Base and a negative ValorImpuesto together with a Porcentaje at or
                            ' below 0 skip it.
                            If comprobante.MontosTotales.Gravado.GravadoIGV.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoIGV.ValorImpuesto >= 0 _
                                OrElse comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje > 0 Then
                                With writer
                                    .WriteStartElement("cac:TaxSubtotal")
                                    If comprobante.MontosTotales.Gravado.GravadoIGV.Base >= 0 Then
                                        .WriteStartElement("cbc:TaxableAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIGV.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                    End If

                                    ' IGV's TaxAmount is gated by this combined test, not by
                                    ' ValorImpuesto alone. For example, ValorImpuesto -1 with
                                    ' Porcentaje 18 still writes TaxAmount "-1.00", followed by
                                    ' Percent "18.00".
                                    If comprobante.MontosTotales.Gravado.GravadoIGV.ValorImpuesto >= 0 _
                                      OrElse comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje > 0 Then

                                        .WriteStartElement("cbc:TaxAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIGV.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()

                                        ' Porcentaje is rounded and formatted like the amounts, so
                                        ' 18 becomes "18.00" and 12.345 becomes roughly "12.35"
                                        ' depending on the rounding of the stored value.
                                        If comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje > 0 Then
                                            p_WriteElementString(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIGV.Porcentaje, 2).ToString("#0.00"), "cbc:Percent", "Porcentaje", "C")
                                        End If

                                        ' TaxCategory appears only inside the combined test. When
                                        ' that test fails, the IGV subtotal holds just its
                                        ' TaxableAmount.
                                        .WriteStartElement("cac:TaxCategory")
                                        .WriteStartElement("cac:TaxScheme")

                                        .WriteStartElement("cbc:ID")
                                        p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                        p_WriteValues(writer, "1000", "1000", "M")
                                        .WriteEndElement()  '</cbc:_ID>

                                        p_WriteElementString(writer, "IGV", "cbc:Name", "Name", "C")

                                        p_WriteElementString(writer, "VAT", "cbc:TaxTypeCode", "VAT", "C")

                                        .WriteEndElement()  '</cac:_TaxScheme>
                                        .WriteEndElement()  '</cac:_TaxCategory>
                                    End If

                                    .WriteEndElement()  '</cac:_TaxSubtotal>
                                End With
                            End If
                        End If

                        'ISC
                        If Not comprobante.MontosTotales.Gravado.GravadoISC Is Nothing Then
                            ' ISC uses the same entry test as IGV. Unlike IGV, it checks
                            ' ValorImpuesto again on its own before writing TaxAmount.
                            If comprobante.MontosTotales.Gravado.GravadoISC.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto >= 0 _
                                OrElse comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje > 0 Then

                                With writer
                                    .WriteStartElement("cac:TaxSubtotal")
                                    If comprobante.MontosTotales.Gravado.GravadoISC.Base >= 0 Then
                                        .WriteStartElement("cbc:TaxableAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoISC.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                    End If

                                    If comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto >= 0 _
                                      OrElse comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje > 0 Then


                                        ' With ValorImpuesto -1 and Porcentaje 10, ISC gets
                                        ' Percent "10.00" and the 2000 category but no TaxAmount.
                                        ' IGV writes a negative TaxAmount in the same case.
                                        If comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto >= 0 Then
                                            .WriteStartElement("cbc:TaxAmount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoISC.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                            .WriteEndElement()
                                        End If

                                        If comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje > 0 Then
                                            p_WriteElementString(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoISC.Porcentaje, 2).ToString("#0.00"), "cbc:Percent", "Porcentaje", "C")
                                        End If

                                        ' For ISC, the category is written whenever the combined
                                        ' test passes, even when TaxAmount was skipped.
                                        .WriteStartElement("cac:TaxCategory")
                                        .WriteStartElement("cac:TaxScheme")

                                        .WriteStartElement("cbc:ID")
                                        p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                        p_WriteValues(writer, "2000", "2000", "M")


                                        .WriteEndElement()  '</cbc:_ID>

                                        p_WriteElementString(writer, "ISC", "cbc:Name", "ISC", "C")
                                        p_WriteElementString(writer, "EXC", "cbc:TaxTypeCode", "EXC", "C")

                                        .WriteEndElement()  '</cac:_TaxScheme>
                                        .WriteEndElement()  '</cac:_TaxCategory>
                                    End If

                                    .WriteEndElement()  '</cac:_TaxSubtotal>
                                End With
                            End If
                        End If

                        'OTROS
                        If Not comprobante.MontosTotales.Gravado.GravadoOTROS Is Nothing Then
                            ' OTROS reads no percentage. Neither the entry test nor the body uses
                            ' Porcentaje, and no Percent element is written for it.
                            If comprobante.MontosTotales.Gravado.GravadoOTROS.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoOTROS.ValorImpuesto >= 0 Then
                                With writer
                                    .WriteStartElement("cac:TaxSubtotal")
                                    If comprobante.MontosTotales.Gravado.GravadoOTROS.Base >= 0 Then
                                        .WriteStartElement("cbc:TaxableAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoOTROS.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                    End If

                                    ' TaxCategory sits inside this test. A negative ValorImpuesto
                                    ' with Base >= 0 therefore gives a subtotal holding only
                                    ' TaxableAmount.
                                    If comprobante.MontosTotales.Gravado.GravadoOTROS.ValorImpuesto >= 0 Then

                                        .WriteStartElement("cbc:TaxAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoOTROS.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()

                                        .WriteStartElement("cac:TaxCategory")
                                        .WriteStartElement("cac:TaxScheme")

                                        .WriteStartElement("cbc:ID")
                                        p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                        p_WriteValues(writer, "9999", "9999", "M")
                                        .WriteEndElement()  '</cbc:_ID>

                                        p_WriteElementString(writer, "OTROS", "cbc:Name", "OTH", "C")
                                        p_WriteElementString(writer, "OTH", "cbc:TaxTypeCode", "OTR", "C")

                                        .WriteEndElement()  '</cac:_TaxScheme>
                                        .WriteEndElement()  '</cac:_TaxCategory>
                                    End If

                                    .WriteEndElement()  '</cac:_TaxSubtotal>
                                End With
                            End If
                        End If

                        'IVAP
                        If Not comprobante.MontosTotales.Gravado.GravadoIVAP Is Nothing Then
                            ' IVAP follows a third pattern: Percent depends only on Porcentaje,
                            ' while both TaxAmount and TaxCategory need ValorImpuesto >= 0.
                            If comprobante.MontosTotales.Gravado.GravadoIVAP.Base >= 0 OrElse comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0 _
                                OrElse comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje > 0 Then
                                With writer
                                    .WriteStartElement("cac:TaxSubtotal")
                                    If comprobante.MontosTotales.Gravado.GravadoIVAP.Base >= 0 Then
                                        .WriteStartElement("cbc:TaxableAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIVAP.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                    End If

                                    If comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0 _
                                      OrElse comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje > 0 Then

                                        If comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0 Then
                                            .WriteStartElement("cbc:TaxAmount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                            .WriteEndElement()
                                        End If

                                        If comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje > 0 Then
                                            p_WriteElementString(writer, Math.Round(comprobante.MontosTotales.Gravado.GravadoIVAP.Porcentaje, 2).ToString("#0.00"), "cbc:Percent", "Porcentaje", "C")
                                        End If

                                        ' With ValorImpuesto -1 and Porcentaje 4, the IVAP
                                        ' subtotal holds TaxableAmount (when Base >= 0) and
                                        ' Percent "4.00", but no TaxAmount and no category.
                                        If comprobante.MontosTotales.Gravado.GravadoIVAP.ValorImpuesto >= 0 Then
                                            .WriteStartElement("cac:TaxCategory")
                                            .WriteStartElement("cac:TaxScheme")

                                            .WriteStartElement("cbc:ID")
                                            p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                            p_WriteValues(writer, "1016", "1016", "M")
                                            .WriteEndElement()  '</cbc:_ID>

                                            p_WriteElementString(writer, "IVAP", "cbc:Name", "IVAP", "C")
                                            p_WriteElementString(writer, "VAT", "cbc:TaxTypeCode", "VAT", "C")

                                            .WriteEndElement()  '</cac:_TaxScheme>
                                            .WriteEndElement()  '</cac:_TaxCategory>
                                        End If
                                    End If


                                    .WriteEndElement()  '</cac:_TaxSubtotal>
                                End With
                            End If
                        End If

                    End If
                    ' Gratuito is tested independently of Gravado. Only MontosTotales itself has
                    ' to be set.
                    If Not comprobante.MontosTotales.Gratuito Is Nothing Then

                        'IMPUESTO
                        If Not comprobante.MontosTotales.Gratuito.GratuitoImpuesto Is Nothing Then

                            ' Gratuito reads no percentage either. Its TaxAmount and the 9996
                            ' category both depend on ValorImpuesto >= 0, so a negative value
                            ' leaves only TaxableAmount.
                            If (comprobante.MontosTotales.Gratuito.GratuitoImpuesto.Base >= 0 OrElse comprobante.MontosTotales.Gratuito.GratuitoImpuesto.ValorImpuesto >= 0) Then
                                With writer
                                    .WriteStartElement("cac:TaxSubtotal")
                                    If comprobante.MontosTotales.Gratuito.GratuitoImpuesto.Base >= 0 Then
                                        .WriteStartElement("cbc:TaxableAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gratuito.GratuitoImpuesto.Base, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                    End If

                                    If comprobante.MontosTotales.Gratuito.GratuitoImpuesto.ValorImpuesto >= 0 Then
                                        .WriteStartElement("cbc:TaxAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gratuito.GratuitoImpuesto.ValorImpuesto, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                        .WriteEndElement()
                                        .WriteStartElement("cac:TaxCategory")

                                        .WriteStartElement("cac:TaxScheme")
                                        .WriteStartElement("cbc:ID")
                                        p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                        p_WriteValues(writer, "9996", "9996", "M")

                                        .WriteEndElement()  '</cbc:_ID>

                                        p_WriteElementString(writer, "GRA", "cbc:Name", "GRA", "C")
                                        p_WriteElementString(writer, "FRE", "cbc:TaxTypeCode", "FRE", "C")

                                        .WriteEndElement()  '</cac:_TaxScheme>
                                        .WriteEndElement()  '</cac:_TaxCategory>
                                    End If

                                    .WriteEndElement()  '</cac:_TaxSubtotal>
                                End With
                            End If
                        End If
                    End If
                    ' Exportacion, Exonerado and Inafecto share one shape. A single Total >= 0
                    ' test writes TaxableAmount from Total and a TaxAmount fixed at "0.00", then a
                    ' category with its own code.
                    If Not comprobante.MontosTotales.Exportacion Is Nothing Then
                        If comprobante.MontosTotales.Exportacion.Total >= 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                .WriteStartElement("cbc:TaxableAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Exportacion.Total, 2).ToString("#0.00"), "Total", "M")
                                .WriteEndElement()

                                ' This repeats the outer test, so inside this block it always
                                ' holds. The TaxAmount and the category are therefore written
                                ' whenever the TaxableAmount is.
                                If comprobante.MontosTotales.Exportacion.Total >= 0 Then
                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    ' The tax amount is the literal "0.00" and is not taken from
                                    ' any field of Exportacion.
                                    p_WriteValues(writer, "0.00", "ValorImpuesto", "M")
                                    .WriteEndElement()  'TaxAmount

                                    .WriteStartElement("cac:TaxCategory")
                                    .WriteStartElement("cac:TaxScheme")

                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, "9995", "9995", "M")

                                    .WriteEndElement()

                                    p_WriteElementString(writer, "EXP", "cbc:Name", "EXO", "C")
                                    p_WriteElementString(writer, "FRE", "cbc:TaxTypeCode", "VAT", "C")

                                    .WriteEndElement()  '</cac:_TaxScheme>
                                    .WriteEndElement()  '</cac:_TaxCategory>
                                End If

                                .WriteEndElement()  '</cac:_TaxSubtotal>
                            End With
                        End If
                    End If
                    ' A Total of 0 still produces a full Exonerado subtotal with TaxableAmount
                    ' "0.00". Only a negative Total or a Nothing Exonerado leaves it out.
                    If Not comprobante.MontosTotales.Exonerado Is Nothing Then
                        If comprobante.MontosTotales.Exonerado.Total >= 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                .WriteStartElement("cbc:TaxableAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Exonerado.Total, 2).ToString("#0.00"), "Total", "M")
                                .WriteEndElement()

                                If comprobante.MontosTotales.Exonerado.Total >= 0 Then
                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, "0.00", "ValorImpuesto", "M")
                                    .WriteEndElement()

                                    .WriteStartElement("cac:TaxCategory")

                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, "9997", "9997", "M")
                                    .WriteEndElement()  '</cbc:_ID>

                                    p_WriteElementString(writer, "EXO", "cbc:Name", "EXO", "C")
                                    p_WriteElementString(writer, "VAT", "cbc:TaxTypeCode", "VAT", "C")

                                    .WriteEndElement()  '</cac:_TaxScheme>
                                    .WriteEndElement()  '</cac:_TaxCategory>
                                End If

                                .WriteEndElement()  '</cac:_TaxSubtotal>
                            End With
                        End If
                    End If
                    ' For Inafecto, a negative Total leaves out the whole subtotal. No case here
                    ' writes its TaxableAmount without also writing TaxAmount and the 9998
                    ' category.
                    If Not comprobante.MontosTotales.Inafecto Is Nothing Then
                        If comprobante.MontosTotales.Inafecto.Total >= 0 Then
                            With writer
                                .WriteStartElement("cac:TaxSubtotal")
                                .WriteStartElement("cbc:TaxableAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Inafecto.Total, 2).ToString("#0.00"), "ValorImpuesto", "M")
                                .WriteEndElement()
                                If comprobante.MontosTotales.Inafecto.Total >= 0 Then
                                    .WriteStartElement("cbc:TaxAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, "0.00", "ValorImpuesto", "M")
                                    .WriteEndElement()  '</TaxAmount>
                                    .WriteStartElement("cac:TaxCategory")

                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, "9998", "9998", "M")

                                    .WriteEndElement()  '</cbc:_ID>

                                    p_WriteElementString(writer, "INA", "cbc:Name", "INA", "C")
                                    p_WriteElementString(writer, "FRE", "cbc:TaxTypeCode", "FRE", "C")


                                    .WriteEndElement()  '</cac:_TaxScheme>
                                    .WriteEndElement()  '</cac:_TaxCategory>
                                End If


                                .WriteEndElement()  '</cac:_TaxSubtotal>
                            End With
                        End If
                    End If


                End If
                ' Each TaxSubtotal above is opened and closed inside its own branch. This End call
                ' therefore always matches the TaxTotal start, whichever subtotals were written.
                .WriteEndElement() '</cac:_TaxTotal>


            End With

        Catch ex As Exception
            ' The new text is "|Proc;" plus the procedure name plus " Motivo;" plus the original
            ' message, for example "|Proc;p_Genera_ImpuestoGlobales Motivo;" followed by that
            ' message. The original exception is not attached as InnerException, so its type and
            ' stack trace do not reach the caller.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

End Class

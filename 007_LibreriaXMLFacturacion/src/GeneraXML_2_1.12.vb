' Writes parts of a UBL invoice into a shared XmlTextWriter: a tax-total block with one subtotal
' per complete tax line, and several ext:UBLExtension blocks in the evdaria namespace. Those
' blocks carry per-line selling details, rounding amounts, a network value, grid lines and a
' copy-recipient mail. Each method reads an ENComprobante or its tax list and writes only when its
' data is present. It closes every element it opens, so the writer ends at the depth it started.
' Each method first stores its name in _strGrupo and rethrows any failure as "|Proc;<method>
' Motivo;<message>".
Imports System.Xml
Imports CYDEBEX.Utilitario
Imports ProyPruebaFirma_v1.Firma
Imports Libreria.XML.Utility
Imports System.Security.Cryptography.X509Certificates
Imports Libreria.RespuestaCDR.SOAP
Imports Libreria.XML.Facturacion.Retencion_2_0

Partial Public Class GeneraXML_2_1

#Region " Variables Globales "

#End Region

#Region " Funciones y Procedimientos Privados "

#Region " Funciones y Procedimientos Compartidas"

#Region " GeneraXML Ubl  "

#Region " Transacciones"

#Region "Nota de Credito"

    ''' <summary>
    ''' Emits one cac:TaxTotal whose cbc:TaxAmount is ImpuestoTotal, followed by a cac:TaxSubtotal
    ''' for each tax line complete enough to describe. Incomplete lines are dropped without error,
    ''' so the subtotals need not add up to the written total.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As XmlTextWriter, ByVal listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos), _
                                            ByVal comprobante As ENComprobante, ByVal ImpuestoTotal As Double)

        ' The shared field names the running method for the error text built in the Catch; every
        ' method here overwrites it on entry.
        _strGrupo = "p_Genera_ImpuestoDetalles"

        Try
            Dim tieneAfectacionIgv As Boolean
            Dim tieneCodigoUN As Boolean
            Dim tieneDesTributo As Boolean
            Dim tieneCodigoTributo As Boolean
            Dim tieneImporteTributo As Boolean

            ' A Nothing list writes nothing. An empty list still writes cac:TaxTotal, holding only
            ' its cbc:TaxAmount.
            If listaDetalleImpuestos IsNot Nothing Then
                With writer
                    .WriteStartElement("cac:TaxTotal")
                    .WriteStartElement("cbc:TaxAmount")
                    ' The currencyID attribute must be written before p_WriteValues adds the
                    ' element's text, because XmlTextWriter accepts attributes only before
                    ' content.
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' Rounded to two places and always shown with two decimals: 18.456 becomes
                    ' "18.46" and 5 becomes "5.00".
                    p_WriteValues(writer, Math.Round(ImpuestoTotal, 2).ToString("#0.00"), "Importe", "C")
                    .WriteEndElement()

                    For Each Titem In listaDetalleImpuestos
                        Dim item As ENComprobanteDetalleImpuestos = CType(Titem, ENComprobanteDetalleImpuestos)

                        ' Presence flags are computed per item. The last is reused below to decide
                        ' both whether a subtotal is written and which of its children appear.
                        tieneImporteTributo = p_ValidaNuloVacio(item.ImporteTributo)
                        tieneAfectacionIgv = p_ValidaNuloVacio(item.AfectacionIGV)
                        tieneCodigoTributo = p_ValidaNuloVacio(item.CodigoTributo)
                        tieneDesTributo = p_ValidaNuloVacio(item.DesTributo)
                        tieneCodigoUN = p_ValidaNuloVacio(item.CodigoUN)
                        p_ValidaMontos(item.ImporteTributo)

                        Dim tieneSistemaISC = p_ValidaNuloVacio(item.SistemaISC)

                        ' A subtotal needs an amount, a tax code, a description, a UN code, and
                        ' either an IGV affectation or an ISC system. For example, a line with
                        ' every field except CodigoUN is skipped entirely.
                        If tieneImporteTributo And (tieneAfectacionIgv Or tieneSistemaISC) And tieneCodigoTributo _
                        And tieneDesTributo And tieneCodigoUN Then
                            ' Child order is fixed: TaxableAmount (MontoBase), TaxAmount, an
                            ' optional Percent, then TaxCategory.
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(item.MontoBase, 2).ToString("#0.00"), "MontoBase", "M")
                            .WriteEndElement()

                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(item.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()

                            ' ImpuestoPorcentual is written only when p_ValidaMontos accepts it,
                            ' so the subtotal may carry no cbc:Percent.
                            If p_ValidaMontos(item.ImpuestoPorcentual) = True Then p_WriteElementString(writer, item.ImpuestoPorcentual, "cbc:Percent", "ImpuestoPorcentual", "C")

                            If (tieneAfectacionIgv Or tieneSistemaISC) And tieneCodigoTributo And tieneDesTributo And tieneCodigoUN Then
                                .WriteStartElement("cac:TaxCategory")

                                ' A rate of zero is still written as cbc:Percent inside
                                ' TaxCategory; only a negative TasaAplicada omits it.
                                If item.TasaAplicada >= 0 Then
                                    p_WriteElementString(writer, item.TasaAplicada, "cbc:Percent", "Name", "C")
                                End If

                                ' The ISC system code goes in cbc:TierRange and appears only for
                                ' lines that have one.
                                If p_ValidaNuloVacio_Cadena(item.SistemaISC) Then p_WriteElementString(writer, item.SistemaISC, "cbc:TierRange", "SistemaISC", "M")

                                ' The IGV affectation code is tagged as a SUNAT catalog 07 value
                                ' through the listAgencyName, listName and listURI attributes.
                                If p_ValidaNuloVacio_Cadena(item.AfectacionIGV) Then
                                    .WriteStartElement("cbc:TaxExemptionReasonCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Afectacion del IGV", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo07", "listURI", "listURI", "M")
                                    p_WriteValues(writer, item.AfectacionIGV, "AfectacionIGV", "M")
                                    .WriteEndElement()
                                End If

                                ' The tax code is written as cbc:ID tagged with SUNAT catalog 05,
                                ' followed by its description and UN type code.
                                If tieneCodigoTributo And tieneDesTributo And tieneCodigoUN Then
                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, item.CodigoTributo, "CodigoTributo", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, item.DesTributo, "cbc:Name", "Descripcion", "M")
                                    p_WriteElementString(writer, item.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                    ' Closes cac:TaxScheme.
                                    .WriteEndElement()
                                End If
                                ' Closes cac:TaxCategory.
                                .WriteEndElement()
                            End If
                            ' Closes cac:TaxSubtotal; this pairs with the start element opened
                            ' only when the item passed the gate.
                            .WriteEndElement()
                        End If

                    Next
                    ' Closes cac:TaxTotal after all items.
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            ' Only the original message is carried into the new exception, prefixed with the
            ' method name.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

#Region " Boletas"

    ''' <summary>
    ''' Builds the evdaria:Additionalsellingprice extension in two passes. The first decides whether
    ''' any detail line has extra data worth sending. The second writes one evdaria:Detail per line.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_PrecioVentaItem"

        ' procesaFactura is used only for f_transformar_decimales. It is created before the Try, so a
        ' failure while building it escapes without the "|Proc;" wrapping.
        Dim procesaFactura As New ProcesaFactura
        Dim SwGeneraAdiciona As Boolean

        Try
            SwGeneraAdiciona = False

            With writer

                ' A Nothing or empty detail list writes nothing.
                If comprobante.ComprobanteDetalle IsNot Nothing AndAlso _
                                    comprobante.ComprobanteDetalle.Count > 0 Then
                    'Barremos la lista de posibles dates a enviar
                    For Each Titem In comprobante.ComprobanteDetalle
                        Dim item As ENComprobanteDetalle = CType(Titem, ENComprobanteDetalle)
                        'Si cumple una condicion se establece el check para que se genere la cabecera
                        If p_ValidaNuloVacio_Cadena(item.GlosaLibreDescripcion) OrElse p_ValidaNuloVacio_Cadena(item.Sku) OrElse _
                        item.PrecioVentaItem > 0 OrElse item.PesoNeto > 0 OrElse item.ImporteBrutoItem > 0 OrElse _
                        p_ValidaNuloVacio_Cadena(item.NumeroDeterminado) OrElse p_ValidaNuloVacio_Cadena(item.OrdenFabricacion) OrElse _
                        p_ValidaNuloVacio_Cadena(item.NumReferencia) OrElse p_ValidaNuloVacio_Cadena(item.OrdenCompraCliente) OrElse _
                        p_ValidaNuloVacio_Cadena(item.Color) OrElse p_ValidaNuloVacio_Cadena(item.Estilo) OrElse _
                        p_ValidaNuloVacio_Cadena(item.OrdenProduccion) OrElse p_ValidaNuloVacio_Cadena(item.GuiaRemision) OrElse _
                        p_ValidaNuloVacio_Cadena(item.CodigoAlmacenItem) OrElse p_ValidaNuloVacio_Cadena(item.BultoUnidad) OrElse _
                        item.Bulto > 0 OrElse p_ValidaNuloVacio_Cadena(item.Lote) OrElse item.BaseComision > 0 OrElse _
                        item.Costo > 0 OrElse item.Comision > 0 OrElse p_ValidaNuloVacio_Cadena(item.Poliza) Or p_ValidaNuloVacio_Cadena(item.OrigenDestino) OrElse _
                        p_ValidaNuloVacio_Cadena(item.UnidadMedidaEmisor) OrElse item.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" OrElse _
                        item.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            ' The three wrapper elements are opened once, here, and closed
                            ' together after the second loop.
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:Additionalsellingprice")
                            SwGeneraAdiciona = True
                            ' One qualifying line is enough, so scanning stops at the first.
                            Exit For
                        End If
                    Next
                    If SwGeneraAdiciona Then
                        ' Every line gets a Detail, including lines that triggered nothing; such a
                        ' line carries only its evdaria:Item.
                        For Each Titem In comprobante.ComprobanteDetalle
                            Dim item As ENComprobanteDetalle = CType(Titem, ENComprobanteDetalle)

                            .WriteStartElement("evdaria:Detail")
                            p_WriteElementString(writer, item.Item, "evdaria:Item", "Item", "C")

                            ' Numeric extras are written only when positive; zero or negative
                            ' values are omitted.
                            If item.BaseComision > 0 Then
                                p_WriteElementString(writer, item.BaseComision, "evdaria:BasedCommission", "BaseComision", "C")

                            End If
                            If item.Costo > 0 Then
                                p_WriteElementString(writer, item.Costo, "evdaria:Cost", "Costo", "C")

                            End If
                            If item.Comision > 0 Then
                                p_WriteElementString(writer, item.Comision, "evdaria:Commission", "Comision", "C")

                            End If

                            ' Price and package count pass through f_transformar_decimales, while
                            ' the other numeric fields are written as they are.
                            If item.PrecioVentaItem > 0 Then
                                .WriteStartElement("evdaria:PriceAmountItem")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                p_WriteValues(writer, procesaFactura.f_transformar_decimales(item.PrecioVentaItem), "Monto", "C")
                                .WriteEndElement()
                            End If

                            ' The package count is written even when it is zero, but only when a
                            ' BultoUnidad is present to fill the UnitCode attribute.
                            If item.Bulto >= 0 Then
                                If p_ValidaNuloVacio_Cadena(item.BultoUnidad) Then
                                    .WriteStartElement("evdaria:packages")
                                    p_WriteAtributotString(writer, item.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                    p_WriteValues(writer, procesaFactura.f_transformar_decimales(item.Bulto), "Bulto", "M")
                                    .WriteEndElement()
                                End If

                            End If

                            If item.PesoNeto > 0 Then
                                p_WriteElementString(writer, item.PesoNeto, "evdaria:NetWT", "PesoNeto", "C")

                            End If
                            If item.ImporteBrutoItem > 0 Then
                                p_WriteElementString(writer, item.ImporteBrutoItem, "evdaria:GrossAmountItem", "ImporteBrutoItem", "C")

                            End If

                            ' Each optional text field is written only when
                            ' p_ValidaNuloVacio_Cadena accepts it, and always in this fixed order.
                            If p_ValidaNuloVacio_Cadena(item.NumeroDeterminado) Then
                                p_WriteElementStringNulo(writer, item.NumeroDeterminado, "evdaria:SetNumber", "NumeroDeterminado", "C")

                            End If
                            If p_ValidaNuloVacio_Cadena(item.OrdenFabricacion) Then
                                p_WriteElementStringNulo(writer, item.OrdenFabricacion, "evdaria:ManufacturingOrder", "OrdenFabricacion", "C")

                            End If
                            If p_ValidaNuloVacio_Cadena(item.NumReferencia) Then
                                p_WriteElementStringNulo(writer, item.NumReferencia, "evdaria:ReferenceNumber", "NumReferencia", "C")

                            End If
                            If p_ValidaNuloVacio_Cadena(item.OrdenCompraCliente) Then
                                p_WriteElementStringNulo(writer, item.OrdenCompraCliente, "evdaria:CustomerPurchaseOrder", "OrdenCompraCliente", "C")

                            End If

                            If p_ValidaNuloVacio_Cadena(item.Lote) Then
                                p_WriteElementStringNulo(writer, item.Lote, "evdaria:Lote", "Lote", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.CodigoAlmacenItem) Then
                                p_WriteElementStringNulo(writer, item.CodigoAlmacenItem, "evdaria:StockCode", "CodigoAlmacenItem", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.Color) Then
                                p_WriteElementStringNulo(writer, item.Color, "evdaria:Color", "Color", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.Estilo) Then
                                p_WriteElementStringNulo(writer, item.Estilo, "evdaria:Style", "Estilo", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.OrdenProduccion) Then
                                p_WriteElementStringNulo(writer, item.OrdenProduccion, "evdaria:ProductionOrder", "OrdenProduccion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.GuiaRemision) Then
                                p_WriteElementStringNulo(writer, item.GuiaRemision, "evdaria:Guide", "GuiaRemision", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(item.Poliza) Then
                                p_WriteElementStringNulo(writer, item.Poliza, "evdaria:Policy", "Poliza", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.OrigenDestino) Then
                                p_WriteElementStringNulo(writer, item.OrigenDestino, "evdaria:OriginDestiny", "OrigenDestino", "C")
                            End If

                            ' Dates are written as yyyy-MM-dd text; the default DateTime is
                            ' skipped, using the same test as the trigger above.
                            If item.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                p_WriteElementString(writer, item.Fecha.ToString("yyyy-MM-dd"), "evdaria:Date", "Fecha", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.UnidadMedidaEmisor) Then
                                p_WriteElementStringNulo(writer, item.UnidadMedidaEmisor, "evdaria:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                            End If

                            If item.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                p_WriteElementString(writer, item.FechaCaducidad.ToString("yyyy-MM-dd"), "evdaria:Expirydate", "FechaCaducidad", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(item.Sku) Then
                                p_WriteElementStringNulo(writer, item.Sku, "evdaria:Sku", "Sku", "C")
                            End If

                            ' The free description is wrapped in CDATA, so markup characters in it
                            ' need no escaping.
                            If p_ValidaNuloVacio_Cadena(item.GlosaLibreDescripcion) Then
                                .WriteStartElement("evdaria:GlosaLibreDescripcion")
                                p_WriteCData(writer, item.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                .WriteEndElement()
                            End If
                            ' Closes this line's evdaria:Detail.
                            .WriteEndElement()
                        Next

                        ' These three closes pair with the three start elements written in the
                        ' first pass.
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
    ''' Writes an evdaria:AdditionalRound extension using the same two-pass pattern, keyed on
    ''' TotalAPagar. For example, a list with totals 0 and 12.5 yields one block with a single
    ''' evdaria:round.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_redondeo"

        Dim SwGeneraAdiciona As Boolean

        Try
            SwGeneraAdiciona = False

            With writer

                ' A Nothing or empty rounding list writes nothing.
                If comprobante.redondeo IsNot Nothing AndAlso _
                                    comprobante.redondeo.Count > 0 Then
                    'Barremos la lista de posibles dates a enviar
                    For Each Titem In comprobante.redondeo
                        Dim item As ENRedondeo = CType(Titem, ENRedondeo)
                        ' If no entry has a positive total, the wrapper is never opened and
                        ' nothing is written.
                        If item.TotalAPagar > 0 Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:AdditionalRound")
                            SwGeneraAdiciona = True
                            Exit For
                        End If
                    Next
                    If SwGeneraAdiciona Then
                        For Each Titem In comprobante.redondeo
                            Dim item As ENRedondeo = CType(Titem, ENRedondeo)

                            ' Unlike the detail block, entries with a zero or negative total are
                            ' skipped in the second pass as well.
                            If item.TotalAPagar > 0 Then
                                .WriteStartElement("evdaria:round")
                                p_WriteElementString(writer, item.TotalAPagar, "evdaria:PayableAmount", "TotalAPagar", "C")
                                .WriteEndElement()
                            End If

                        Next
                        ' These three closes pair with the wrappers opened in the first loop.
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

#End Region

#Region " Compartidos 2.0"

    ''' <summary>
    ''' Writes a single Network value inside four nested evdaria extension elements.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_EVDARIA"

        Try
            ' Network must be non-Nothing and render to non-empty text; otherwise the whole
            ' extension is omitted.
            If comprobante.Network IsNot Nothing AndAlso comprobante.Network.ToString() <> "" Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationEVDARIA")
                    .WriteStartElement("evdaria:EVDARIACustomer")
                    p_WriteElementString(writer, comprobante.Network, "evdaria:Network", "Network", "C")
                    ' The four closes unwind EVDARIACustomer, AdditionalInformationEVDARIA,
                    ' ExtensionContent and UBLExtension, in that order.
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

    ''' <summary>
    ''' Writes the grid lines as evdaria:Linea pairs of description and value inside an
    ''' AdditionalInformationGrilla extension.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_GrillaComprobante"

        Try
            ' Valida si hay datos grillas para enviar el tag 
            If comprobante.ComprobanteGrilla IsNot Nothing AndAlso _
                    comprobante.ComprobanteGrilla.Count > 0 Then

                ' The wrapper is opened whenever the list has entries. If no entry qualifies, an
                ' empty AdditionalInformationGrilla is still written.
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationGrilla")

                    For x = 0 To comprobante.ComprobanteGrilla.Count - 1
                        ' A line is kept when either field is present, and then both elements are
                        ' written, even if one of them is empty.
                        If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(x).Descripcion) Or _
                        p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(x).valor) Then
                            .WriteStartElement("evdaria:Linea")
                            p_WriteElementString(writer, comprobante.ComprobanteGrilla(x).Descripcion, "evdaria:Description", "Descripcion", "C")
                            p_WriteElementString(writer, comprobante.ComprobanteGrilla(x).valor, "evdaria:Value", "valor", "C")
                            .WriteEndElement()
                        End If
                    Next

                    ' These three closes pair with the wrapper opened before the loop.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the third-party copy mail into an AdditionalInformationCustomer extension; nothing is
    ''' written when CorreoJsonTercero is absent.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_ReceptorOpcionales"
        Try
            'correo de tercero 
            If p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationCustomer")
                    .WriteStartElement("evdaria:MailCopy")
                    .WriteStartElement("evdaria:CopyRecipient")
                    ' The value is written as CDATA, so its content is emitted as it stands.
                    p_WriteCData(writer, comprobante.CorreoJsonTercero, "CorreoJsonTercero", "C")
                    ' The five closes unwind CopyRecipient, MailCopy,
                    ' AdditionalInformationCustomer, ExtensionContent and UBLExtension, in that
                    ' order.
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

#End Region


#End Region


#End Region

#End Region

End Class

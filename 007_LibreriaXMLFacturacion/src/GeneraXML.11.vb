' These methods each write one optional ext:UBLExtension block into an XML document that an
' XmlTextWriter is building, taking the data from one part of an ENComprobante. The blocks cover
' per-line extra selling data, rounding entries, an EVDARIA network value, a description/value
' grid and a copy-recipient mail value. Each method first checks whether it has anything to write,
' so missing data emits no wrapper. Each closes exactly the elements it opened, leaving the writer
' at the depth it had on entry. All of them set the shared field _strGrupo at entry and use it to
' tag any exception they rethrow as "|Proc;<method> Motivo;<message>".
Imports System.Xml
Imports ProyPruebaFirma_v1_2.FirmaXML
Imports System.Math
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security

Partial Public Class GeneraXML

    ''' <summary>
    ''' Makes two passes over the detail lines. The first only decides whether any line has at least
    ''' one populated field, and if so opens the three wrapper elements once. The second writes a
    ''' sac:Detail for every line, including lines that have nothing optional to write.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Set before any writing so that a failure anywhere below is reported under this method's
        ' name in the rethrown message.
        _strGrupo = "p_Genera_PrecioVentaItem"
        ' Used only to format the selling price and the package count through
        ' f_transformar_decimales; the other amounts are passed to the write helpers unformatted.
        Dim procesaFactura As New ProcesaFactura
        Try

            ' Records whether the wrappers were opened; it gates both the second pass and the
            ' three closing calls, keeping opens and closes paired.
            Dim banderaImprime As Boolean = False

            With writer
                'Agrupador Aditional sellingprice
                If comprobante.ComprobanteDetalle IsNot Nothing Then
                    If comprobante.ComprobanteDetalle.Count > 0 Then
                        ' The test passes as soon as one field is present: a string that
                        ' p_ValidaNuloVacio_Cadena accepts, a number above zero, or a date other
                        ' than the default 0001-01-01. For example, a line whose only value is
                        ' Color passes, and so does a line with BultoUnidad alone, even though the
                        ' second pass writes packages only when Bulto is above zero.
                        For Each oDato As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                            'evalua si uno cumple, similar al for pero sin los recorridos completos
                            If ((p_ValidaNuloVacio_Cadena(oDato.GlosaLibreDescripcion) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.Sku) OrElse
                                oDato.PrecioVentaItem > 0 OrElse
                                oDato.PesoNeto > 0 OrElse
                                oDato.ImporteBrutoItem > 0 OrElse
                                p_ValidaNuloVacio_Cadena(oDato.NumeroDeterminado) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.OrdenFabricacion) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.NumReferencia) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.OrdenCompraCliente) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.Color) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.Estilo) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.OrdenProduccion) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.GuiaRemision) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.CodigoAlmacenItem) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.BultoUnidad) OrElse
                                oDato.Bulto > 0 OrElse
                                p_ValidaNuloVacio_Cadena(oDato.Lote) OrElse
                                oDato.BaseComision > 0 OrElse
                                oDato.Costo > 0 OrElse
                                oDato.Comision > 0) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.Poliza)) Or
                                p_ValidaNuloVacio_Cadena(oDato.OrigenDestino) OrElse
                                p_ValidaNuloVacio_Cadena(oDato.UnidadMedidaEmisor) OrElse
                                oDato.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" OrElse
                                oDato.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then

                                ' Opened at most once, on the first qualifying line; Exit For
                                ' stops the scan there. These three opens are matched by the three
                                ' WriteEndElement calls after the second loop.
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:Additionalsellingprice")
                                banderaImprime = True
                                Exit For
                            End If
                        Next

                        If banderaImprime Then
                            ' Iterates over all lines again rather than only the qualifying ones,
                            ' so every detail line gets its own sac:Detail in list order.
                            For Each ordId As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                                .WriteStartElement("sac:Detail")

                                ' Item is written unconditionally, so even a line with no optional
                                ' data produces a Detail containing cbc:Item.
                                p_WriteElementString(writer, ordId.Item, "cbc:Item", "Item", "C")

                                'mayor a 0 agregar
                                If ordId.BaseComision > 0 Then
                                    p_WriteElementString(writer, ordId.BaseComision, "cbc:BasedCommission", "BaseComision", "C")
                                End If

                                If ordId.Costo > 0 Then
                                    p_WriteElementString(writer, ordId.Costo, "cbc:Cost", "Costo", "C")
                                End If

                                If ordId.Comision > 0 Then
                                    p_WriteElementString(writer, ordId.Comision, "cbc:Commission", "Comision", "C")
                                End If

                                If ordId.PrecioVentaItem > 0 Then
                                    ' The price carries a currencyID attribute taken from the
                                    ' document-level Moneda, so all detail prices share one
                                    ' currency. The value is formatted by f_transformar_decimales
                                    ' before it is written.
                                    .WriteStartElement("cbc:PriceAmountItem")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                    p_WriteValues(writer, procesaFactura.f_transformar_decimales(ordId.PrecioVentaItem), "Monto", "C")
                                    .WriteEndElement()
                                End If

                                ' Packages are written only for a positive Bulto. With a unit
                                ' code, the code goes into a UnitCode attribute and the count into
                                ' the element text. Without one, a plain cbc:packages element is
                                ' written.
                                If ordId.Bulto > 0 Then
                                    If p_ValidaNuloVacio_Cadena(ordId.BultoUnidad) Then

                                        .WriteStartElement("cbc:packages")
                                        ' This attribute and the value below are the only calls in
                                        ' this method that pass "M" instead of "C" to the write
                                        ' helpers.
                                        p_WriteAtributotString(writer, ordId.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                        p_WriteValues(writer, procesaFactura.f_transformar_decimales(ordId.Bulto), "Bulto", "M")
                                        .WriteEndElement()

                                    Else

                                        p_WriteElementString(writer, procesaFactura.f_transformar_decimales(ordId.Bulto), "cbc:packages", "Bulto", "C")

                                    End If

                                End If

                                ' Net weight and gross amount follow the same positive-only rule
                                ' as the commission fields and go through p_WriteElementString
                                ' unformatted.
                                If ordId.PesoNeto > 0 Then
                                    p_WriteElementString(writer, ordId.PesoNeto, "cbc:NetWT", "PesoNeto", "C")
                                End If

                                If ordId.ImporteBrutoItem > 0 Then
                                    p_WriteElementString(writer, ordId.ImporteBrutoItem, "cbc:GrossAmountItem", "ImporteBrutoItem", "C")
                                End If

                                ' The text fields from here on use p_WriteElementStringNulo. Each
                                ' is guarded by the same p_ValidaNuloVacio_Cadena check used in
                                ' the first pass, so only values that check accepts reach the
                                ' output.
                                If p_ValidaNuloVacio_Cadena(ordId.NumeroDeterminado) Then
                                    p_WriteElementStringNulo(writer, ordId.NumeroDeterminado, "cbc:SetNumber", "NumeroDeterminado", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(ordId.OrdenFabricacion) Then
                                    p_WriteElementStringNulo(writer, ordId.OrdenFabricacion, "cbc:ManufacturingOrder", "OrdenFabricacion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.NumReferencia) Then
                                    p_WriteElementStringNulo(writer, ordId.NumReferencia, "cbc:ReferenceNumber", "NumReferencia", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.OrdenCompraCliente) Then
                                    p_WriteElementStringNulo(writer, ordId.OrdenCompraCliente, "cbc:CustomerPurchaseOrder", "OrdenCompraCliente", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.Lote) Then
                                    p_WriteElementStringNulo(writer, ordId.Lote, "cbc:Lote", "Lote", "C")
                                End If


                                If p_ValidaNuloVacio_Cadena(ordId.CodigoAlmacenItem) Then
                                    p_WriteElementStringNulo(writer, ordId.CodigoAlmacenItem, "cbc:StockCode", "CodigoAlmacenItem", "C")
                                End If


                                If p_ValidaNuloVacio_Cadena(ordId.Color) Then
                                    p_WriteElementStringNulo(writer, ordId.Color, "cbc:Color", "Color", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.Estilo) Then
                                    p_WriteElementStringNulo(writer, ordId.Estilo, "cbc:Style", "Estilo", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.OrdenProduccion) Then
                                    p_WriteElementStringNulo(writer, ordId.OrdenProduccion, "cbc:ProductionOrder", "OrdenProduccion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.GuiaRemision) Then
                                    p_WriteElementStringNulo(writer, ordId.GuiaRemision, "cbc:Guide", "GuiaRemision", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.Poliza) Then
                                    p_WriteElementStringNulo(writer, ordId.Poliza, "cbc:Policy", "Poliza", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.OrigenDestino) Then
                                    p_WriteElementStringNulo(writer, ordId.OrigenDestino, "cbc:OriginDestiny", "OrigenDestino", "C")
                                End If

                                ' A DateTime that was never set holds 0001-01-01, so comparing the
                                ' formatted text against that string treats an unset date as
                                ' absent. A set date is written as yyyy-MM-dd text.
                                If ordId.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                    p_WriteElementString(writer, ordId.Fecha.ToString("yyyy-MM-dd"), "cbc:Date", "Fecha", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.UnidadMedidaEmisor) Then
                                    p_WriteElementStringNulo(writer, ordId.UnidadMedidaEmisor, "cbc:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                                End If

                                ' The expiry date follows the same default-date rule and text
                                ' format as cbc:Date above.
                                If ordId.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                    p_WriteElementString(writer, ordId.FechaCaducidad.ToString("yyyy-MM-dd"), "cbc:Expirydate", "FechaCaducidad", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(ordId.Sku) Then
                                    p_WriteElementStringNulo(writer, ordId.Sku, "cbc:Sku", "Sku", "C")
                                End If

                                ' The free description goes into a CDATA section inside its
                                ' element, so characters such as < and & in the text need no
                                ' escaping.
                                If p_ValidaNuloVacio_Cadena(ordId.GlosaLibreDescripcion) Then
                                    .WriteStartElement("cbc:GlosaLibreDescripcion")
                                    p_WriteCData(writer, ordId.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                    .WriteEndElement()
                                End If

                                ' Closes sac:Detail; every field above is opened and closed inside
                                ' it, so each Detail stays self-contained.
                                .WriteEndElement() 'fin del detail
                            Next
                            ' Closes sac:Additionalsellingprice, then ext:ExtensionContent, then
                            ' ext:UBLExtension, in reverse order of the opens in the first pass.
                            .WriteEndElement()  'fin primer grupo
                            .WriteEndElement()
                            .WriteEndElement()
                        End If


                    End If
                End If
            End With

        Catch ex As Exception
            ' Only the inner exception's message is carried into the new exception, prefixed with
            ' the method tag; its type and stack trace are not kept.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same two-pass pattern as the detail method. Unlike that method, the second pass
    ''' here skips entries that fail the test. For entries (MontoRedondeo 0.02, TotalAPagar 100) and
    ''' (0, 50), the block opens and holds a single sac:round.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_redondeo"
        Try
            Dim banderaImprime As Boolean = False

            With writer
                If comprobante.redondeo IsNot Nothing Then
                    If comprobante.redondeo.Count > 0 Then

                        For Each oDato As ENRedondeo In comprobante.redondeo
                            'evalua si uno cumple, similar al for pero sin los recorridos completos
                            If oDato.MontoRedondeo > 0 And oDato.TotalAPagar > 0 Then

                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:AdditionalRound")
                                banderaImprime = True
                                Exit For
                            End If
                        Next

                        If banderaImprime Then
                            For Each reDon As ENRedondeo In comprobante.redondeo
                                ' Repeats the first-pass test so that each written sac:round has a
                                ' positive rounding amount and a positive total.
                                If reDon.MontoRedondeo > 0 And reDon.TotalAPagar > 0 Then
                                    .WriteStartElement("sac:round")
                                    p_WriteElementString(writer, reDon.MontoRedondeo, "cbc:PayableRoundingAmount", "MontoRedondeo", "C")
                                    p_WriteElementString(writer, reDon.TotalAPagar, "cbc:PayableAmount", "TotalAPagar", "C")
                                    .WriteEndElement()
                                End If
                            Next
                            ' The three closes pair with the opens of sac:AdditionalRound,
                            ' ext:ExtensionContent and ext:UBLExtension.
                            .WriteEndElement()  'fin primer grupo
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

    ''' <summary>
    ''' Writes the block only when Network is set and its text form is not empty, so no empty
    ''' wrapper is produced.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_EVDARIA"

        Try

            If Not comprobante.Network Is Nothing Then
                If comprobante.Network.ToString <> "" Then
                    With writer

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationEVDARIA")
                        .WriteStartElement("sac:EVDARIACustomer")

                        ' The Network value is the only content of sac:EVDARIACustomer.
                        p_WriteElementString(writer, comprobante.Network, "cbc:Network", "Network", "C")

                        ' Four closes match the four opens above, innermost sac:EVDARIACustomer
                        ' first.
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

    ''' <summary>
    ''' The wrapper is opened as soon as the grid has any rows, before any row is tested. A grid
    ''' whose rows are all empty therefore still produces an empty cac:AdditionalInformationGrilla.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComprobante"
        Try
            'GrillaComprobante
            If comprobante.ComprobanteGrilla IsNot Nothing Then
                If comprobante.ComprobanteGrilla.Count > 0 Then

                    With writer

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalInformationGrilla")


                        For li As Integer = 0 To comprobante.ComprobanteGrilla.Count - 1

                            ' A row is written when either its description or its value is
                            ' present. Both child elements are then written, including the one
                            ' that is empty.
                            If (p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(li).Descripcion) Or
                                p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(li).valor)) Then

                                .WriteStartElement("sac:Linea")
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(li).Descripcion, "cbc:Description", "Descripcion", "C")
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(li).valor, "cbc:Value", "valor", "C")
                                .WriteEndElement()
                            End If

                        Next

                        ' Closes cac:AdditionalInformationGrilla, ext:ExtensionContent and
                        ' ext:UBLExtension, matching the three opens before the loop.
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

    ''' <summary>
    ''' Writes a five-level block only when CorreoJsonTercero is present; otherwise nothing is
    ''' written.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_ReceptorOpcionales"
        Try

            If p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("sac:AdditionalInformationCustomer")
                    .WriteStartElement("sac:MailCopy")
                    .WriteStartElement("cbc:CopyRecipient")

                    ' The value goes into a CDATA section, so any markup characters it holds pass
                    ' through unescaped.
                    p_WriteCData(writer, comprobante.CorreoJsonTercero, "CorreoJsonTercero", "C")

                    ' These five closes unwind cbc:CopyRecipient, sac:MailCopy,
                    ' sac:AdditionalInformationCustomer, ext:ExtensionContent and
                    ' ext:UBLExtension, innermost first.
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



End Class

' Writes optional sections of an electronic invoice XML through a shared XmlTextWriter, turning
' ENComprobante data such as advances, prepayments, branches, free text, payment type and
' guarantee funds into elements. Six of the seven methods wrap their content in ext:UBLExtension
' and ext:ExtensionContent around an evdaria element, while p_Genera_Prepago writes
' cac:PrepaidPayment elements directly. Each method expects the writer to sit where its elements
' belong, and closes every element it opens so the caller continues at the same depth. Values go
' through the helpers p_WriteElementString, p_WriteAtributotString, p_WriteValues and
' p_WriteCData, with a field label and a "C" or "M" flag. Every method stores its name in the
' shared field _strGrupo and rethrows any failure as a new Exception whose message carries that
' name.
Imports System.Xml
Imports log4net
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports System.Math
Partial Public Class GeneraXML_2_1

    ''' <summary>
    ''' Works in two passes. The first writes one extension per comprobante.Anticipo entry, with
    ''' summary amounts and a detail element per AnticipoDetalle row. The second writes one
    ''' extension per qualifying comprobante.Prepago entry, with a single numbered detail. Either
    ''' list may be Nothing, and then its pass writes nothing.
    ''' </summary>
    Private Sub p_Genera_Anticipo(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Anticipo"
        Try
            ' Each Anticipo entry gets its own ext:UBLExtension. The three elements opened here
            ' are closed by the three WriteEndElement calls after the detail loop, innermost
            ' first.
            If comprobante.Anticipo IsNot Nothing Then
                For Each item In comprobante.Anticipo
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:Advance")
                        ' Amounts of zero or below are left out rather than written as zeros. An
                        ' entry with all three amounts at 0 still produces an evdaria:Advance that
                        ' holds only its detail rows.
                        If item.TotalAnticipo > 0 Then
                            p_WriteElementString(writer, item.TotalAnticipo, "evdaria:PayableAmountSummary", "TotalAnticipo", "C")
                        End If
                        If item.PrecioReal > 0 Then
                            p_WriteElementString(writer, item.PrecioReal, "evdaria:PayableAmountAdvance", "PrecioReal", "C")
                        End If
                        If item.TotalAPagar > 0 Then
                            p_WriteElementString(writer, item.TotalAPagar, "evdaria:PayableAmount", "TotalAPagar", "C")
                        End If
                        ' Detail rows are written with no value check. AnticipoDetalle must not be
                        ' Nothing, because For Each over Nothing throws a NullReferenceException,
                        ' which the Catch below wraps.
                        For Each ldetAnticipo In item.AnticipoDetalle
                            .WriteStartElement("evdaria:AdvanceDetail")
                            p_WriteElementString(writer, ldetAnticipo.Item, "evdaria:Item", "Item", "M")
                            p_WriteElementString(writer, ldetAnticipo.Descripcion, "evdaria:description", "Descripcion", "M")
                            p_WriteElementString(writer, ldetAnticipo.Monto, "evdaria:TotalAmount", "Monto", "M")

                            .WriteEndElement()
                        Next

                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With

                Next
            End If
            ' Created once and reused for every Prepago value converted by
            ' f_transformar_decimales. It is built even when Prepago is Nothing.
            Dim lObjProcesa As New ProcesaFactura
            If comprobante.Prepago IsNot Nothing Then
                ' The counter starts at 0 and is incremented before any test, so the nth Prepago
                ' entry always gets number n, whether or not it is written. With three entries
                ' where the second fails the test, the written items are numbered 1 and 3.
                ' p_Genera_Prepago numbers the same list the same way, so evdaria:Item here
                ' matches the cbc:ID of the corresponding cac:PrepaidPayment.
                Dim correlativo As Integer = 0
                For Each item In comprobante.Prepago
                    correlativo += 1
                    With writer
                        ' An entry is written when its description passes p_ValidaNuloVacio or
                        ' either amount is above zero. Otherwise it produces no extension, but it
                        ' still uses up its number.
                        If p_ValidaNuloVacio(item.Descripcion) OrElse item.PrecioReal > 0 OrElse item.valor > 0 Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:Advance")
                            If item.PrecioReal > 0 Then
                                p_WriteElementString(writer, item.PrecioReal, "evdaria:PayableAmountAdvance", "PrecioReal", "C")
                            End If
                            .WriteStartElement("evdaria:AdvanceDetail")
                            p_WriteElementString(writer, correlativo, "evdaria:Item", "Item", "M")
                            If p_ValidaNuloVacio(item.Descripcion) Then
                                p_WriteElementString(writer, item.Descripcion, "evdaria:description", "Descripcion", "C")
                            End If
                            If item.valor > 0 Then
                                ' The test above uses the raw valor, so only values above zero are
                                ' converted by f_transformar_decimales before being written.
                                p_WriteElementString(writer, lObjProcesa.f_transformar_decimales(item.valor), "evdaria:ValueAmount", "valor", "M")
                            End If
                            ' Four closes here match the four opens in this branch: the detail
                            ' element, then evdaria:Advance, ext:ExtensionContent and
                            ' ext:UBLExtension.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            ' Only the caught message is kept, prefixed with "|Proc;" and the current _strGrupo.
            ' Elements already written before the failure stay on the writer.
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one evdaria:branch extension per branch, but only when at least one branch has a
    ''' field that passes the check. Otherwise the whole Sucursal list produces nothing.
    ''' </summary>
    Private Sub p_Genera_Sucursal(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Sucursal"
        Try
            With writer
                Dim lValida As Boolean = False
                If comprobante.Sucursal IsNot Nothing Then
                    If comprobante.Sucursal.Count > 0 Then
                        For Each item As ENSucursal In comprobante.Sucursal
                            ' Or, unlike OrElse, runs all seven checks for each branch. The loop
                            ' stops at the first branch where any check passes, because one such
                            ' branch is enough to enable the output.
                            If p_ValidaNuloVacio_Cadena(item.Direccion) Or p_ValidaNuloVacio_Cadena(item.Distrito) Or p_ValidaNuloVacio_Cadena(item.Provincia) Or p_ValidaNuloVacio_Cadena(item.Departamento) Or p_ValidaNuloVacio_Cadena(item.Telefono) Or p_ValidaNuloVacio_Cadena(item.Nombre) Or p_ValidaNuloVacio_Cadena(item.Fax) Then
                                lValida = True
                                Exit For
                            End If
                        Next
                        ' Once output is enabled, every branch is written, including branches
                        ' whose fields all failed the check. For example, with two branches where
                        ' only the second has a Direccion, both get an evdaria:branch, and the
                        ' first holds only the elements for its fields that are not Nothing.
                        If lValida Then
                            For Each item As ENSucursal In comprobante.Sucursal
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:branch")
                                ' Fields from Direccion to Nombre are written whenever they are
                                ' not Nothing, so an empty string still produces an element. Only
                                ' Fax is gated by p_ValidaNuloVacio_Cadena.
                                If item.Direccion IsNot Nothing Then
                                    p_WriteElementString(writer, item.Direccion, "evdaria:address", "Direccion", "C")
                                End If
                                If item.Distrito IsNot Nothing Then
                                    p_WriteElementString(writer, item.Distrito, "evdaria:district", "Distrito", "C")
                                End If
                                If item.Provincia IsNot Nothing Then
                                    p_WriteElementString(writer, item.Provincia, "evdaria:province", "Provincia", "C")
                                End If
                                If item.Departamento IsNot Nothing Then
                                    p_WriteElementString(writer, item.Departamento, "evdaria:department", "Departamento", "C")
                                End If
                                If item.Telefono IsNot Nothing Then
                                    p_WriteElementString(writer, item.Telefono, "evdaria:phone", "Telefono", "C")
                                End If
                                If item.Nombre IsNot Nothing Then
                                    p_WriteElementString(writer, item.Nombre, "evdaria:Branchname", "Nombre", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Fax) Then
                                    p_WriteElementString(writer, item.Fax, "evdaria:fax", "Fax", "C")
                                End If
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            Next
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' Uses the same wrapping as p_Genera_Anticipo, but with the "|Grupo;" prefix, which
            ' p_Genera_Prepago and p_Genera_TipoPago also use.
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one evdaria:FreeText extension holding the fields of every ENTexto entry kept by the
    ''' filter. Nothing is written when Texto is Nothing or empty, or when no entry is kept.
    ''' </summary>
    Private Sub p_Genera_Texto(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Texto"
        ' The flag is inverted: True means skip. It becomes False only when the filtered list has
        ' entries, and that is what enables the output.
        Dim lValida As Boolean = True
        Try

            With writer
                If comprobante.Texto IsNot Nothing Then
                    If comprobante.Texto.Count > 0 Then
                        Dim lListTexto As New List(Of ENTexto)

                        ' Entries are kept only when one of Texto1 to Texto15 passes
                        ' p_ValidaNuloVacio.
                        lListTexto = comprobante.Texto.Where(Function(eTexto) p_ValidaNuloVacio(eTexto.Texto1) = True OrElse p_ValidaNuloVacio(eTexto.Texto2) = True OrElse p_ValidaNuloVacio(eTexto.Texto3) = True OrElse p_ValidaNuloVacio(eTexto.Texto4) = True OrElse p_ValidaNuloVacio(eTexto.Texto5) = True OrElse p_ValidaNuloVacio(eTexto.Texto6) = True OrElse p_ValidaNuloVacio(eTexto.Texto7) = True OrElse p_ValidaNuloVacio(eTexto.Texto8) = True OrElse p_ValidaNuloVacio(eTexto.Texto9) = True OrElse p_ValidaNuloVacio(eTexto.Texto10) = True OrElse p_ValidaNuloVacio(eTexto.Texto11) = True OrElse p_ValidaNuloVacio(eTexto.Texto12) = True OrElse p_ValidaNuloVacio(eTexto.Texto13) = True OrElse p_ValidaNuloVacio(eTexto.Texto14) = True OrElse p_ValidaNuloVacio(eTexto.Texto15) = True).ToList
                        If lListTexto.Count > 0 Then
                            lValida = False
                        End If
                        If lValida = False Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:FreeText")
                            ' All kept entries share the single wrapper. Two entries that both
                            ' have Texto1 therefore produce two sibling evdaria:FreeText1
                            ' elements, in list order.
                            For Each item In lListTexto
                                ' Each field is checked again, this time with
                                ' p_ValidaNuloVacio_Cadena rather than the p_ValidaNuloVacio used
                                ' by the filter. A field that passes is written as CDATA inside
                                ' its own evdaria:FreeTextN element.
                                If p_ValidaNuloVacio_Cadena(item.Texto1) Then
                                    .WriteStartElement("evdaria:FreeText1")
                                    p_WriteCData(writer, item.Texto1, "Texto_libre_1", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto2) Then
                                    .WriteStartElement("evdaria:FreeText2")
                                    p_WriteCData(writer, item.Texto2, "Texto_libre_2", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto3) Then
                                    .WriteStartElement("evdaria:FreeText3")
                                    p_WriteCData(writer, item.Texto3, "Texto_libre_3", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto4) Then
                                    .WriteStartElement("evdaria:FreeText4")
                                    p_WriteCData(writer, item.Texto4, "Texto_libre_4", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto5) Then
                                    .WriteStartElement("evdaria:FreeText5")
                                    p_WriteCData(writer, item.Texto5, "Texto_libre_5", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto6) Then
                                    .WriteStartElement("evdaria:FreeText6")
                                    p_WriteCData(writer, item.Texto6, "Texto_libre_6", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto7) Then
                                    .WriteStartElement("evdaria:FreeText7")
                                    p_WriteCData(writer, item.Texto7, "Texto_libre_7", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto8) Then
                                    .WriteStartElement("evdaria:FreeText8")
                                    p_WriteCData(writer, item.Texto8, "Texto_libre_8", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto9) Then
                                    .WriteStartElement("evdaria:FreeText9")
                                    p_WriteCData(writer, item.Texto9, "Texto_libre_9", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto10) Then
                                    .WriteStartElement("evdaria:FreeText10")
                                    p_WriteCData(writer, item.Texto10, "Texto_libre_10", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto11) Then
                                    .WriteStartElement("evdaria:FreeText11")
                                    p_WriteCData(writer, item.Texto11, "Texto_libre_11", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto12) Then
                                    .WriteStartElement("evdaria:FreeText12")
                                    p_WriteCData(writer, item.Texto12, "Texto_libre_12", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto13) Then
                                    .WriteStartElement("evdaria:FreeText13")
                                    p_WriteCData(writer, item.Texto13, "Texto_libre_13", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto14) Then
                                    .WriteStartElement("evdaria:FreeText14")
                                    p_WriteCData(writer, item.Texto14, "Texto_libre_14", "C")
                                    .WriteEndElement()
                                End If
                                If p_ValidaNuloVacio_Cadena(item.Texto15) Then
                                    .WriteStartElement("evdaria:FreeText15")
                                    p_WriteCData(writer, item.Texto15, "Texto_libre_15", "C")
                                    .WriteEndElement()
                                End If
                            Next
                            ' These closes match the wrapper opened before the loop, so the
                            ' wrapper stays open across all entries.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PrepaidPayment per Prepago entry directly into the document, outside any UBL
    ''' extension. Each holds a numbered ID, the paid amount, and optional dates and time.
    ''' </summary>
    Private Sub p_Genera_Prepago(ByRef writer As XmlTextWriter, comprobante As ENComprobante, empresa As ENEmpresa)
        Dim lObjProcesa As New ProcesaFactura
        _strGrupo = "p_Genera_Prepago"
        Try
            With writer
                If comprobante.Prepago IsNot Nothing Then
                    ' Numbering starts at 1 and advances after each ID, once per entry with none
                    ' skipped, so the IDs run 1, 2, 3 in list order.
                    Dim correlativo As Integer = 1
                    For Each item As ENPrepago In comprobante.Prepago
                        .WriteStartElement("cac:PrepaidPayment")
                        .WriteStartElement("cbc:ID")
                        ' The ID always carries these two fixed attributes, and its text is the
                        ' counter value.
                        p_WriteAtributotString(writer, "Anticipo", "schemeName", "Anticipo", "M")
                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                        p_WriteValues(writer, correlativo, "Codigo", "M")
                        .WriteEndElement()
                        correlativo += 1
                        ' A zero amount is still written, and only a negative amount leaves out
                        ' cbc:PaidAmount. The currency attribute comes from comprobante.Moneda.
                        If item.Monto >= 0 Then
                            .WriteStartElement("cbc:PaidAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            ' Math.Round with two decimals rounds halves to even, and "#0.00"
                            ' keeps at least one integer digit and exactly two decimals. So 7.125
                            ' becomes "7.12", and 0.5 becomes "0.50".
                            p_WriteValues(writer, Math.Round(item.Monto, 2).ToString("#0.00"), "Monto", "M")
                            .WriteEndElement()
                        End If
                        ' A date that formats as 0001-01-01, the value of an unassigned Date,
                        ' counts as not set and is skipped. Any other date is written as
                        ' yyyy-MM-dd.
                        If item.FechaRecepcion.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            p_WriteElementString(writer, item.FechaRecepcion.ToString("yyyy-MM-dd"), "cbc:ReceivedDate", "FechaRecepcion", "C")
                        End If
                        If item.FechaPago.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            p_WriteElementString(writer, item.FechaPago.ToString("yyyy-MM-dd"), "cbc:PaidDate", "FechaPago", "C")
                        End If
                        ' HoraPago is written as given whenever it is not Nothing, so an empty
                        ' string still produces cbc:PaidTime.
                        If item.HoraPago IsNot Nothing Then
                            p_WriteElementString(writer, item.HoraPago, "cbc:PaidTime", "HoraPago", "C")
                        End If
                        .WriteEndElement()
                    Next
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Always writes an evdaria:DocumentAlias extension. When none of the four values passes the
    ''' check, the element is empty.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_AliasCliente"
        Try
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("evdaria:DocumentAlias")
                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) Then
                    p_WriteElementString(writer, comprobante.ComprobanteAlias, "evdaria:Alias", "Alias", "c")
                End If
                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) Then
                    p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "evdaria:IdentificadorInterno", "IdcomprobanteCliente", "c")
                End If
                ' CasoNegocio is optional, and its two codes are read only when it is set.
                If comprobante.CasoNegocio IsNot Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "evdaria:CodigoAfectacion", "CodigoAfectacion", "c")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "evdaria:CodigoCaso", "CodigoCaso", "c")
                    End If
                End If
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes evdaria:AdditionalPaymentMeans only when TipoPago passes p_ValidaNuloVacio_Cadena.
    ''' Otherwise nothing is written, not even the wrapper.
    ''' </summary>
    Private Sub p_Genera_TipoPago(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                If p_ValidaNuloVacio_Cadena(comprobante.TipoPago) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalPaymentMeans")
                    p_WriteElementString(writer, comprobante.TipoPago.ToString, "evdaria:PaymentMeans", "TipoPago", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one evdaria:GuaranteeFund extension per FondoGarantia entry.
    ''' </summary>
    Private Sub p_Genera_FondoGarantia(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_FondoGarantia"
        Try

            With writer
                If comprobante.FondoGarantia IsNot Nothing Then
                    If comprobante.FondoGarantia.Count > 0 Then
                        For Each item In comprobante.FondoGarantia
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:GuaranteeFund")
                            ' All three values are written for every entry with no value test, and
                            ' they are passed as they are, without the rounding applied to
                            ' prepayment amounts.
                            p_WriteElementString(writer, item.Monto, "evdaria:PayableAmount", "Monto", "C")
                            p_WriteElementString(writer, item.TotalPagar, "evdaria:TotalAmount", "Monto", "C")
                            p_WriteElementString(writer, item.Porcentaje, "evdaria:Percent", "Monto", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        Next
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub


End Class

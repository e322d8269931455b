' Writes parts of an XML invoice document through an XmlTextWriter that the caller passes in:
' export detail lines with packages and weights, payment means and payment terms (bank accounts,
' rail payment data, detraction terms and perception amounts), and exchange rates. Each method
' must be called while the writer is positioned inside the right parent element, and it opens and
' closes its own child elements so that the writer's nesting stays balanced. Every method first
' stores its own name in the shared field _strGrupo and turns any failure into a new exception
' whose message starts with "|Grupo;" followed by that name, " Motivo;" and the original message.
Imports System.Xml
Partial Public Class GeneraBXML_2_1
    ''' <summary>
    ''' Genera Datos Comercio Exterior del detalle
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As XmlTextWriter, comprobanteDetalles As List(Of ENComprobanteDetalle))
        ' _strGrupo is shared by the whole class and overwritten by each method on entry, so the
        ' catch block below reports the method that was entered most recently.
        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"
        Try
            Dim procesaFactura As New ProcesaFactura()
            With writer
                For item_cd As Integer = 0 To comprobanteDetalles.Count - 1
                    ' Lines with no export data (Nothing or empty) write no evdaria:Detail.
                    If comprobanteDetalles(item_cd).ComprobanteComercioExteriorDetalle Is Nothing OrElse comprobanteDetalles(item_cd).ComprobanteComercioExteriorDetalle.Count = 0 Then
                        Continue For
                    End If
                    Dim objCOmercioExteriorDet As ENComercioExteriorDetalle
                    ' Only the first export-detail entry of each line is written; any further
                    ' entries in the list are ignored.
                    objCOmercioExteriorDet = comprobanteDetalles(item_cd).ComprobanteComercioExteriorDetalle(0)
                    .WriteStartElement("evdaria:Detail")
                    p_WriteElementString(writer, CStr(item_cd + 1), "evdaria:ID", "numero automatico", "C")
                    p_WriteElementString(writer, procesaFactura.f_transformar_decimales(objCOmercioExteriorDet.Paquetes), "evdaria:Packages", "Paquetes", "C")

                    ' In VB, Nothing <> "" is False, so a weight unit that is either Nothing or
                    ' empty leaves out the whole NetWT group, including its value. GrossWT below
                    ' follows the same rule.
                    If objCOmercioExteriorDet.PesoNetoUnidad <> "" Then
                        .WriteStartElement("evdaria:NetWT")
                        p_WriteElementString(writer, objCOmercioExteriorDet.PesoNetoUnidad, "evdaria:UnitCode", "PesoNetoUnidad", "M")
                        p_WriteElementString(writer, procesaFactura.f_transformar_decimales(objCOmercioExteriorDet.PesoNeto), "evdaria:Value", "PesoNeto", "M")
                        .WriteEndElement()
                    End If
                    If objCOmercioExteriorDet.PesoBrutoUnidad <> "" Then
                        .WriteStartElement("evdaria:GrossWT")
                        p_WriteElementString(writer, objCOmercioExteriorDet.PesoBrutoUnidad, "evdaria:UnitCode", "PesoBrutoUnidad", "M")
                        p_WriteElementString(writer, procesaFactura.f_transformar_decimales(objCOmercioExteriorDet.PesoBruto), "evdaria:Value", "PesoBruto", "M")
                        .WriteEndElement()
                    End If
                    ' Closes evdaria:Detail. Each optional weight group is closed inside its own
                    ' If, so the nesting stays balanced whichever groups are written.
                    .WriteEndElement()
                Next
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#Region "Nodos PaymentTerms(CA23)"

    ''' <summary>
    ''' Writes the blocks in a fixed order, and that order is the order they appear in the XML:
    ''' account-based cac:PaymentMeans taken from comprobante.Detraccion, then the rail payment
    ''' PaymentMeans, then detraction cac:PaymentTerms taken from the detracciones parameter, then
    ''' perception PaymentTerms. Any source that is Nothing or that has no usable entries adds
    ''' nothing.
    ''' </summary>
    Private Sub p_Genera_TerminosFormaPago(ByRef writer As XmlTextWriter, comprobante As ENComprobante, detracciones As List(Of ENDetraccion))
        _strGrupo = "p_Genera_TerminosFormaPago"
        Try
            With writer

                ' noodos PaymentTerms(CA23)
                If comprobante.Detraccion IsNot Nothing Then
                    For Each objDetraccion As ENDetraccion In comprobante.Detraccion
                        If objDetraccion.NumeroCuenta IsNot Nothing Then

                            Dim listCuentas As New List(Of ENNumeroCuenta)
                            Dim bolListaVacia As Boolean = True
                            'Se valida los nodos no visibles que tienen variable (nulos o cadena ""), si si tienen el nodo no se Genera.
                            listCuentas = objDetraccion.NumeroCuenta.Where(Function(ePar) ((p_ValidaNuloVacio_Cadena(ePar.Valor)) AndAlso (p_ValidaNuloVacio_Cadena(ePar.CodigoFormaPago)))).ToList()

                            If listCuentas.Count > 0 Then
                                bolListaVacia = False
                            End If

                            If bolListaVacia = False Then
                                With writer
                                    ' Each account that is kept produces its own cac:PaymentMeans.
                                    ' It holds a code element with three fixed catalog attributes
                                    ' and the payment code as its text, followed by
                                    ' cac:PayeeFinancialAccount containing the account number.
                                    For Each numeroCuenta As ENNumeroCuenta In listCuentas

                                        .WriteStartElement("cac:PaymentMeans")
                                        .WriteStartElement("cbc:PaymentMeansCode")
                                        p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName ", "M") 'listAgencyName
                                        p_WriteAtributotString(writer, "Medio de pago", "listName", "listName ", "M") 'listName
                                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo59", "listURI", "schemeURI", "M") 'listURI

                                        p_WriteValues(writer, numeroCuenta.CodigoFormaPago, "Valor", "M")
                                        .WriteEndElement()

                                        .WriteStartElement("cac:PayeeFinancialAccount")
                                        p_WriteElementString(writer, numeroCuenta.Valor, "cbc:ID", "Valor", "C")
                                        .WriteEndElement()

                                        ' Closes cac:PaymentMeans. The two inner elements were
                                        ' already closed, so each account's block is complete
                                        ' before the next one starts.
                                        .WriteEndElement()
                                    Next
                                End With
                            End If

                        End If
                    Next
                End If
                'FormaDePagoFerroviario
                If comprobante.FormaPagoFerroviario IsNot Nothing Then
                    With writer
                        ' The element is opened only when both FormaPago and NumeroAutorizacion
                        ' pass the check. So when it is written, it always contains the code
                        ' followed by cbc:PaymentID, in that order.
                        If p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.FormaPago) AndAlso p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.NumeroAutorizacion) Then
                            .WriteStartElement("cac:PaymentMeans")
                            If p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.FormaPago) Then
                                .WriteStartElement("cbc:PaymentMeansCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName ", "M") 'listAgencyName
                                p_WriteAtributotString(writer, "Medio de pago", "listName", "listName ", "M") 'listName
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo59", "listURI", "schemeURI", "M") 'listURI
                                p_WriteValues(writer, comprobante.FormaPagoFerroviario.FormaPago, "Valor", "M")
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.NumeroAutorizacion) Then
                                p_WriteElementString(writer, comprobante.FormaPagoFerroviario.NumeroAutorizacion, "cbc:PaymentID", "NumeroAutorizacion", "C")
                            End If
                            .WriteEndElement()
                        End If
                    End With
                End If

                ' The detracciones parameter is read separately from comprobante.Detraccion, which
                ' was used above only for bank accounts.
                If detracciones IsNot Nothing Then
                    If detracciones.Count > 0 Then
                        For Each eDet As ENDetraccion In detracciones
                            Dim booDetraccionValida As Boolean = True
                            ' A detraction with neither a Monto list nor a Porcentaje list is
                            ' skipped at once. One where only one of the two is Nothing goes on,
                            ' and the missing list stays empty.
                            If eDet.Monto Is Nothing And eDet.Porcentaje Is Nothing Then
                                booDetraccionValida = False
                            End If
                            If booDetraccionValida Then
                                Dim lmonto As New List(Of ENMonto)
                                If eDet.Monto IsNot Nothing Then
                                    ' Keeps only the amounts whose Codigo passes p_ValidaNuloVacio
                                    ' and whose Valor is above zero. The percentage filter below
                                    ' works the same way.
                                    lmonto = eDet.Monto.Where(Function(eMonto) ((p_ValidaNuloVacio(eMonto.Codigo)) And (eMonto.Valor > 0))).ToList    'eMonto.Valor > 0 y Codigo no esta vacio
                                End If
                                Dim lPor As New List(Of ENPorcentaje)
                                If eDet.Porcentaje IsNot Nothing Then
                                    lPor = eDet.Porcentaje.Where(Function(ePor) ((p_ValidaNuloVacio(ePor.Codigo)) And (ePor.Valor > 0))).ToList   'ePor.Valor > 0 y Codigo no esta vacio
                                End If

                                ' cac:PaymentTerms is written only when at least one valid amount
                                ' or percentage remains. Goods and services codes by themselves do
                                ' not produce the element.
                                If lmonto.Count > 0 OrElse lPor.Count > 0 Then
                                    .WriteStartElement("cac:PaymentTerms")

                                    If eDet.BienesServicios IsNot Nothing Then
                                        ' Every goods or services entry whose Valor passes the
                                        ' check is written. For example, two such entries give two
                                        ' cbc:PaymentMeansID elements inside the same
                                        ' PaymentTerms.
                                        For Each eservic As ENBienesServicios In eDet.BienesServicios
                                            If p_ValidaNuloVacio(eservic.Valor) Then
                                                .WriteStartElement("cbc:PaymentMeansID")
                                                p_WriteAtributotString(writer, "Codigo de detraccion", "schemeName", "Codigo de detraccion", "M")
                                                p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo54", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo54", "M")
                                                p_WriteValues(writer, eservic.Valor, "Valor", "M")
                                                .WriteEndElement()
                                            End If
                                        Next
                                    End If

                                    ' The filtered lists decide whether PaymentTerms is written
                                    ' at all. The percent and amount written below come from the
                                    ' first entry of the filtered lists.
                                    If lPor.Count > 0 Then
                                        Dim ePor As ENPorcentaje = lPor(0)
                                        ' The percentage is rounded to two decimals, for example
                                        ' 10.456 becomes 10.46. Unlike the amount below, no format
                                        ' string is used, so trailing zeros are not added.
                                        p_WriteElementString(writer, Math.Round(ePor.Valor, 2).ToString, "cbc:PaymentPercent", "ValorPorcentajeDetraccion", "M") 'CA23
                                    End If

                                    If lmonto.Count > 0 Then
                                        Dim eMonto As ENMonto = lmonto(0)
                                        .WriteStartElement("cbc:Amount")
                                        p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                        ' The amount is rounded and formatted with "#0.00", so
                                        ' 1234.5 is written as "1234.50" and 0.5 as "0.50". The
                                        ' currency attribute is always PEN, whatever the invoice's
                                        ' currency.
                                        p_WriteValues(writer, Math.Round(eMonto.Valor, 2).ToString("#0.00"), "ValorMontoDetraccion", "M")
                                        .WriteEndElement()
                                    End If

                                    ' Closes cac:PaymentTerms. Its children, if present, always
                                    ' appear in this order: PaymentMeansID elements, then
                                    ' PaymentPercent, then Amount.
                                    .WriteEndElement()
                                End If
                            End If
                        Next
                    End If
                End If

                'Percepcion
                If comprobante.ComprobanteMontosAdicionalesPercepcion IsNot Nothing Then
                    Dim bolListaPercep_Vacia As Boolean = True
                    Dim listPercepcion As New List(Of ENComprobanteMontosAdicionalesPercepcion)
                    ' Drops perception entries whose MontoTotal is zero or negative. For example,
                    ' totals of 50 and 0 produce a single PaymentTerms with Amount "50.00".
                    listPercepcion = comprobante.ComprobanteMontosAdicionalesPercepcion.Where(Function(ePar) ePar.MontoTotal > 0).ToList()

                    If listPercepcion.Count > 0 Then bolListaPercep_Vacia = False
                    If bolListaPercep_Vacia = False Then
                        With writer
                            For Each eMontosPercepcion As ENComprobanteMontosAdicionalesPercepcion In listPercepcion
                                ' Each remaining perception entry gets its own cac:PaymentTerms,
                                ' with the fixed ID "Percepcion" and an amount in PEN.
                                .WriteStartElement("cac:PaymentTerms")
                                p_WriteElementString(writer, "Percepcion", "cbc:ID", "Codigo", "C")
                                .WriteStartElement("cbc:Amount")
                                p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "C")
                                p_WriteValues(writer, Math.Round(eMontosPercepcion.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            Next
                        End With
                    End If
                End If

                ' fin nodos PaymentTerms(CA23)
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

    Private Sub p_Genera_TipoCambio(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoCambio"
        Try
            ' If TipoCambio is Nothing, nothing is written; if it is an empty list, the loop runs
            ' zero times.
            If comprobante.TipoCambio IsNot Nothing Then
                ' Tipo de Cambio
                With writer
                    For item_ex As Integer = 0 To comprobante.TipoCambio.Count - 1
                        writer.WriteStartElement("cac:PaymentExchangeRate")

                        'codigo del tipo de cambio, en el caso de venta
                        p_WriteElementString(writer, comprobante.TipoCambio(item_ex).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")

                        'codigo del tipo de cambio, en el caso de compra
                        p_WriteElementString(writer, comprobante.TipoCambio(item_ex).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")

                        'TC Moneda de Origen a Moneda de Destino
                        If comprobante.TipoCambio(item_ex).TipoCambio > 0 Then
                            ' The rate is formatted with three decimals, so 3.7 is written as
                            ' "3.700" and 3.75649 as "3.756". A rate of zero or less leaves out
                            ' cbc:CalculationRate, but both currency codes are still written.
                            p_WriteElementString(writer, comprobante.TipoCambio(item_ex).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")
                        End If

                        writer.WriteEndElement() 'cac:PaymentExchangeRate
                    Next
                End With
            End If
            ' fin Tipo de Cambio
        Catch ex As Exception
            ' Only the message of the original exception is carried into the new one, after the
            ' method name taken from _strGrupo.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


End Class

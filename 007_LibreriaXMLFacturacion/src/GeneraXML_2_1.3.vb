' Writes invoice XML fragments with cac/cbc and evdaria element names into a caller-owned
' XmlTextWriter: the purchase order reference, export package and weight details per invoice line,
' payment means and terms for detraction and perception, and exchange rates. Each method sets the
' shared _strGrupo field to a section label before doing any work. Any exception inside its Try
' block is rethrown as a new Exception whose message is "|Proc;" plus that label plus " Motivo;"
' plus the original message. That lets the caller tell which section failed. Each method opens and
' closes its own elements, so the writer's nesting depth is the same on return as on entry.
Imports System
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Math
Imports System.Xml.Serialization
Imports System.Security.Cryptography

Partial Public Class GeneraXML_2_1

#Region "Metodos Internos"

#Region "Plantilla_4"

    ''' <summary>
    ''' Writes cac:OrderReference only when the purchase order number is non-blank after trimming,
    ''' so no empty element is ever produced.
    ''' </summary>
    Private Sub p_Genera_OrderReference(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' _strGrupo is shared by every generator and is overwritten at the start of each one, so
        ' it always names the section that ran last.
        _strGrupo = "p_Genera_OrderReference"
        Dim blexiste As Boolean = False

        ' This check runs before the Try block, so an exception here, for example when comprobante
        ' is Nothing, is not wrapped with the |Proc prefix.
        If comprobante.NroOrdenCompra IsNot Nothing Then
            If comprobante.NroOrdenCompra.Trim <> "" Then blexiste = True
        End If

        Try
            With writer
                If blexiste Then
                    .WriteStartElement("cac:OrderReference")
                    If p_ValidaNuloVacio_Cadena(comprobante.NroOrdenCompra) Then p_WriteElementStringNulo(writer, comprobante.NroOrdenCompra, "cbc:ID", "OrdenCompra", "C")
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            ' Example: an inner message "x" becomes "|Proc;p_Genera_OrderReference Motivo;x". An
            ' inner message that was already wrapped gets a second prefix in front of it.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one evdaria:Detail per invoice line that has export details. A null list throws and is
    ''' reported through the wrapped error.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As XmlTextWriter, comprobanteDetalles As List(Of ENComprobanteDetalle))
        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"
        Try
            Dim procesaFactura As New ProcesaFactura
            With writer
                For i As Integer = 0 To comprobanteDetalles.Count - 1
                    If comprobanteDetalles(i).ComprobanteComercioExteriorDetalle Is Nothing OrElse comprobanteDetalles(i).ComprobanteComercioExteriorDetalle.Count = 0 Then Continue For
                    ' Only the first export detail of each line is written; any further entries in
                    ' that list are ignored.
                    Dim ocomercio As ENComercioExteriorDetalle = comprobanteDetalles(i).ComprobanteComercioExteriorDetalle(0)
                    .WriteStartElement("evdaria:Detail")

                    p_WriteElementString(writer, (i + 1), "evdaria:ID", "numero automatico", "C")
                    p_WriteElementString(writer, procesaFactura.f_transformar_decimales(ocomercio.Paquetes), "evdaria:Packages", "Paquetes", "C")

                    ' In VB a Nothing string compares equal to "", so a null or empty unit skips
                    ' the whole NetWT group. In that case the net weight value is not written
                    ' either.
                    If ocomercio.PesoNetoUnidad <> "" Then
                        .WriteStartElement("evdaria:NetWT")
                        p_WriteElementString(writer, ocomercio.PesoNetoUnidad, "evdaria:UnitCode", "PesoNetoUnidad", "M")
                        p_WriteElementString(writer, procesaFactura.f_transformar_decimales(ocomercio.PesoNeto), "evdaria:Value", "PesoNeto", "M")
                        .WriteEndElement()
                    End If

                    ' Gross weight follows the same rule as net weight, and its group always comes
                    ' after NetWT inside the Detail.
                    If ocomercio.PesoBrutoUnidad <> "" Then
                        .WriteStartElement("evdaria:GrossWT")
                        p_WriteElementString(writer, ocomercio.PesoBrutoUnidad, "evdaria:UnitCode", "PesoBrutoUnidad", "M")
                        p_WriteElementString(writer, procesaFactura.f_transformar_decimales(ocomercio.PesoBruto), "evdaria:Value", "PesoBruto", "M")
                        .WriteEndElement()
                    End If

                    .WriteEndElement()
                Next
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Emits payment elements in this order: a PaymentMeans per detraction bank account, a
    ''' PaymentMeans for the rail payment, a PaymentTerms per qualifying detraction, and a
    ''' PaymentTerms per perception amount.
    ''' </summary>
    Private Sub p_Genera_Detraccion_Detalle(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' The label recorded here is "p_Genera_TerminosFormaPago", so errors from this method
        ' carry that name in their message.
        _strGrupo = "p_Genera_TerminosFormaPago"
        Try
            With writer

                If comprobante.Detraccion IsNot Nothing Then
                    For Each detraccion As ENDetraccion In comprobante.Detraccion
                        If detraccion.NumeroCuenta IsNot Nothing Then
                            Dim numerocuenta As New List(Of ENNumeroCuenta)
                            Dim blexisten As Boolean = True
                            ' Keeps only accounts whose Valor and CodigoFormaPago are both
                            ' non-empty. blexisten stays True, and nothing is written, when none
                            ' survive.
                            numerocuenta = detraccion.NumeroCuenta.Where(Function(ePar) p_ValidaNuloVacio_Cadena(ePar.Valor) AndAlso p_ValidaNuloVacio_Cadena(ePar.CodigoFormaPago)).ToList

                            If numerocuenta.Count > 0 Then blexisten = False

                            If Not blexisten Then
                                With writer
                                    For Each numero As ENNumeroCuenta In numerocuenta
                                        .WriteStartElement("cac:PaymentMeans")

                                        If p_ValidaNuloVacio_Cadena(numero.CodigoFormaPago) Then
                                            .WriteStartElement("cbc:PaymentMeansCode")
                                            ' The catalogue 59 attributes are fixed text; only the
                                            ' payment means code below varies per account.
                                            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName ", "M")
                                            p_WriteAtributotString(writer, "Medio de pago", "listName", "listName ", "M")
                                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo59", "listURI", "schemeURI", "M")
                                            p_WriteValues(writer, numero.CodigoFormaPago, "Valor", "M")
                                            .WriteEndElement()
                                        End If

                                        .WriteStartElement("cac:PayeeFinancialAccount")
                                        ' The account number is written as cbc:ID inside
                                        ' PayeeFinancialAccount, after the optional
                                        ' PaymentMeansCode.
                                        p_WriteElementString(writer, numero.Valor, "cbc:ID", "Valor", "C")
                                        .WriteEndElement()

                                        .WriteEndElement() 'End Catalogo PaymentMeans
                                    Next
                                End With
                            End If
                        End If
                    Next

                End If

                'Forma de pago Ferroviario
                If comprobante.FormaPagoFerroviario IsNot Nothing Then
                    With writer
                        ' The rail PaymentMeans is written only when both the payment form and the
                        ' authorization number are non-empty. If either is blank, nothing is
                        ' emitted for it.
                        If p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.FormaPago) AndAlso p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.NumeroAutorizacion) Then
                            .WriteStartElement("cac:PaymentMeans")
                            If p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.FormaPago) Then
                                .WriteStartElement("cbc:PaymentMeansCode")
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName ", "M")
                                p_WriteAtributotString(writer, "Medio de pago", "listName", "listName ", "M")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo59", "listURI", "schemeURI", "M")
                                p_WriteValues(writer, comprobante.FormaPagoFerroviario.FormaPago, "Valor", "M")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.FormaPagoFerroviario.NumeroAutorizacion) Then
                                p_WriteElementString(writer, comprobante.FormaPagoFerroviario.NumeroAutorizacion, "cbc:PaymentID", "NumeroAutorizacion", "C")
                            End If

                            .WriteEndElement() 'End Forma Pago
                        End If
                    End With
                End If
                'End Forma de pago Ferroviario

                If comprobante.Detraccion IsNot Nothing Then
                    For Each detraccion As ENDetraccion In comprobante.Detraccion
                        ' The lists start empty, so when a source list is Nothing the matching
                        ' loop below simply writes nothing.
                        Dim bienesservicio As New List(Of ENBienesServicios)
                        Dim porcentaje As New List(Of ENPorcentaje)
                        Dim monto As New List(Of ENMonto)
                        Dim blexiste As Boolean = True

                        If detraccion.BienesServicios IsNot Nothing Then bienesservicio = detraccion.BienesServicios.Where(Function(ePar) p_ValidaNuloVacio_Cadena(ePar.Valor)).ToList
                        ' Percentages and amounts are kept only when greater than zero. For
                        ' example, Monto values {0, 150.5} give a single cbc:Amount of 150.5.
                        If detraccion.Porcentaje IsNot Nothing Then porcentaje = detraccion.Porcentaje.Where(Function(ePar) ePar.Valor > 0).ToList
                        If detraccion.Monto IsNot Nothing Then monto = detraccion.Monto.Where(Function(ePar) ePar.Valor > 0).ToList

                        If bienesservicio IsNot Nothing AndAlso bienesservicio.Count > 0 Then blexiste = False
                        If porcentaje IsNot Nothing AndAlso porcentaje.Count > 0 Then blexiste = False
                        If monto IsNot Nothing AndAlso monto.Count > 0 Then blexiste = False

                        ' One PaymentTerms is written per detraction that has at least one kept
                        ' entry in any of the three lists. Inside it come the PaymentMeansID codes
                        ' first, then the percents, then the amounts.
                        If Not blexiste Then
                            .WriteStartElement("cac:PaymentTerms") 'Inicio PaymentTerms

                            With writer 'Inicio BienesServicios
                                For Each bienserv As ENBienesServicios In bienesservicio
                                    .WriteStartElement("cbc:PaymentMeansID")
                                    p_WriteAtributotString(writer, "Codigo de detraccion", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    ' Each detraction goods or service code is written with the
                                    ' catalogue 54 scheme attributes.
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo54", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, bienserv.Valor, "Valor", "M")
                                    .WriteEndElement()
                                Next
                            End With 'Fin BienesServicios

                            With writer
                                For Each porc As ENPorcentaje In porcentaje
                                    p_WriteElementString(writer, porc.Valor, "cbc:PaymentPercent", "Name", "C")
                                Next
                            End With

                            With writer
                                For Each monet As ENMonto In monto
                                    .WriteStartElement("cbc:Amount")
                                    ' The currency attribute is the literal "PEN" whatever the
                                    ' invoice currency is.
                                    p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                    ' The detraction amount is passed through without rounding or
                                    ' formatting, unlike the perception total below.
                                    p_WriteValues(writer, monet.Valor, "Valor", "M")
                                    .WriteEndElement()
                                Next
                            End With

                            .WriteEndElement() 'End PaymentTerms
                        End If
                    Next
                End If

                If comprobante.ComprobanteMontosAdicionalesPercepcion IsNot Nothing Then
                    Dim blexiste As Boolean = True
                    Dim montosAdicionales As New List(Of ENComprobanteMontosAdicionalesPercepcion)
                    ' Only perception entries with MontoTotal above zero produce output, and each
                    ' of them gets its own PaymentTerms with cbc:ID "Percepcion".
                    montosAdicionales = comprobante.ComprobanteMontosAdicionalesPercepcion.Where(Function(ePar) ePar.MontoTotal > 0).ToList
                    If montosAdicionales.Count > 0 Then blexiste = False

                    If Not blexiste Then
                        With writer
                            For Each montoAdicionales As ENComprobanteMontosAdicionalesPercepcion In montosAdicionales
                                .WriteStartElement("cac:PaymentTerms")
                                p_WriteElementString(writer, "Percepcion", "cbc:ID", "Codigo", "C")
                                .WriteStartElement("cbc:Amount")
                                p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "C")
                                ' Rounds to two decimals with Math.Round's default
                                ' midpoint-to-even rule, then formats with "#0.00". For example,
                                ' 0.126 gives "0.13" and 5 gives "5.00", and the leading zero is
                                ' always kept.
                                p_WriteValues(writer, Math.Round(montoAdicionales.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "C")
                                .WriteEndElement()
                                ' The first WriteEndElement closes cbc:Amount and the second
                                ' closes PaymentTerms, so each entry is self-contained.
                                .WriteEndElement()
                            Next

                        End With
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PaymentExchangeRate per TipoCambio entry, with source and target currency
    ''' codes. A Nothing list writes nothing.
    ''' </summary>
    Private Sub p_Genera_TipoCambio(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoCambio"
        Try
            If comprobante.TipoCambio IsNot Nothing Then
                For i As Integer = 0 To comprobante.TipoCambio.Count - 1
                    With writer
                        .WriteStartElement("cac:PaymentExchangeRate")
                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")
                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")

                        ' The rate is written only when positive, with three decimals. For
                        ' example, 3.7456 gives "3.746". The "0.000" format uses the current
                        ' culture's decimal separator.
                        If comprobante.TipoCambio(i).TipoCambio > 0 Then p_WriteElementString(writer, comprobante.TipoCambio(i).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")

                        .WriteEndElement()
                    End With
                Next
            End If
        Catch ex As Exception
            ' Errors are wrapped the same way as in the other sections, with this method's label.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#End Region

End Class

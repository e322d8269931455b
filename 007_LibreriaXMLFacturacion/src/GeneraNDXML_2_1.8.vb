' Writes optional parts of an invoice XML document from an ENComprobante: custom evdaria blocks,
' each wrapped in ext:UBLExtension/ext:ExtensionContent, for line-item extras, rounding, a network
' code, a copy recipient, foreign-trade data, a free-form grid and health-care data, plus a
' cac:OrderReference holding the purchase-order number. Each routine reads only the comprobante
' and first checks whether it has anything to write. When its data is absent it writes nothing, so
' callers can invoke every routine unconditionally. The extension routines open and close their
' own wrapper elements, so the shared XmlTextWriter must already sit where an ext:UBLExtension
' child may go. Every routine stores its own name in the shared _strGrupo field and rethrows any
' failure as a new exception with the message "|Proc;" + name + " Motivo;" + original message.
Imports System
Imports System.Linq
Imports System.Xml
Imports Libreria.XML.Firma
Imports System.Xml.Serialization
Imports Libreria.XML.Facturacion.ModUtil


Partial Public Class GeneraNDXML_2_1


#Region "metodos privados..."


    ''' <summary>
    ''' Writes one evdaria:Additionalsellingprice extension with a Detail element for every line of
    ''' ComprobanteDetalle. It writes the extension only when at least one line carries some
    ''' optional value. A null or empty detail list writes nothing.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Set before any writing so the Catch below can name this routine. The field is shared, so
        ' whichever routine ran last owns the name.
        _strGrupo = "p_Genera_PrecioVentaItem"

        ' Only used to pass the sale price and the package count through f_transformar_decimales
        ' before they are written.
        Dim oObtenNumero As New ProcesaFactura
        ' Becomes True once the first pass finds a line worth reporting. It decides whether the
        ' wrapper elements are closed after the second pass.
        Dim lExiste As Boolean = False

        Try
            With writer

                If Not (comprobante.ComprobanteDetalle Is Nothing) Then
                    If comprobante.ComprobanteDetalle.Count > 0 Then
                        For Each det In comprobante.ComprobanteDetalle
                            ' The Then branch is empty on purpose: a line counts as empty when
                            ' every text field is null or blank, every number is zero or negative,
                            ' and FechaCaducidad is the default DateTime. The Else branch runs for
                            ' the first line with any value. Example: a line with Item = 1 and
                            ' nothing else fails the final "Item <= 0" test, so the section opens.
                            If p_ValidaNuloVacio_Cadena(det.GlosaLibreDescripcion) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(det.Sku) = False AndAlso _
                       det.PrecioVentaItem <= 0 AndAlso _
                       det.PesoNeto <= 0 AndAlso _
                       det.ImporteBrutoItem <= 0 AndAlso _
                       p_ValidaNuloVacio_Cadena(det.CodigoAlmacenItem) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(det.BultoUnidad) = False AndAlso _
                       det.Bulto <= 0 AndAlso _
                       det.PorcentajeDescuento <= 0 AndAlso _
                       det.BaseComision <= 0 AndAlso _
                       det.Costo <= 0 AndAlso _
                       det.Comision <= 0 AndAlso _
                       p_ValidaNuloVacio_Cadena(det.OrdenFabricacion) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(det.Lote) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(det.UnidadMedidaEmisor) = False AndAlso _
                       det.FechaCaducidad.ToString("yyyy-MM-dd") = "0001-01-01" AndAlso _
                       p_ValidaNuloVacio_Cadena(det.OrdenCompraCliente) = False AndAlso _
                       det.Item <= 0 Then
                            Else
                                ' These three start elements are opened once, followed by Exit
                                ' For, so a second non-empty line cannot open a duplicate wrapper.
                                ' They are closed by the three WriteEndElement calls after the
                                ' second loop.
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:Additionalsellingprice")
                                lExiste = True
                                Exit For
                            End If
                        Next

                        ' The second pass covers every line, including lines the first pass judged
                        ' empty. Such lines produce a Detail element that holds only evdaria:Item.
                        If lExiste Then
                            For Each det In comprobante.ComprobanteDetalle
                                .WriteStartElement("evdaria:Detail")
                                ' Item is the only child written without a condition, so each
                                ' Detail can be matched to its line number.
                                p_WriteElementString(writer, det.Item, "evdaria:Item", "Item", "C")

                                ' Numeric children are skipped when zero or negative, the same
                                ' test the first pass used to call a line empty.
                                If det.BaseComision > 0 Then
                                    p_WriteElementString(writer, det.BaseComision, "evdaria:BasedCommission", "BaseComision", "C")
                                End If

                                If det.Costo > 0 Then
                                    p_WriteElementString(writer, det.Costo, "evdaria:Cost", "Costo", "C")
                                End If

                                If det.Comision > 0 Then
                                    p_WriteElementString(writer, det.Comision, "evdaria:Commission", "Comision", "C")
                                End If

                                ' The price is written as an element with a currencyID attribute
                                ' taken from the comprobante's Moneda, which is shared by all
                                ' lines. Its text is the decimal-formatted amount.
                                If det.PrecioVentaItem > 0 Then
                                    .WriteStartElement("evdaria:PriceAmountItem")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                    p_WriteValues(writer, oObtenNumero.f_transformar_decimales(det.PrecioVentaItem), "Monto", "C")
                                    .WriteEndElement()
                                End If

                                ' Text children are written only when p_ValidaNuloVacio_Cadena
                                ' reports a value, the inverse of the first-pass test.
                                If p_ValidaNuloVacio_Cadena(det.Lote) Then
                                    p_WriteElementStringNulo(writer, det.Lote, "evdaria:Lote", "Lote", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(det.OrdenFabricacion) Then
                                    p_WriteElementStringNulo(writer, det.OrdenFabricacion, "evdaria:ManufacturingOrder", "OrdenFabricacion", "C")
                                End If

                                ' The presence of BultoUnidad decides the whole packages element:
                                ' Bulto becomes its text and BultoUnidad its UnitCode attribute. A
                                ' Bulto of zero is still written when the unit is present.
                                If p_ValidaNuloVacio_Cadena(det.BultoUnidad) Then
                                    .WriteStartElement("evdaria:packages")
                                    p_WriteAtributotString(writer, det.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                    p_WriteValues(writer, oObtenNumero.f_transformar_decimales(det.Bulto), "Bulto", "M")
                                    .WriteEndElement()
                                End If

                                ' The discount percentage is nested inside an AllowanceCharge
                                ' wrapper as MultiplierFactorNumeric, not written directly under
                                ' Detail.
                                If det.PorcentajeDescuento > 0 Then
                                    .WriteStartElement("evdaria:AllowanceCharge")
                                    p_WriteElementString(writer, det.PorcentajeDescuento, "evdaria:MultiplierFactorNumeric", "PorcentajeDescuento", "C")
                                    .WriteEndElement()
                                End If

                                If det.PesoNeto > 0 Then
                                    p_WriteElementString(writer, det.PesoNeto, "evdaria:NetWT", "PesoNeto", "C")
                                End If

                                If det.ImporteBrutoItem > 0 Then
                                    p_WriteElementString(writer, det.ImporteBrutoItem, "evdaria:GrossAmountItem", "ImporteBrutoItem", "C")

                                End If

                                If p_ValidaNuloVacio_Cadena(det.CodigoAlmacenItem) Then
                                    p_WriteElementStringNulo(writer, det.CodigoAlmacenItem, "evdaria:StockCode", "CodigoAlmacenItem", "C")

                                End If

                                If p_ValidaNuloVacio_Cadena(det.UnidadMedidaEmisor) Then
                                    p_WriteElementStringNulo(writer, det.UnidadMedidaEmisor, "evdaria:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                                End If

                                ' An unset DateTime formats as "0001-01-01", so this comparison
                                ' skips lines without an expiry date. Set dates are written as
                                ' yyyy-MM-dd.
                                If det.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                    p_WriteElementString(writer, det.FechaCaducidad.ToString("yyyy-MM-dd"), "evdaria:Expirydate", "FechaCaducidad", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(det.Sku) Then
                                    p_WriteElementStringNulo(writer, det.Sku, "evdaria:Sku", "Sku", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(det.OrdenCompraCliente) Then
                                    p_WriteElementStringNulo(writer, det.OrdenCompraCliente, "evdaria:CustomerPurchaseOrder", "OrdenCompraCliente", "C")
                                End If

                                ' The free description goes out as CDATA, so characters such as <
                                ' or & in it need no escaping.
                                If p_ValidaNuloVacio_Cadena(det.GlosaLibreDescripcion) Then
                                    .WriteStartElement("evdaria:GlosaLibreDescripcion")
                                    p_WriteCData(writer, det.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                    .WriteEndElement()
                                End If
                                ' Closes this line's Detail. Every child above is opened and
                                ' closed inside its own If, so the writer is back at Detail depth
                                ' here.
                                .WriteEndElement() 'FIN DETALLE FACTURACION

                            Next

                            ' These three closes match the three opens in the first pass and run
                            ' only when lExiste is True.
                            .WriteEndElement() 'FIN Additionalsellingprice FACTURACION
                            .WriteEndElement() 'FIN ExtensionContent FACTURACION
                            .WriteEndElement() 'FIN UBLExtension FACTURACION
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes an evdaria:AdditionalRound extension holding one PayableAmount: the first entry in
    ''' comprobante.redondeo whose TotalAPagar is positive. A null or empty list, or one with no
    ''' positive amount, writes nothing.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_redondeo"

        Try
            With writer

                If Not (comprobante.redondeo Is Nothing) Then

                    If comprobante.redondeo.Count > 0 Then
                        For Each red In comprobante.redondeo
                            ' Example: amounts 0, 12.5 and 3 give one element with 12.5. The zero
                            ' is skipped, and Exit For drops the 3.
                            If red.TotalAPagar > 0 Then
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("evdaria:AdditionalRound")
                                .WriteStartElement("evdaria:round")
                                p_WriteElementString(writer, red.TotalAPagar, "evdaria:PayableAmount", "TotalAPagar", "C")

                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()

                                ' Leaving here means at most one rounding extension is ever
                                ' written, whatever the list holds.
                                Exit For
                            End If
                        Next
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes an evdaria:AdditionalInformationEVDARIA extension carrying the comprobante's Network
    ''' value inside an EVDARIACustomer element. It is skipped when Network is Nothing or its text
    ''' is empty.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_EVDARIA"
        Try
            If comprobante.Network IsNot Nothing Then
                ' The test is on ToString() with no trim, so a value made only of spaces still
                ' produces the element.
                If comprobante.Network.ToString() <> "" Then
                    With writer

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationEVDARIA")
                        .WriteStartElement("evdaria:EVDARIACustomer")
                        p_WriteElementString(writer, comprobante.Network, "evdaria:Network", "Network", "C")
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
    ''' Writes an evdaria:AdditionalInformationCustomer extension whose MailCopy/CopyRecipient holds
    ''' CorreoJsonTercero. It writes nothing when that field has no value.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ReceptorOpcionales"
        Try
            If p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) Then
                With writer

                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationCustomer")
                    .WriteStartElement("evdaria:MailCopy")
                    .WriteStartElement("evdaria:CopyRecipient")
                    ' Written as CDATA, so the address text, which may hold several addresses or
                    ' JSON, keeps any markup characters without escaping. Five elements are open
                    ' here, matched by the five closes below.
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

    ''' <summary>
    ''' Writes an evdaria:AdditionalInformationComex extension when the comprobante has at least one
    ''' foreign-trade entry. The header and detail helpers fill its content between the wrapper's
    ''' opening and closing.
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ComercioExterior"
        Try
            With writer


                If Not (comprobante.ComercioExterior Is Nothing) Then
                    If comprobante.ComercioExterior.Count >= 1 Then

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationComex")

                        ' The header helper gets the whole comprobante, while the detail helper
                        ' gets the line items rather than the ComercioExterior list. Both must
                        ' leave the writer at the depth they found it, or the three closes below
                        ' end the wrong elements.
                        p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)
                        p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)

                        .WriteEndElement() 'FIN AdditionalInformationComex
                        .WriteEndElement() 'FIN ExtensionContent
                        ' Closes ext:UBLExtension.
                        .WriteEndElement()

                    End If

                End If


            End With

        Catch ex As Exception
            ' A failure inside either helper is caught here too, so its message ends up wrapped
            ' again behind this routine's "|Proc;" prefix.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes an evdaria:AdditionalInformationGrilla extension with a Linea element for each grid
    ''' row that has a description or a value. Rows with neither are skipped.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComprobante"
        Try
            If comprobante.ComprobanteGrilla IsNot Nothing Then
                If comprobante.ComprobanteGrilla.Count > 0 Then
                    With writer
                        'Inicio UBLExtension
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        ' The wrapper opens as soon as the list is non-empty, before any row is
                        ' checked. If every row is blank, an empty AdditionalInformationGrilla is
                        ' still written.
                        .WriteStartElement("evdaria:AdditionalInformationGrilla")

                        'nueva seccion
                        For i = 0 To comprobante.ComprobanteGrilla.Count - 1

                            ' Or instead of AndAlso: one filled field is enough. Example: rows
                            ' ("Obs", "x") and ("", "") give one Linea, and a row ("Obs", "") also
                            ' gives one.
                            If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(i).Descripcion) = True Or _
                               p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(i).valor) = True Then

                                .WriteStartElement("evdaria:Linea")
                                ' Both children are written once a row qualifies, even when one of
                                ' the two fields is empty. How an empty field comes out depends on
                                ' p_WriteElementString.
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(i).Descripcion, "evdaria:Description", "Descripcion", "C")
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(i).valor, "evdaria:Value", "valor", "C")
                                .WriteEndElement()
                            End If


                        Next

                        'fin nueva seccion
                        .WriteEndElement() 'FIN AdditionalInformationGrilla
                        .WriteEndElement() ' FIN ExtensionContent 
                        .WriteEndElement() 'FIN UBLExtension 
                    End With

                End If
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes an evdaria:AdditionalInformationhealth extension from comprobante.Salud, with one
    ''' child per filled field. Nothing is written when Salud is Nothing or all 29 checked fields
    ''' are empty.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Salud"
        Try

            If comprobante.Salud IsNot Nothing Then
                ' The With block sets up the short field references for the gate below. The writes
                ' inside use the full comprobante.Salud path because the inner With switches to
                ' the writer.
                With comprobante.Salud
                    ' The section opens only if at least one of these fields has a value.
                    If p_ValidaNuloVacio_Cadena(.CartaGarantia) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Empresa) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.OAM) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.OrdenAtencion) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Paciente) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Poliza) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Titular) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Vigencia) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Concepto) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Liquidacion) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Habitacion) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Codigo) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.OrdenServicio) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Expediente) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.ModalidadPago) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.VigenciaOa) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.TotalBruto) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.PagoPaciente) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.CopagoVariable) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Cobertura) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Aseguradora) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Historia) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Coaseguro) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Medico) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Consultorio) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Usuario) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.Transaccion) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.FechaCita) = False AndAlso _
                       p_ValidaNuloVacio_Cadena(.CodigoAsegurado) = False Then
                    Else
                        'Inicio UBLExtension
                        With writer

                            ' Each field in the gate above has its own conditional write in this
                            ' block. A new health field needs both a term in the gate and a write
                            ' here, or it is either never written or can never open the section on
                            ' its own.
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:AdditionalInformationhealth")


                            ' Business, Patient, Holder and Insurance hold names and are written
                            ' as CDATA. The other fields are plain element text.
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Empresa) Then
                                .WriteStartElement("evdaria:Business")
                                p_WriteCData(writer, comprobante.Salud.Empresa, "Empresa", "C")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Paciente) Then
                                .WriteStartElement("evdaria:Patient")
                                p_WriteCData(writer, comprobante.Salud.Paciente, "Paciente", "C")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Titular) Then
                                .WriteStartElement("evdaria:Holder")
                                p_WriteCData(writer, comprobante.Salud.Titular, "Titular", "C")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CartaGarantia) Then
                                ' The elements follow this fixed order, not the order of the gate.
                                ' Moving a block changes the position of that element in the
                                ' output.
                                p_WriteElementString(writer, comprobante.Salud.CartaGarantia, "evdaria:Guarantee", "CartaGarantia", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Poliza) Then
                                p_WriteElementString(writer, comprobante.Salud.Poliza, "evdaria:Policy", "Poliza", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OAM) Then
                                p_WriteElementString(writer, comprobante.Salud.OAM, "evdaria:Oam", "OAM", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenAtencion) Then
                                p_WriteElementString(writer, comprobante.Salud.OrdenAtencion, "evdaria:CareOrder", "OrdenAtencion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Vigencia) Then
                                p_WriteElementString(writer, comprobante.Salud.Vigencia, "evdaria:Validity", "Vigencia", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Aseguradora) Then
                                .WriteStartElement("evdaria:Insurance")
                                p_WriteCData(writer, comprobante.Salud.Aseguradora, "Aseguradora", "C")
                                .WriteEndElement()
                            End If


                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Historia) Then
                                p_WriteElementString(writer, comprobante.Salud.Historia, "evdaria:ClinicHistory", "Historia", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Coaseguro) Then
                                p_WriteElementString(writer, comprobante.Salud.Coaseguro, "evdaria:Coinsurance", "Coaseguro", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Medico) Then
                                p_WriteElementString(writer, comprobante.Salud.Medico, "evdaria:Doctor", "Medico", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Consultorio) Then
                                p_WriteElementString(writer, comprobante.Salud.Consultorio, "evdaria:Office", "Consultorio", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Usuario) Then
                                p_WriteElementString(writer, comprobante.Salud.Usuario, "evdaria:User", "Usuario", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Transaccion) Then
                                p_WriteElementString(writer, comprobante.Salud.Transaccion, "evdaria:Transaction", "Transaccion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Liquidacion) Then
                                p_WriteElementString(writer, comprobante.Salud.Liquidacion, "evdaria:Liquidation", "Liquidacion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Concepto) Then
                                ' Concepto is written under the element name evdaria:Description.
                                p_WriteElementString(writer, comprobante.Salud.Concepto, "evdaria:Description", "Concepto", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Habitacion) Then
                                p_WriteElementString(writer, comprobante.Salud.Habitacion, "evdaria:Room", "Habitacion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Codigo) Then
                                p_WriteElementString(writer, comprobante.Salud.Codigo, "evdaria:Code", "Codigo", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenServicio) Then
                                p_WriteElementString(writer, comprobante.Salud.OrdenServicio, "evdaria:ServiceOrder", "OrdenServicio", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Expediente) Then
                                p_WriteElementString(writer, comprobante.Salud.Expediente, "evdaria:FileNumber", "Expediente", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.ModalidadPago) Then
                                p_WriteElementString(writer, comprobante.Salud.ModalidadPago, "evdaria:PaymentMethod", "ModalidadPago", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.VigenciaOa) Then
                                p_WriteElementString(writer, comprobante.Salud.VigenciaOa, "evdaria:PermanenceOrderAttention", "VigenciaOa", "C")
                            End If

                            ' Amounts such as TotalBruto, PagoPaciente and CopagoVariable are
                            ' strings here and are written as given, with no decimal formatting
                            ' like the one used for line prices.
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.TotalBruto) Then
                                p_WriteElementString(writer, comprobante.Salud.TotalBruto, "evdaria:TotalGrossAmount", "TotalBruto", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.PagoPaciente) Then
                                p_WriteElementString(writer, comprobante.Salud.PagoPaciente, "evdaria:PatientPaymentAmount", "PagoPaciente", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CopagoVariable) Then
                                p_WriteElementString(writer, comprobante.Salud.CopagoVariable, "evdaria:VariableCopayment", "CopagoVariable", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Cobertura) Then
                                p_WriteElementString(writer, comprobante.Salud.Cobertura, "evdaria:Coberage", "Cobertura", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.FechaCita) Then
                                p_WriteElementString(writer, comprobante.Salud.FechaCita, "evdaria:AppointmentDate", "FechaCita", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) Then
                                p_WriteElementString(writer, comprobante.Salud.CodigoAsegurado, "evdaria:SecuredCode", "CodigoAsegurado", "C")
                            End If

                            .WriteEndElement() 'FIN AdditionalInformationhealth
                            .WriteEndElement() ' FIN ExtensionContent 
                            .WriteEndElement() 'FIN UBLExtension 

                        End With
                    End If
                End With
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a cac:OrderReference with the purchase-order number as cbc:ID. It writes nothing when
    ''' NroOrdenCompra is Nothing, empty or only spaces.
    ''' </summary>
    Private Sub p_Genera_OrderReference(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_OrderReference"

        ' Worked out before the Try, from the trimmed order number, so a whitespace-only value
        ' writes no element at all.
        Dim lGeneraLista As Boolean = False

        If (comprobante.NroOrdenCompra IsNot Nothing) Then
            If comprobante.NroOrdenCompra.Trim() <> "" Then lGeneraLista = True
        End If

        ' Only the writing is covered by the Catch. The check above raises nothing for a null
        ' value because it tests for Nothing first.
        Try
            With writer
                If lGeneraLista Then
                    .WriteStartElement("cac:OrderReference")
                    ' This second check repeats the one above. Any value that reached this point
                    ' has text after trimming, so cbc:ID is written whenever the parent is.
                    If p_ValidaNuloVacio_Cadena(comprobante.NroOrdenCompra) Then
                        p_WriteElementStringNulo(writer, comprobante.NroOrdenCompra, "cbc:ID", "OrdenCompra", "C")
                    End If
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

End Class

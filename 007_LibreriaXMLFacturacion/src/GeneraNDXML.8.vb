' Writes optional UBL extension blocks for an ENComprobante into an XmlTextWriter: item
' selling-price details, rounding amounts, an EVDARIA network code, a copy recipient,
' foreign-trade data, a free-form grid and health-care data. Each method looks at one part of the
' comprobante. Only when that part holds something to write does it open ext:UBLExtension,
' ext:ExtensionContent and a block element, write the children and then close all three, so the
' writer ends at the nesting depth it started at. Every method first stores its own name in the
' shared _strGrupo field. Its catch then rethrows any failure as a new Exception whose message is
' "|Proc;", that name, " Motivo;" and the original message. Child values go through the p_Write*
' helpers of the class, with the source field name passed alongside each XML name.
#Region "Imports"

Imports Libreria.XML.Facturacion.FuncionesGlobales
Imports log4net

Imports Libreria.XML.Facturacion.ModUtil
Imports Libreria.XML.Facturacion.Constantes
Imports Libreria.XML.Facturacion.ModEnumeraciones


#End Region

Partial Public Class GeneraNDXML
#Region "Prioridad 1"


    ''' <summary>
    ''' Emits sac:Additionalsellingprice with one sac:Detail per detail line, but only when at least
    ''' one line passes the check below. A Nothing or empty ComprobanteDetalle produces no output.
    ''' </summary>
    Private Sub p_Genera_PrecioVentaItem(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is shared by every method of the class; it is set first so the catch can name
        ' this method, and it keeps this value after return until another method overwrites it.
        _strGrupo = "p_Genera_PrecioVentaItem"
        ' One ProcesaFactura instance formats PrecioVentaItem and Bulto through
        ' f_transformar_decimales; the other numbers in a detail are written as CStr text.
        Dim loProcesaFactura As New ProcesaFactura
        Try
            ' Set by the scan loop when a qualifying line is found. The writing loop and the three
            ' closing calls both depend on it, which keeps the opens and closes paired.
            Dim lbExisteDetalle As Boolean = False
            With writer
                If Not comprobante.ComprobanteDetalle Is Nothing Then
                    If comprobante.ComprobanteDetalle.Count > 0 Then
                        For Each lDetalle As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                            ' The negated AndAlso chain is true when any one field is set: a text
                            ' field for which p_ValidaNuloVacio_Cadena returns True, a number
                            ' above zero, or a FechaCaducidad other than the default Date, which
                            ' formats as 0001-01-01. Item is not part of the test, so a line
                            ' carrying only an Item number does not open the block. Example: line
                            ' A has everything empty and line B has PesoNeto 2.5; A fails, B
                            ' passes, and the wrappers are opened while on B.
                            If Not (p_ValidaNuloVacio_Cadena(lDetalle.GlosaLibreDescripcion) = False AndAlso
                                p_ValidaNuloVacio_Cadena(lDetalle.Sku) = False AndAlso
                                lDetalle.PrecioVentaItem <= 0 AndAlso
                                lDetalle.PesoNeto <= 0 AndAlso
                                lDetalle.ImporteBrutoItem <= 0 AndAlso
                                p_ValidaNuloVacio_Cadena(lDetalle.CodigoAlmacenItem) = False AndAlso
                                p_ValidaNuloVacio_Cadena(lDetalle.BultoUnidad) = False AndAlso
                                lDetalle.Bulto <= 0 AndAlso
                                lDetalle.PorcentajeDescuento <= 0 AndAlso
                                lDetalle.BaseComision <= 0 AndAlso
                                lDetalle.Costo <= 0 AndAlso
                                lDetalle.Comision <= 0 AndAlso
                                p_ValidaNuloVacio_Cadena(lDetalle.OrdenFabricacion) = False AndAlso
                                p_ValidaNuloVacio_Cadena(lDetalle.Lote) = False AndAlso
                                p_ValidaNuloVacio_Cadena(lDetalle.UnidadMedidaEmisor) = False AndAlso
                                lDetalle.FechaCaducidad.ToString("yyyy-MM-dd") = "0001-01-01" AndAlso
                                p_ValidaNuloVacio_Cadena(lDetalle.OrdenCompraCliente) = False) Then
                                ' The wrappers are opened inside the scan loop, and Exit For stops
                                ' it at the first match, so they are written exactly once however
                                ' many lines qualify.
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:Additionalsellingprice")
                                lbExisteDetalle = True
                                Exit For
                            End If
                        Next

                        If lbExisteDetalle = True Then
                            ' Every detail line is written here, including lines that failed the
                            ' scan test. In the example above, line A still yields a sac:Detail
                            ' holding only cbc:Item.
                            For Each lDetalle As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                                .WriteStartElement("sac:Detail")
                                ' Item is the only child written unconditionally. Each later child
                                ' is skipped when its field is zero or below, fails
                                ' p_ValidaNuloVacio_Cadena, or holds the default date, and the
                                ' children keep this fixed order.
                                p_WriteElementString(writer, CStr(lDetalle.Item), "cbc:Item", "Item", "C")
                                If lDetalle.BaseComision > 0 Then
                                    p_WriteElementString(writer, CStr(lDetalle.BaseComision), "cbc:BasedCommission", "BaseComision", "C")
                                End If
                                If lDetalle.Costo > 0 Then
                                    p_WriteElementString(writer, CStr(lDetalle.Costo), "cbc:Cost", "Costo", "C")
                                End If
                                If lDetalle.Comision > 0 Then
                                    p_WriteElementString(writer, CStr(lDetalle.Comision), "cbc:Commission", "Comision", "C")
                                End If

                                ' PrecioVentaItem is the only detail amount written with a
                                ' currency attribute and through f_transformar_decimales.
                                If lDetalle.PrecioVentaItem > 0 Then
                                    .WriteStartElement("cbc:PriceAmountItem")
                                    ' currencyID comes from the comprobante-level Moneda, so all
                                    ' item prices share one currency. It has to be written right
                                    ' after the start element, because an XmlTextWriter rejects
                                    ' attributes once content has been written.
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                    p_WriteValues(writer, loProcesaFactura.f_transformar_decimales(lDetalle.PrecioVentaItem), "Monto", "C")
                                    .WriteEndElement()
                                End If

                                If p_ValidaNuloVacio_Cadena(lDetalle.Lote) = True Then
                                    p_WriteElementStringNulo(writer, lDetalle.Lote, "cbc:Lote", "Lote", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(lDetalle.OrdenFabricacion) = True Then
                                    p_WriteElementStringNulo(writer, lDetalle.OrdenFabricacion, "cbc:ManufacturingOrder", "OrdenFabricacion", "C")
                                End If

                                ' A Bulto of zero or less writes nothing even when BultoUnidad is
                                ' set, because the unit only appears as an attribute of the
                                ' packages element.
                                If lDetalle.Bulto > 0 Then
                                    If p_ValidaNuloVacio_Cadena(lDetalle.BultoUnidad) = True Then
                                        .WriteStartElement("cbc:packages")
                                        p_WriteAtributotString(writer, lDetalle.BultoUnidad, "UnitCode", "BultoUnidad", "M")
                                        p_WriteValues(writer, loProcesaFactura.f_transformar_decimales(lDetalle.Bulto), "Bulto", "M")
                                        .WriteEndElement()
                                    Else
                                        ' Without a unit, the same cbc:packages name is written as
                                        ' a plain element holding the formatted quantity.
                                        p_WriteElementString(writer, loProcesaFactura.f_transformar_decimales(lDetalle.Bulto), "cbc:packages", "Bulto", "C")
                                    End If
                                End If

                                ' The percentage gets its own cac:AllowanceCharge inside the
                                ' detail and is written as CStr text, not through
                                ' f_transformar_decimales.
                                If lDetalle.PorcentajeDescuento > 0 Then
                                    .WriteStartElement("cac:AllowanceCharge")
                                    p_WriteElementString(writer, CStr(lDetalle.PorcentajeDescuento), "cbc:MultiplierFactorNumeric", "PorcentajeDescuento", "C")
                                    .WriteEndElement()
                                End If

                                If lDetalle.PesoNeto > 0 Then
                                    p_WriteElementString(writer, CStr(lDetalle.PesoNeto), "cbc:NetWT", "PesoNeto", "C")
                                End If
                                If lDetalle.ImporteBrutoItem > 0 Then
                                    p_WriteElementString(writer, CStr(lDetalle.ImporteBrutoItem), "cbc:GrossAmountItem", "ImporteBrutoItem", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(lDetalle.CodigoAlmacenItem) = True Then
                                    p_WriteElementStringNulo(writer, lDetalle.CodigoAlmacenItem, "cbc:StockCode", "CodigoAlmacenItem", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(lDetalle.UnidadMedidaEmisor) = True Then
                                    p_WriteElementStringNulo(writer, lDetalle.UnidadMedidaEmisor, "cbc:UnitCommercialCode", "UnidadMedidaEmisor", "C")
                                End If
                                ' The default Date value means no expiry date; any other date is
                                ' written in yyyy-MM-dd form.
                                If lDetalle.FechaCaducidad.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, lDetalle.FechaCaducidad.ToString("yyyy-MM-dd"), "cbc:Expirydate", "FechaCaducidad", "C")
                                If p_ValidaNuloVacio_Cadena(lDetalle.Sku) = True Then
                                    p_WriteElementStringNulo(writer, lDetalle.Sku, "cbc:Sku", "Sku", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(lDetalle.OrdenCompraCliente) = True Then
                                    p_WriteElementStringNulo(writer, lDetalle.OrdenCompraCliente, "cbc:CustomerPurchaseOrder", "OrdenCompraCliente", "C")
                                End If

                                ' The free description goes into a CDATA section inside
                                ' cbc:GlosaLibreDescripcion and is the last child of each detail.
                                If p_ValidaNuloVacio_Cadena(lDetalle.GlosaLibreDescripcion) = True Then
                                    .WriteStartElement("cbc:GlosaLibreDescripcion")
                                    p_WriteCData(writer, lDetalle.GlosaLibreDescripcion, "GlosaLibreDescripcion", "C")
                                    .WriteEndElement()
                                End If
                                .WriteEndElement() 'sac:Detail
                            Next
                            ' These three closes mirror the three opens inside the scan loop and
                            ' run only when lbExisteDetalle is True.
                            .WriteEndElement() 'sac:Additionalsellingprice
                            .WriteEndElement() 'ext:ExtensionContent
                            .WriteEndElement() 'ext:UBLExtension
                        End If
                    End If
                End If

            End With
        Catch ex As Exception
            ' Only the message text of the caught exception is carried into the new one, prefixed
            ' with the method name kept in _strGrupo.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes sac:AdditionalRound with one sac:round per ENRedondeo whose MontoRedondeo and
    ''' TotalAPagar are both above zero; entries that fail this are skipped. A Nothing or empty list
    ''' writes nothing.
    ''' </summary>
    Private Sub p_Genera_redondeo(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_redondeo"
        Try
            Dim lbExisteRedondeo As Boolean = False

            With writer
                If Not comprobante.redondeo Is Nothing Then
                    If comprobante.redondeo.Count > 0 Then
                        ' This first pass only decides whether any entry qualifies, so the
                        ' wrappers are never opened for a list in which every entry would be
                        ' skipped.
                        For Each lRedondeo As ENRedondeo In comprobante.redondeo
                            If lRedondeo.MontoRedondeo > 0 And lRedondeo.TotalAPagar > 0 Then
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:AdditionalRound")
                                lbExisteRedondeo = True
                                Exit For
                            End If
                        Next
                        If lbExisteRedondeo = True Then
                            For Each lRedondeo As ENRedondeo In comprobante.redondeo
                                ' The scan test is repeated here to filter entries. Example:
                                ' entries (0.02, 100.00) and (0, 50.00) open the block on the
                                ' first entry and write a single sac:round for it; the second has
                                ' MontoRedondeo 0 and is left out.
                                If lRedondeo.MontoRedondeo > 0 And lRedondeo.TotalAPagar > 0 Then
                                    .WriteStartElement("sac:round")
                                    ' Both amounts are written as CStr text of the stored values,
                                    ' with no currency attribute.
                                    p_WriteElementString(writer, CStr(lRedondeo.MontoRedondeo), "cbc:PayableRoundingAmount", "MontoRedondeo", "C")
                                    p_WriteElementString(writer, CStr(lRedondeo.TotalAPagar), "cbc:PayableAmount", "TotalAPagar", "C")
                                    .WriteEndElement()
                                End If

                            Next
                            .WriteEndElement() 'sac:AdditionalRound
                            .WriteEndElement() 'ext:ExtensionContent
                            .WriteEndElement() 'ext:UBLExtension
                        End If
                    End If
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes Network under sac:AdditionalInformationEVDARIA/sac:EVDARIACustomer when it is not
    ''' Nothing and its ToString() is not empty.
    ''' </summary>
    Private Sub p_Genera_EVDARIA(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_EVDARIA"
        Try
            If Not comprobante.Network Is Nothing Then
                ' The Nothing check has to come first; calling ToString() on Nothing raises a
                ' NullReferenceException, which the catch would rethrow.
                If comprobante.Network.ToString() <> "" Then
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationEVDARIA")
                        .WriteStartElement("sac:EVDARIACustomer")
                        p_WriteElementString(writer, comprobante.Network, "cbc:Network", "Network", "C")
                        ' Four closes, innermost first, balance the four starts above.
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
    ''' Writes CorreoJsonTercero as CDATA five levels deep, under
    ''' sac:AdditionalInformationCustomer/sac:MailCopy/cbc:CopyRecipient. This happens only when
    ''' p_ValidaNuloVacio_Cadena returns True for it.
    ''' </summary>
    Private Sub p_Genera_ReceptorOpcionales(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ReceptorOpcionales"
        Try
            With writer
                If p_ValidaNuloVacio_Cadena(comprobante.CorreoJsonTercero) = True Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("sac:AdditionalInformationCustomer")
                    .WriteStartElement("sac:MailCopy")
                    .WriteStartElement("cbc:CopyRecipient")
                    p_WriteCData(writer, comprobante.CorreoJsonTercero, "CorreoJsonTercero", "C")
                    ' Five closes, innermost first, balance the five starts above.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Opens cac:AdditionalInformationComex when ComercioExterior has at least one entry, then
    ''' fills it by calling the header helper and then the detail helper, which write into the open
    ''' block.
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_ComercioExterior"
        Try
            With writer
                If Not comprobante.ComercioExterior Is Nothing Then
                    ' The gate is the count of ComercioExterior, while the detail helper receives
                    ' ComprobanteDetalle. The block is opened as soon as the first list has one
                    ' entry, whatever the detail list holds.
                    If Not comprobante.ComercioExterior.Count < 1 Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalInformationComex")

                        ' The header call comes before the detail call, so its output comes first
                        ' inside the block. Both calls must leave the writer at the depth they
                        ' found it, or the three closes below will not match.
                        p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)

                        p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)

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

#Region "Prioridad 2"


    ''' <summary>
    ''' Writes cac:AdditionalInformationGrilla with one sac:Linea per grid row that has a
    ''' description or a value.
    ''' </summary>
    Private Sub p_Genera_GrillaComprobante(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComprobante"
        Try
            If Not comprobante.ComprobanteGrilla Is Nothing Then
                If comprobante.ComprobanteGrilla.Count > 0 Then
                    With writer
                        ' The wrappers are opened as soon as the list has one row, before any row
                        ' is tested. A list whose rows all fail the test still yields an empty
                        ' AdditionalInformationGrilla element.
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalInformationGrilla")

                        For I As Integer = 0 To comprobante.ComprobanteGrilla.Count - 1
                            ' Or evaluates both checks, and a row passes if either one returns
                            ' True. Example: Descripcion set and valor empty passes; both
                            ' cbc:Description and cbc:Value are then written, with
                            ' p_WriteElementString receiving the empty value.
                            If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(I).Descripcion) Or p_ValidaNuloVacio_Cadena(comprobante.ComprobanteGrilla(I).valor) Then
                                .WriteStartElement("sac:Linea")
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(I).Descripcion, "cbc:Description", "Descripcion", "C")
                                p_WriteElementString(writer, comprobante.ComprobanteGrilla(I).valor, "cbc:Value", "valor", "C")
                                .WriteEndElement()
                            End If
                        Next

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
    ''' Writes cac:AdditionalInformationhealth with one child per Salud field for which
    ''' p_ValidaNuloVacio_Cadena returns True. Nothing is written when Salud is Nothing or the test
    ''' below fails.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Salud"
        Try
            If Not comprobante.Salud Is Nothing Then
                ' Inside this With, the dot refers to Salud, which the test below uses. The inner
                ' With writer rebinds the dot to the writer, so the writing code names each field
                ' as comprobante.Salud.Field.
                With comprobante.Salud
                    ' The health block is opened if any listed field has text, or if
                    ' CodigoAsegurado has text.
                    If Not (p_ValidaNuloVacio_Cadena(.CartaGarantia) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Empresa) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.OAM) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.OrdenAtencion) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Paciente) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Poliza) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Titular) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Vigencia) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Concepto) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Liquidacion) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Habitacion) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Codigo) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.OrdenServicio) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Expediente) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.ModalidadPago) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.VigenciaOa) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.TotalBruto) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.PagoPaciente) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.CopagoVariable) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Cobertura) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Aseguradora) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Historia) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Coaseguro) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Medico) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Consultorio) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Usuario) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Transaccion) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.FechaCita) = False) OrElse p_ValidaNuloVacio_Cadena(.CodigoAsegurado) Then
                        With writer
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("cac:AdditionalInformationhealth")
                            ' Children are written in this fixed order, which differs from the
                            ' order of the test. Empresa, Paciente, Titular and Aseguradora go
                            ' into CDATA sections; the rest are written as plain element text.
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Empresa) = True Then
                                .WriteStartElement("cbc:Business")
                                p_WriteCData(writer, comprobante.Salud.Empresa, "Empresa", "C")
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Paciente) = True Then
                                .WriteStartElement("cbc:Patient")
                                p_WriteCData(writer, comprobante.Salud.Paciente, "Paciente", "C")
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Titular) = True Then
                                .WriteStartElement("cbc:Holder")
                                p_WriteCData(writer, comprobante.Salud.Titular, "Titular", "C")
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CartaGarantia) = True Then
                                p_WriteElementString(writer, comprobante.Salud.CartaGarantia, "cbc:Guarantee", "CartaGarantia", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Poliza) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Poliza, "cbc:Policy", "Poliza", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OAM) = True Then
                                p_WriteElementString(writer, comprobante.Salud.OAM, "cbc:Oam", "OAM", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenAtencion) = True Then
                                p_WriteElementString(writer, comprobante.Salud.OrdenAtencion, "cbc:CareOrder", "OrdenAtencion", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Vigencia) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Vigencia, "cbc:Validity", "Vigencia", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Aseguradora) = True Then
                                .WriteStartElement("cbc:Insurance")
                                p_WriteCData(writer, comprobante.Salud.Aseguradora, "Aseguradora", "C")
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Historia) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Historia, "cbc:ClinicHistory", "Historia", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Coaseguro) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Coaseguro, "cbc:Coinsurance", "Coaseguro", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Medico) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Medico, "cbc:Doctor", "Medico", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Consultorio) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Consultorio, "cbc:Office", "Consultorio", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Usuario) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Usuario, "cbc:User", "Usuario", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Transaccion) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Transaccion, "cbc:Transaction", "Transaccion", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Liquidacion) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Liquidacion, "cbc:Liquidation", "Liquidacion", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Concepto) = True Then
                                ' Concepto is emitted under the name cbc:Description.
                                p_WriteElementString(writer, comprobante.Salud.Concepto, "cbc:Description", "Concepto", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Habitacion) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Habitacion, "cbc:Room", "Habitacion", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Codigo) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Codigo, "cbc:Code", "Codigo", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenServicio) = True Then
                                p_WriteElementString(writer, comprobante.Salud.OrdenServicio, "cbc:ServiceOrder", "OrdenServicio", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Expediente) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Expediente, "cbc:FileNumber", "Expediente", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.ModalidadPago) = True Then
                                p_WriteElementString(writer, comprobante.Salud.ModalidadPago, "cbc:PaymentMethod", "ModalidadPago", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.VigenciaOa) = True Then
                                p_WriteElementString(writer, comprobante.Salud.VigenciaOa, "cbc:PermanenceOrderAttention", "VigenciaOa", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.TotalBruto) = True Then
                                p_WriteElementString(writer, comprobante.Salud.TotalBruto, "cbc:TotalGrossAmount", "TotalBruto", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.PagoPaciente) = True Then
                                p_WriteElementString(writer, comprobante.Salud.PagoPaciente, "cbc:PatientPaymentAmount", "PagoPaciente", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CopagoVariable) = True Then
                                p_WriteElementString(writer, comprobante.Salud.CopagoVariable, "cbc:VariableCopayment", "CopagoVariable", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Cobertura) = True Then
                                p_WriteElementString(writer, comprobante.Salud.Cobertura, "cbc:Coberage", "Cobertura", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.FechaCita) = True Then
                                p_WriteElementString(writer, comprobante.Salud.FechaCita, "cbc:AppointmentDate", "FechaCita", "C")
                            End If
                            ' CodigoAsegurado is written last. A Salud with only this field set
                            ' still opens the block and yields just cbc:SecuredCode inside it.
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) = True Then
                                p_WriteElementString(writer, comprobante.Salud.CodigoAsegurado, "cbc:SecuredCode", "CodigoAsegurado", "C")
                            End If
                            ' Closes the health block, ExtensionContent and UBLExtension, in that
                            ' order.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If
                End With
            End If

        Catch ex As Exception
            ' As in the other methods, the rethrown message names this method through _strGrupo
            ' and carries only the original message text.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region


End Class

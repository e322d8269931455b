' Writes the invoice-line section of a UBL 2.1 XML invoice, one cac:InvoiceLine per detail record,
' at the current position of the XmlTextWriter it is given. For each line it writes the ID,
' quantity, line amount and reference price. It then hands detraction data and per-line taxes to
' sibling methods of this partial class, and writes the line's allowances and charges itself in
' between. Next it builds cac:Item, including sector-specific cac:AdditionalItemProperty entries
' produced by p_Genera_AdditionalItemProperty, and ends with cac:Price. Every block shares one
' writer, so each start element needs exactly one matching end before the next sibling begins, and
' the blocks must keep the UBL element sequence. Any failure is rethrown with the group name held
' in the class field _strGrupo.
Imports System.Xml
Imports log4net

Imports System.Math

Imports System.Security.Cryptography.X509Certificates

Imports Libreria.XML.Facturacion.util


Partial Public Class GeneraBXML_2_1

#Region "Generar documento Electronico"

    ''' <summary>
    ''' Appends one cac:InvoiceLine per entry of comprobanteDetalles. The invoice-level comprobante
    ''' supplies the currency written as currencyID on every amount element of the line. The writer
    ''' must be open and sitting where invoice lines belong; the method leaves it at the same
    ''' nesting depth when it returns normally.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter, comprobanteDetalles As List(Of ENComprobanteDetalle),
                                  comprobante As ENComprobante)
        ''''''''''''''''''''''''''''''
        _strGrupo = "p_Genera_Detalles"
        ''''''''''''''''''''''''''''''
        Dim objProcesaFactura As New ProcesaFactura

        ' The whole loop runs inside one Try, so a failure on any line aborts the remaining lines
        ' and leaves the already written elements open in the writer.
        Try

            ' xmlwriter and writer refer to the same object. Start and end calls are mixed between
            ' the two names, and they balance only because both point at one writer.
            Dim xmlwriter As XmlTextWriter
            xmlwriter = writer

            ' A Nothing list and an empty list both produce no invoice lines and raise no error.
            If Not comprobanteDetalles Is Nothing Then
                ' Each detail opens exactly one cac:InvoiceLine here and closes it at the very end
                ' of the loop body. Everything between must keep the UBL InvoiceLine child order:
                ' ID, Note, InvoicedQuantity, LineExtensionAmount, PricingReference,
                ' AllowanceCharge, TaxTotal, Item, Price.
                For Each ObjDetalle As ENComprobanteDetalle In comprobanteDetalles
                    'DETALLE
                    xmlwriter.WriteStartElement("cac:InvoiceLine") 'detalle i

                    'Línea i
                    p_WriteElementString(writer, ObjDetalle.Item, "cbc:ID", "Item", "M")
                    ' The note is the only optional child before the quantity; it is written
                    ' directly after cbc:ID to keep the schema order.
                    p_WriteElementString(writer, ObjDetalle.Nota, "cbc:Note", "Nota", "C")

                    ' The quantity element carries three attributes that identify the unit code
                    ' list; they must be written before p_WriteValues writes the element's text
                    ' content.
                    xmlwriter.WriteStartElement("cbc:InvoicedQuantity")
                    ' Attributes can only be added while the element's start tag is still open, so
                    ' every p_WriteAtributotString call comes before the value is written.
                    p_WriteAtributotString(writer, ObjDetalle.UnidadComercial, "unitCode", "CodigoUnidad", "M")
                    p_WriteAtributotString(writer, "UN/ECE rec 20", "unitCodeListID", "UN/ECE rec 20",
                                           "M")
                    p_WriteAtributotString(writer, "United Nations Economic Commission for Europe",
                                           "unitCodeListAgencyName", "United Nations Economic Commission for Europe",
                                           "M")
                    ' The raw quantity goes through ProcesaFactura.f_transformar_decimales rather
                    ' than a fixed two-decimal format like the amounts. One ProcesaFactura
                    ' instance serves all lines of the call.
                    p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(ObjDetalle.Cantidad), "Cantidad", "M")
                    ' Closes cbc:InvoicedQuantity.
                    xmlwriter.WriteEndElement()

                    ' The line total is rounded to two decimals and formatted with "#0.00", so 7.1
                    ' becomes "7.10" and 0.4 becomes "0.40" (the 0 before the point keeps a
                    ' leading zero).
                    xmlwriter.WriteStartElement("cbc:LineExtensionAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' Math.Round with no mode argument rounds midpoints to the even digit, so a
                    ' value exactly halfway between two cents goes to the even cent.
                    p_WriteValues(writer, Math.Round(ObjDetalle.Total, 2).ToString("#0.00"), "ValorTotalPorLinea",
                                  "M")
                    ' Closes cbc:LineExtensionAmount.
                    xmlwriter.WriteEndElement()

                    ' Three nested start elements (PricingReference, AlternativeConditionPrice,
                    ' PriceAmount) open here. PriceAmount is closed first; the other two are
                    ' closed together after PriceTypeCode.
                    xmlwriter.WriteStartElement("cac:PricingReference")
                    xmlwriter.WriteStartElement("cac:AlternativeConditionPrice")
                    ' The reference price uses the unit value that includes IGV, whereas cac:Price
                    ' at the end of the line uses ValorVentaUnitario.
                    xmlwriter.WriteStartElement("cbc:PriceAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' This value is also formatted by f_transformar_decimales rather than by
                    ' Math.Round and "#0.00".
                    p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(ObjDetalle.ValorVentaUnitarioIncIgv), "PrecioIgv",
                                  "M")
                    ' Closes cbc:PriceAmount so that cbc:PriceTypeCode becomes its sibling inside
                    ' AlternativeConditionPrice.
                    xmlwriter.WriteEndElement()
                    ' The price type code is qualified by the SUNAT catalog 16 list attributes
                    ' written before its value.
                    xmlwriter.WriteStartElement("cbc:PriceTypeCode")
                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                    p_WriteAtributotString(writer, "Tipo de Precio", "listName", "listName", "M")
                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo16", "listURI",
                                           "listName", "M")
                    ' CodigoTipoPrecio is written as given, with no check for an empty value.
                    p_WriteValues(writer, ObjDetalle.CodigoTipoPrecio, "CodigoTipoPrecio", "M")
                    ' These three ends close PriceTypeCode, AlternativeConditionPrice and
                    ' PricingReference, in that order.
                    xmlwriter.WriteEndElement()
                    xmlwriter.WriteEndElement()
                    ' The call that follows sits between PricingReference and the line's
                    ' allowances and charges. Anything it writes lands at that point of the
                    ' InvoiceLine.
                    xmlwriter.WriteEndElement()

                    ' linea según el PDF, no aparece como Descuento y Cargo
                    p_Genera_DetalleDetraccion(writer, ObjDetalle)

                    ' A line with no DescuentoCargoDetalle list skips the whole allowance/charge
                    ' section. Each entry in the list can produce one cac:AllowanceCharge.
                    If Not ObjDetalle.DescuentoCargoDetalle Is Nothing Then
                        ' Entries are written in list order, one cac:AllowanceCharge per entry
                        ' that passes the check below.
                        For Each ObjDescCargoDet As ENDescuentoCargoDetalle In ObjDetalle.DescuentoCargoDetalle
                            ' The checks are joined with Or, so the block is written when any one
                            ' of the three values passes p_ValidaNuloVacio, not only when all do.
                            ' IdComprobante is read from the line, not from the allowance entry.
                            If p_ValidaNuloVacio(ObjDetalle.IdComprobante) Or
                               p_ValidaNuloVacio(ObjDescCargoDet.Monto) Or
                               p_ValidaNuloVacio(ObjDescCargoDet.Indicador) Then
                                ' Inside the block, children follow the UBL AllowanceCharge order:
                                ' ChargeIndicator, AllowanceChargeReasonCode,
                                ' AllowanceChargeReason, MultiplierFactorNumeric, Amount,
                                ' BaseAmount.
                                xmlwriter.WriteStartElement("cac:AllowanceCharge")
                                xmlwriter.WriteStartElement("cbc:ChargeIndicator")
                                ' Only Indicador = 1 gives "true"; 0 and every other value give
                                ' "false".
                                If ObjDescCargoDet.Indicador = 1 Then
                                    p_WriteValues(writer, "true", "IndicadorDescuentoCargoDetalle", "M")
                                Else
                                    p_WriteValues(writer, "false", "IndicadorDescuentoCargoDetalle", "M")
                                End If
                                ' Closes cbc:ChargeIndicator.
                                xmlwriter.WriteEndElement()

                                ' The reason code is written only when CodigoAplicado passes the
                                ' check, and it is qualified by the catalog 53 list attributes.
                                If p_ValidaNuloVacio(ObjDescCargoDet.CodigoAplicado) Then
                                    xmlwriter.WriteStartElement("cbc:AllowanceChargeReasonCode")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "C")
                                    p_WriteAtributotString(writer, "Cargo/descuento", "listName", "Cargo/descuento", "C")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "listURI",
                                                   "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo53", "C")
                                    p_WriteValues(writer, ObjDescCargoDet.CodigoAplicado, "CodigoAplicado", "C")
                                    ' Closes cbc:AllowanceChargeReasonCode.
                                    xmlwriter.WriteEndElement()
                                End If
                                ' The free-text reason is likewise optional and is written after
                                ' the code.
                                If p_ValidaNuloVacio(ObjDescCargoDet.Descripcion) Then
                                    xmlwriter.WriteStartElement("cbc:AllowanceChargeReason")
                                    p_WriteValues(writer, ObjDescCargoDet.Descripcion, "MotivoDescuentoCargoDetalle",
                                                  "C")
                                    ' Closes cbc:AllowanceChargeReason.
                                    xmlwriter.WriteEndElement()
                                End If

                                ' The factor is taken from the entry's own Porcentaje when that is
                                ' positive; otherwise it falls back to the line's
                                ' PorcentajeDescuento. With PorcentajeDescuento = 10 and
                                ' Porcentaje = 5 the factor is 5; with Porcentaje = 0 it is 10.
                                If ObjDescCargoDet.Porcentaje > 0 Or ObjDetalle.PorcentajeDescuento > 0 Then
                                    ' factor starts at 0, and the two Ifs below assign it in
                                    ' order, so a later positive value overwrites an earlier one.
                                    Dim factor As Double = 0

                                    If ObjDetalle.PorcentajeDescuento > 0 Then
                                        factor = ObjDetalle.PorcentajeDescuento
                                    End If
                                    ' Assigned after the line percentage so that the entry's own
                                    ' percentage wins when both are positive.
                                    If ObjDescCargoDet.Porcentaje > 0 Then
                                        factor = CDbl(ObjDescCargoDet.Porcentaje)
                                    End If
                                    ' The outer If already guarantees at least one positive
                                    ' percentage, so this test passes whenever the block is
                                    ' reached. The element text comes from GenerarFactor, not from
                                    ' the raw percentage.
                                    If factor > 0 Then
                                        p_WriteElementString(writer, GenerarFactor(factor), "cbc:MultiplierFactorNumeric",
                                                             "PorcentajeDescuento", "C")
                                    End If
                                End If

                                ' The test is >= 0, so a zero amount is still written as "0.00";
                                ' only a negative Monto omits cbc:Amount.
                                If ObjDescCargoDet.Monto >= 0 Then
                                    xmlwriter.WriteStartElement("cbc:Amount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID",
                                                           "CodigoMonedaDescuentoCargoDetalle", "M")
                                    ' Rounded to two decimals and formatted with "#0.00", the same
                                    ' way as LineExtensionAmount.
                                    p_WriteValues(writer, Math.Round(ObjDescCargoDet.Monto, 2).ToString("#0.00"), "MontoDescuentoCargoDetalle",
                                                  "M")
                                    ' Closes cbc:Amount.
                                    xmlwriter.WriteEndElement()
                                End If

                                ' BaseAmount needs a strictly positive value, so a zero base is
                                ' left out, unlike Amount.
                                If ObjDescCargoDet.MontoBase > 0 Then
                                    xmlwriter.WriteStartElement("cbc:BaseAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMonedaMontoBase", "C")
                                    p_WriteValues(writer, Math.Round(ObjDescCargoDet.MontoBase, 2).ToString("#0.00"), "MontoBase", "C")
                                    ' Closes cbc:BaseAmount.
                                    xmlwriter.WriteEndElement()
                                End If

                                ' Must run once for every AllowanceCharge opened above; it closes
                                ' the block for this entry before the next one starts.
                                xmlwriter.WriteEndElement() 'cac:AllowanceCharge
                            End If
                        Next
                    End If

                    'tributos del ítem
                    p_Genera_ImpuestoDetalles(writer, ObjDetalle.ComprobanteDetalleImpuestos, comprobante, ObjDetalle)

                    ''''''''''''''''''''''''''''
                    xmlwriter.WriteStartElement("cac:Item")
                    'OPCIONAL
                    If p_ValidaNuloVacio_Cadena(ObjDetalle.Descripcion) Then
                        ' The main description is trimmed and written as CDATA, so characters such
                        ' as & or < stay literal without escaping.
                        xmlwriter.WriteStartElement("cbc:Description")
                        ' The call is reached only after p_ValidaNuloVacio_Cadena has passed,
                        ' which keeps Trim from running on a value that check rejects.
                        p_WriteCData(writer, ObjDetalle.Descripcion.Trim.ToString, "Descripcion", "M")
                        xmlwriter.WriteEndElement()
                    End If
                    ' Each extra description becomes its own cbc:Description sibling after the
                    ' main one. Entries that fail the check are skipped one by one, so the
                    ' remaining entries are still written.
                    If Not ObjDetalle.MultiDescripcion Is Nothing Then
                        ' A list with zero entries is skipped just like a Nothing list.
                        If ObjDetalle.MultiDescripcion.Count > 0 Then
                            ' Entries keep their list order in the output.
                            For Each ObjMultiDesc As String In ObjDetalle.MultiDescripcion
                                ' The per-entry check skips blank entries without stopping the
                                ' loop.
                                If p_ValidaNuloVacio_Cadena(ObjMultiDesc) Then
                                    xmlwriter.WriteStartElement("cbc:Description")
                                    ' Extra descriptions are trimmed like the main description.
                                    p_WriteCData(writer, ObjMultiDesc.Trim.ToString, "Descripcion",
                                                 "C")
                                    ' Closes this extra cbc:Description.
                                    xmlwriter.WriteEndElement()
                                End If
                            Next
                        End If
                    End If

                    ' AdditionalInformation is written as CDATA without Trim, unlike the
                    ' descriptions, so surrounding spaces are kept.
                    If p_ValidaNuloVacio_Cadena(ObjDetalle.InformacionAdicional) Then
                        ' Must follow all cbc:Description elements and come before BrandName to
                        ' keep the UBL Item order.
                        xmlwriter.WriteStartElement("cbc:AdditionalInformation")
                        p_WriteCData(writer, ObjDetalle.InformacionAdicional, "InformacionAdicional",
                                     "C")
                        ' Closes cbc:AdditionalInformation.
                        xmlwriter.WriteEndElement()
                    End If

                    ' Brand is optional and written as CDATA.
                    If p_ValidaNuloVacio_Cadena(ObjDetalle.Marca) Then
                        ' Must come after AdditionalInformation and before ModelName in the Item
                        ' sequence.
                        xmlwriter.WriteStartElement("cbc:BrandName")
                        p_WriteCData(writer, ObjDetalle.Marca, "Marca", "C")
                        ' Closes cbc:BrandName.
                        xmlwriter.WriteEndElement()
                    End If

                    ' Model is optional and written as CDATA.
                    If p_ValidaNuloVacio_Cadena(ObjDetalle.Modelo) Then
                        ' Must come after BrandName and before SellersItemIdentification in the
                        ' Item sequence.
                        xmlwriter.WriteStartElement("cbc:ModelName")
                        p_WriteCData(writer, ObjDetalle.Modelo, "Modelo", "C")
                        ' Closes cbc:ModelName.
                        xmlwriter.WriteEndElement()
                    End If

                    ' The seller's code block is written only when Codigo passes the check. Inside
                    ' it the ID goes through p_WriteElementStringNulo instead of
                    ' p_WriteElementString.
                    If p_ValidaNuloVacio_Cadena(ObjDetalle.Codigo) Then
                        ' Must come after ModelName and before StandardItemIdentification in the
                        ' Item sequence.
                        xmlwriter.WriteStartElement("cac:SellersItemIdentification")
                        ' The ID element is written with p_WriteElementStringNulo rather than
                        ' p_WriteElementString.
                        p_WriteElementStringNulo(writer, ObjDetalle.Codigo, "cbc:ID", "Codigo", "M")
                        ' Closes cac:SellersItemIdentification.
                        xmlwriter.WriteEndElement()
                    End If

                    ' AndAlso requires both values: a GS1 code without a GTIN structure, or the
                    ' reverse, writes nothing.
                    If p_ValidaNuloVacio_Cadena(ObjDetalle.CodigoProductoGS1) AndAlso
                       p_ValidaNuloVacio_Cadena(ObjDetalle.EstructuraGTIN) Then
                        ' Must come after SellersItemIdentification and before
                        ' CommodityClassification in the Item sequence.
                        xmlwriter.WriteStartElement("cac:StandardItemIdentification")

                        ' The GTIN structure becomes the schemeID attribute and the GS1 code
                        ' becomes the ID's text.
                        xmlwriter.WriteStartElement("cbc:ID")
                        ' The attribute is written while the cbc:ID start tag is still open,
                        ' before its text.
                        p_WriteAtributotString(writer,
                                               ObjDetalle.EstructuraGTIN, "schemeID",
                                               "EstructuraGTIN", "C")  'Significa la estructura GTIN
                        ' The GS1 code becomes the text of cbc:ID.
                        p_WriteValues(writer, ObjDetalle.CodigoProductoGS1, "CodigoProductoGS1", "C")
                        ' Closes cbc:ID.
                        xmlwriter.WriteEndElement()

                        ' Closes cac:StandardItemIdentification.
                        xmlwriter.WriteEndElement()
                    End If


                    ' The product classification code is nested two levels deep, as
                    ' ItemClassificationCode inside CommodityClassification.
                    If p_ValidaNuloVacio_Cadena(ObjDetalle.CodigoProductoSunat) Then
                        ' Must come after StandardItemIdentification and before the
                        ' AdditionalItemProperty entries in the Item sequence.
                        xmlwriter.WriteStartElement("cac:CommodityClassification")
                        ' The code is written with no list attributes.
                        xmlwriter.WriteStartElement("cbc:ItemClassificationCode")
                        ' CodigoProductoSunat becomes the element's text.
                        p_WriteValues(writer, ObjDetalle.CodigoProductoSunat, "CodigoProductoSunat",
                                      "C")
                        ' The two ends close ItemClassificationCode and then
                        ' CommodityClassification.
                        xmlwriter.WriteEndElement()
                        ' Closes cac:CommodityClassification.
                        xmlwriter.WriteEndElement()
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Transporte de Pasajeros

                    If Not ObjDetalle.TransportePasajero Is Nothing Then
                        ' The sector blocks that follow all write cac:AdditionalItemProperty
                        ' entries, which must be the last children of cac:Item. Each block runs
                        ' only when its object is not Nothing, and within it each property is
                        ' written only when its value passes p_ValidaNuloVacio.
                        With ObjDetalle.TransportePasajero
                            ' All checks are evaluated first; the properties are then written in
                            ' the order of the If statements below.
                            Dim validaNroAsiento As Boolean = p_ValidaNuloVacio(.NroAsiento)
                            Dim validaInformacionManifiesto As Boolean = p_ValidaNuloVacio(.InformacionManifiesto)
                            Dim validaNumeroDocumento As Boolean = p_ValidaNuloVacio(.NumeroDocumento)
                            Dim validaCodigoTipoDocumento As Boolean = p_ValidaNuloVacio(.CodigoTipoDocumento)
                            Dim validaNombre As Boolean = p_ValidaNuloVacio(.Nombre)
                            Dim validaCodigoUbigeoDestino As Boolean = p_ValidaNuloVacio(.CodigoUbigeoDestino)
                            Dim validaDireccionDestino As Boolean = p_ValidaNuloVacio(.DireccionDestino)
                            Dim validaCodigoUbigeoOrigen As Boolean = p_ValidaNuloVacio(.CodigoUbigeoOrigen)
                            Dim validaDireccionOrigen As Boolean = p_ValidaNuloVacio(.DireccionOrigen)
                            Dim validaFechaProgramado As Boolean = p_ValidaNuloVacio(.FechaProgramado)
                            ' HoraProgramado is the last check of this block; its property is
                            ' written last too.
                            Dim validaHoraProgramado As Boolean = p_ValidaNuloVacio(.HoraProgramado)

                            ' Each call passes a fixed display name, a fixed code and the value.
                            ' The name and code are literals here, so changing either changes the
                            ' XML directly.
                            If validaNroAsiento Then p_Genera_AdditionalItemProperty(writer, "Transportre Terreste - Número de asiento", "3050",
                                    .NroAsiento, "NroAsiento")
                            If validaInformacionManifiesto Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Información de manifiesto de pasajeros", "3051",
                                    .InformacionManifiesto, "InformacionManifiesto")
                            If validaNumeroDocumento Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Número de documento de identidad del pasajero", "3052",
                                    .NumeroDocumento, "NumeroDocumento")
                            If validaCodigoTipoDocumento Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Tipo de documento de identidad del pasajero", "3053",
                                .CodigoTipoDocumento, "CodigoTipoDocumento")
                            If validaNombre Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Nombres y apellidos del pasajero", "3054",
                                    .Nombre, "Nombre")
                            If validaCodigoUbigeoDestino Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Ciudad o lugar de destino - Ubigeo", "3055",
                                .CodigoUbigeoDestino, "CodigoUbigeoDestino")
                            If validaDireccionDestino Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Ciudad o lugar de destino - Dirección detallada", "3056",
                                .DireccionDestino, "DireccionDestino")
                            If validaCodigoUbigeoOrigen Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Ciudad o lugar de origen - Ubigeo", "3057",
                                .CodigoUbigeoOrigen, "CodigoUbigeoOrigen")
                            If validaDireccionOrigen Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Ciudad o lugar de origen - Dirección detallada", "3058",
                                .DireccionOrigen, "DireccionOrigen")
                            ' Date and time properties pass a sixth argument naming the element
                            ' (cbc:StartDate or cbc:StartTime); text properties leave it out.
                            If validaFechaProgramado Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Fecha de inicio programado", "3059",
                                .FechaProgramado, "FechaProgramado", "cbc:StartDate")
                            ' The start time passes cbc:StartTime as its sixth argument.
                            If validaHoraProgramado Then p_Genera_AdditionalItemProperty(writer, "Transporte Terrestre - Hora de inicio programado", "3060",
                                    .HoraProgramado, "HoraProgramado", "cbc:StartTime")
                        End With
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Hospedaje
                    If Not ObjDetalle.HospedajeDetalle Is Nothing Then
                        ' The lodging block writes codes 4000 to 4009 in numeric order. Code 4005
                        ' (days of stay) is built inline instead of through
                        ' p_Genera_AdditionalItemProperty.
                        With ObjDetalle.HospedajeDetalle
                            ' As in the other blocks, every check runs before any property is
                            ' written.
                            Dim validaCodigoPaisPasaporte As Boolean = p_ValidaNuloVacio(.CodigoPaisPasaporte)
                            Dim validaCodigoPaisResidencia As Boolean = p_ValidaNuloVacio(.CodigoPaisResidencia)
                            Dim validaFechaIngresoPais As Boolean = p_ValidaNuloVacio(.FechaIngresoPais)
                            Dim validaFechaIngreso As Boolean = p_ValidaNuloVacio(.FechaIngreso)
                            Dim validaFechaSalida As Boolean = p_ValidaNuloVacio(.FechaSalida)
                            Dim validaDiasPermanencia As Boolean = p_ValidaNuloVacio(.DiasPermanencia)
                            Dim validaFechaConsumo As Boolean = p_ValidaNuloVacio(.FechaConsumo)
                            Dim validaRazonSocial As Boolean = p_ValidaNuloVacio(.RazonSocial)
                            Dim validaCodigoTipoDocumento As Boolean = p_ValidaNuloVacio(.CodigoTipoDocumento)
                            ' NumeroDocumento is the last check here; its property, code 4009, is
                            ' written last.
                            Dim validaNumeroDocumento As Boolean = p_ValidaNuloVacio(.NumeroDocumento)

                            ' The lodging calls pass their display name and code as literals, like
                            ' the transport block.
                            If validaCodigoPaisPasaporte Then p_Genera_AdditionalItemProperty(writer, "Código de país de emisión del pasaporte", "4000",
                                     .CodigoPaisPasaporte, "CodigoPaisPasaporte")
                            If validaCodigoPaisResidencia Then p_Genera_AdditionalItemProperty(writer, "Código de país de residencia del sujeto no domiciliado", "4001",
                                .CodigoPaisResidencia, "CodigoPaisResidencia")
                            ' Lodging dates pass cbc:StartDate or cbc:EndDate as the sixth
                            ' argument, like the transport dates.
                            If validaFechaIngresoPais Then p_Genera_AdditionalItemProperty(writer, "Beneficio Hospedajes: Fecha de ingreso al país", "4002",
                                    .FechaIngresoPais, "FechaIngresoPais", "cbc:StartDate")
                            If validaFechaIngreso Then p_Genera_AdditionalItemProperty(writer, "Beneficio Hospedajes: Fecha de Ingreso al Establecimiento", "4003",
                                .FechaIngreso, "FechaIngreso", "cbc:StartDate")

                            ' The departure date uses cbc:EndDate, while the entry dates use
                            ' cbc:StartDate.
                            If validaFechaSalida Then p_Genera_AdditionalItemProperty(writer, "Beneficio Hospedajes: Fecha de Salida del Establecimiento", "4004",
                                       .FechaSalida, "FechaSalida", "cbc:EndDate")

                            ' The number of days cannot use the helper because its value goes into
                            ' cac:UsabilityPeriod/cbc:DurationMeasure with unitCode DAY. The name,
                            ' the catalog 55 NameCode and the period are therefore written by
                            ' hand, in that order.
                            If validaDiasPermanencia Then
                                ' Opens the property that the three ends below close.
                                xmlwriter.WriteStartElement("cac:AdditionalItemProperty")
                                ' The Name comes first, as a plain element with its literal text.
                                p_WriteElementString(writer, "Beneficio Hospedajes: Número de Días de Permanencia", "cbc:Name", "Descripción",
                                                         "C")
                                ' NameCode holds the code 4005 and the three list attributes that
                                ' name catalog 55.
                                xmlwriter.WriteStartElement("cbc:NameCode")

                                ' The list attributes must be written before the NameCode value
                                ' while the start tag is open.
                                p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT",
                                                       "C")
                                p_WriteAtributotString(writer, "Propiedad del item", "listName", "Propiedad del item",
                                                       "C")
                                p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI",
                                                   "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55",
                                                   "C")

                                ' The code 4005 is written as a literal.
                                p_WriteValues(writer, "4005", "NameCode", "C")

                                ' Closes cbc:NameCode before the period starts, so the period is a
                                ' sibling of the code.
                                xmlwriter.WriteEndElement()

                                ' bloque DiasPermanencia
                                xmlwriter.WriteStartElement("cac:UsabilityPeriod")
                                ' The measure element sits inside cac:UsabilityPeriod, which the
                                ' line above opened.
                                xmlwriter.WriteStartElement("cbc:DurationMeasure")

                                ' unitCode DAY marks the value as a count of days.
                                p_WriteAtributotString(writer, "DAY", "unitCode", "DAY", "C")

                                ' The days value is written as given, with no rounding or
                                ' formatting.
                                p_WriteValues(writer, .DiasPermanencia, "DiasPermanencia", "C")

                                ' Three ends in sequence: DurationMeasure, UsabilityPeriod, then
                                ' the property itself. Dropping one would nest the following
                                ' properties inside this one.
                                xmlwriter.WriteEndElement() '.DurationMeasure

                                ' Closes cac:UsabilityPeriod.
                                xmlwriter.WriteEndElement() '.UsabilityPeriod

                                ' Closes the cac:AdditionalItemProperty for code 4005.
                                xmlwriter.WriteEndElement() '.AdditionalItemProperty
                            End If

                            ' Codes 4006 to 4009 continue after the inline 4005 entry, keeping
                            ' numeric order.
                            If validaFechaConsumo Then p_Genera_AdditionalItemProperty(writer, "Beneficio Hospedajes: Fecha de Consumo", "4006",
                                .FechaConsumo, "FechaConsumo", "cbc:StartDate")
                            ' The guest's name is written under code 4007.
                            If validaRazonSocial Then p_Genera_AdditionalItemProperty(writer, "Beneficio Hospedajes: Nombres y apellidos del huesped", "4007",
                                .RazonSocial, "RazonSocial")
                            If validaCodigoTipoDocumento Then p_Genera_AdditionalItemProperty(writer, "Beneficio Hospedajes: Tipo de documento de identidad del huesped", "4008",
                                .CodigoTipoDocumento, "CodigoTipoDocumento")
                            If validaNumeroDocumento Then p_Genera_AdditionalItemProperty(writer, "Beneficio Hospedajes: Número de documento de identidad del huesped", "4009",
                                .NumeroDocumento, "NumeroDocumento")
                        End With
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Carta porte aéreo - 17/11/2017
                    If Not ObjDetalle.CartaPorteAereoItem Is Nothing Then
                        ' The air waybill block writes origin and destination codes and addresses
                        ' under codes 4030 to 4033.
                        With ObjDetalle.CartaPorteAereoItem
                            ' All four checks run before any property is written.
                            Dim validaCodigoUbigeoOrigen As Boolean = p_ValidaNuloVacio(.CodigoUbigeoOrigen)
                            Dim validaDireccionOrigen As Boolean = p_ValidaNuloVacio(.DireccionOrigen)
                            Dim validaCodigoUbigeoDestino As Boolean = p_ValidaNuloVacio(.CodigoUbigeoDestino)
                            ' DireccionDestino is the last check of this block.
                            Dim validaDireccionDestino As Boolean = p_ValidaNuloVacio(.DireccionDestino)

                            ' The air waybill properties are all text values, so none passes a
                            ' sixth argument.
                            If validaCodigoUbigeoOrigen Then p_Genera_AdditionalItemProperty(writer, "Carta Porte Aéreo:  Lugar de origen - Código de ubigeo", "4030",
                                .CodigoUbigeoOrigen, "CodigoUbigeoOrigen")
                            If validaDireccionOrigen Then p_Genera_AdditionalItemProperty(writer, "Carta Porte Aéreo:  Lugar de origen - Dirección detallada", "4031",
                                .DireccionOrigen, "DireccionOrigen")
                            If validaCodigoUbigeoDestino Then p_Genera_AdditionalItemProperty(writer, "Carta Porte Aéreo:  Lugar de destino - Código de ubigeo", "4032",
                                .CodigoUbigeoDestino, "CodigoUbigeoDestino")
                            If validaDireccionDestino Then p_Genera_AdditionalItemProperty(writer, "Carta Porte Aéreo:  Lugar de destino - Dirección detallada", "4033",
                                .DireccionDestino, "DireccionDestino")
                        End With
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Pasajero - 19/11/2017
                    If Not ObjDetalle.PasajeroItem Is Nothing Then
                        ' In the rail passenger block the write order differs from the numeric
                        ' codes: 4040, 4049, 4041 to 4046, then 4047 (time) before 4048 (date).
                        With ObjDetalle.PasajeroItem
                            ' All ten checks run before any property is written.
                            Dim validaRazonSocial As Boolean = p_ValidaNuloVacio(.RazonSocial)
                            Dim validaNumeroDocumento As Boolean = p_ValidaNuloVacio(.NumeroDocumento)
                            Dim validaCodigoTipoDocumento As Boolean = p_ValidaNuloVacio(.CodigoTipoDocumento)
                            Dim validaCodigoUbigeoOrigen As Boolean = p_ValidaNuloVacio(.CodigoUbigeoOrigen)
                            Dim validaDireccionOrigen As Boolean = p_ValidaNuloVacio(.DireccionOrigen)
                            Dim validaCodigoUbigeoDestino As Boolean = p_ValidaNuloVacio(.CodigoUbigeoDestino)
                            Dim validaDireccionDestino As Boolean = p_ValidaNuloVacio(.DireccionDestino)

                            Dim validaAsiento As Boolean = p_ValidaNuloVacio(.Asiento)
                            Dim validaFechaProgramado As Boolean = p_ValidaNuloVacio(.FechaProgramado)
                            ' HoraProgramado is the last check here, but its property is written
                            ' before the date.
                            Dim validaHoraProgramado As Boolean = p_ValidaNuloVacio(.HoraProgramado)


                            ' The passenger's name goes first under code 4040.
                            If validaRazonSocial Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Pasajero - Apellidos y Nombres", "4040",
                                .RazonSocial, "RazonSocial")

                            ' The document number, code 4049, is written second even though its
                            ' code is the highest in the block.
                            If validaNumeroDocumento Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Pasajero - Número de documento de identidad", "4049",
                                    .NumeroDocumento, "NumeroDocumento")

                            If validaCodigoTipoDocumento Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Pasajero - Tipo de documento de identidad", "4041",
                                .CodigoTipoDocumento, "CodigoTipoDocumento")
                            If validaCodigoUbigeoOrigen Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de origen - Código de ubigeo", "4042",
                                .CodigoUbigeoOrigen, "CodigoUbigeoOrigen")
                            If validaDireccionOrigen Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de origen - Dirección detallada", "4043",
                                .DireccionOrigen, "DireccionOrigen")
                            If validaCodigoUbigeoDestino Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de destino - Código de ubigeo", "4044",
                                .CodigoUbigeoDestino, "CodigoUbigeoDestino")
                            If validaDireccionDestino Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Servicio transporte: Ciudad o lugar de destino - Dirección detallada", "4045",
                                .DireccionDestino, "DireccionDestino")
                            ' The seat number goes under code 4046.
                            If validaAsiento Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Servicio transporte:Número de asiento", "4046",
                                .Asiento, "Asiento")
                            ' The time is written before the date, and the two pass cbc:StartTime
                            ' and cbc:StartDate respectively.
                            If validaHoraProgramado Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Servicio transporte: Hora programada de inicio de viaje", "4047",
                                    .HoraProgramado, "HoraProgramado", "cbc:StartTime")
                            ' The date, code 4048, closes the block.
                            If validaFechaProgramado Then p_Genera_AdditionalItemProperty(writer, "BVME transporte ferroviario: Servicio transporte: Fecha programada de inicio de viaje", "4048",
                                    .FechaProgramado, "FechaProgramado", "cbc:StartDate")

                        End With
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Regalía Petrolera - 16/01/2018
                    If Not ObjDetalle.RegaliaPetrolera Is Nothing Then
                        ' The oil royalty block writes contract data under 4060 and 4061, and the
                        ' payment period under 4062 (cbc:StartDate) and 4063 (cbc:EndDate).
                        With ObjDetalle.RegaliaPetrolera
                            ' All four checks run before any property is written.
                            Dim validaAprobacionContrato As Boolean = p_ValidaNuloVacio(.AprobacionContrato)
                            Dim validaAreaContratada As Boolean = p_ValidaNuloVacio(.AreaContratada)
                            Dim validaFechaInicio As Boolean = p_ValidaNuloVacio(.FechaInicio)
                            ' FechaFin is the last check of this block.
                            Dim validaFechaFin As Boolean = p_ValidaNuloVacio(.FechaFin)

                            ' The contract data properties are text values and pass no sixth
                            ' argument.
                            If validaAprobacionContrato Then p_Genera_AdditionalItemProperty(writer, "Regalía Petrolera: Decreto Supremo de aprobación del contrato", "4060",
                                .AprobacionContrato, "AprobacionContrato")
                            If validaAreaContratada Then p_Genera_AdditionalItemProperty(writer, "Regalía Petrolera: Area de contrato (Lote)", "4061",
                                .AreaContratada, "AreaContratada")
                            ' The payment period dates pass cbc:StartDate and cbc:EndDate.
                            If validaFechaInicio Then p_Genera_AdditionalItemProperty(writer, "Regalía Petrolera: Periodo de pago - Fecha de inicio", "4062",
                                .FechaInicio, "FechaInicio", "cbc:StartDate")
                            If validaFechaFin Then p_Genera_AdditionalItemProperty(writer, "Regalía Petrolera: Periodo de pago - Fecha de fin", "4063",
                                .FechaFin, "FechaFin", "cbc:EndDate")
                        End With
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Proveedores del Estado
                    If Not ObjDetalle.VentasSectorPublico Is Nothing Then
                        ' The public-sector block computes its checks in a different order from
                        ' the writes. Output follows the If statements: codes 5000, 5001, 5002
                        ' (NumeroProceso), then 5003 (NumeroContrato).
                        With ObjDetalle.VentasSectorPublico
                            ' The check order does not affect the output order.
                            Dim ValidaNumeroExpediente As Boolean = p_ValidaNuloVacio(.NumeroExpediente)
                            Dim ValidaCodigoUnidadEjecutora As Boolean = p_ValidaNuloVacio(.CodigoUnidadEjecutora)
                            Dim ValidaNumeroContrato As Boolean = p_ValidaNuloVacio(.NumeroContrato)
                            ' NumeroProceso is checked last but written third.
                            Dim ValidaNumeroProceso As Boolean = p_ValidaNuloVacio(.NumeroProceso)

                            ' The file number is written first under code 5000.
                            If ValidaNumeroExpediente Then p_Genera_AdditionalItemProperty(writer, "Proveedores Estado: Número de Expediente", "5000",
                                .NumeroExpediente, "NumeroExpediente")
                            If ValidaCodigoUnidadEjecutora Then p_Genera_AdditionalItemProperty(writer, "Proveedores Estado: Código de Unidad Ejecutora", "5001",
                                .CodigoUnidadEjecutora, "CodigoUnidadEjecutora")
                            ' The process number is written before the contract number, following
                            ' the numeric codes.
                            If ValidaNumeroProceso Then p_Genera_AdditionalItemProperty(writer, "Proveedores Estado: N° de Proceso de Selección", "5002",
                                .NumeroProceso, "NumeroProceso")
                            If ValidaNumeroContrato Then p_Genera_AdditionalItemProperty(writer, "Proveedores Estado: N° de Contrato", "5003",
                                .NumeroContrato, "NumeroContrato")
                        End With
                    End If

                    ' Informacion del vehiculo nuevo y/usado
                    If Not ObjDetalle.VehiculoItem Is Nothing Then
                        ' The vehicle block mixes two kinds of tests. Text fields use
                        ' p_ValidaNuloVacio. Ejes, Asientos, Pasajeros, Ruedas and Cilindros are
                        ' written when >= 0, so a value of 0 is output. Cilindrada and the weight
                        ' and size fields need > 0, so 0 is left out. For example Ruedas = 0 gives
                        ' a 5026 entry, while PesoBruto = 0 gives no 5031 entry.
                        With ObjDetalle.VehiculoItem

                            ' Text fields from here are checked with p_ValidaNuloVacio.
                            Dim validaPlacaVehiculo As Boolean = p_ValidaNuloVacio(.PlacaVehiculo)
                            Dim validaCategoria As Boolean = p_ValidaNuloVacio(.Categoria)
                            Dim validaMarca As Boolean = p_ValidaNuloVacio(.Marca)
                            Dim validaModelo As Boolean = p_ValidaNuloVacio(.Modelo)
                            Dim validaColor As Boolean = p_ValidaNuloVacio(.Color)
                            Dim validaMotor As Boolean = p_ValidaNuloVacio(.Motor)
                            Dim validaCombustible As Boolean = p_ValidaNuloVacio(.Combustible)
                            Dim validaFormRodante As Boolean = p_ValidaNuloVacio(.FormRodante)
                            Dim validaVIN As Boolean = p_ValidaNuloVacio(.VIN)
                            Dim validaChasisSerie As Boolean = p_ValidaNuloVacio(.ChasisSerie)
                            Dim validaAFabricacion As Boolean = p_ValidaNuloVacio(.AFabricacion)
                            Dim validaAModelo As Boolean = p_ValidaNuloVacio(.AModelo)

                            Dim validaVersion As Boolean = p_ValidaNuloVacio(.Version)
                            ' A numeric test with >= 0, so zero passes.
                            Dim validaEjes As Boolean = .Ejes >= 0
                            Dim validaAsientos As Boolean = .Asientos >= 0
                            Dim validaPasajeros As Boolean = .Pasajeros >= 0
                            Dim validaRuedas As Boolean = .Ruedas >= 0
                            Dim validaCarroceria As Boolean = p_ValidaNuloVacio(.Carroceria)
                            Dim validaPotencia As Boolean = p_ValidaNuloVacio(.Potencia)
                            Dim validaCilindros As Boolean = .Cilindros >= 0
                            ' Cilindrada and the fields below use > 0, so zero fails.
                            Dim validaCilindrada As Boolean = .Cilindrada > 0
                            Dim validaPesoBruto As Boolean = .PesoBruto > 0
                            Dim validaPesoNeto As Boolean = .PesoNeto > 0
                            Dim validaCargaUtil As Boolean = .CargaUtil > 0
                            Dim validaLongitud As Boolean = .Longitud > 0
                            Dim validaAltura As Boolean = .Altura > 0
                            Dim validaAncho As Boolean = .Ancho > 0

                            ' The vehicle properties are written in code order 5010 to 5036, one
                            ' If per field.
                            If validaPlacaVehiculo Then p_Genera_AdditionalItemProperty(writer, "Numero de Placa", "5010",
                                    .PlacaVehiculo, "PlacaVehiculo")
                            If validaCategoria Then p_Genera_AdditionalItemProperty(writer, "Categoria", "5011",
                                    .Categoria, "Categoria")
                            If validaMarca Then p_Genera_AdditionalItemProperty(writer, "Marca", "5012",
                                    .Marca, "Marca")
                            If validaModelo Then p_Genera_AdditionalItemProperty(writer, "Modelo", "5013",
                                    .Modelo, "Modelo")
                            If validaColor Then p_Genera_AdditionalItemProperty(writer, "Color", "5014",
                                    .Color, "Color")
                            If validaMotor Then p_Genera_AdditionalItemProperty(writer, "Motor", "5015",
                                    .Motor, "Motor")
                            If validaCombustible Then p_Genera_AdditionalItemProperty(writer, "Combustible", "5016",
                                        .Combustible, "Combustible")
                            If validaFormRodante Then p_Genera_AdditionalItemProperty(writer, "Form. Rodante", "5017",
                                    .FormRodante, "FormRodante")
                            If validaVIN Then p_Genera_AdditionalItemProperty(writer, "VIN", "5018",
                                        .VIN, "VIN")
                            If validaChasisSerie Then p_Genera_AdditionalItemProperty(writer, "Serie/Chasis", "5019",
                                        .ChasisSerie, "ChasisSerie")
                            If validaAFabricacion Then p_Genera_AdditionalItemProperty(writer, "Año fabricacion", "5020",
                                        .AFabricacion, "AFabricacion")
                            If validaAModelo Then p_Genera_AdditionalItemProperty(writer, "Año modelo", "5021",
                                    .AModelo, "AModelo")
                            If validaVersion Then p_Genera_AdditionalItemProperty(writer, "Version", "5022",
                                        .Version, "Version")
                            ' Count fields such as Ejes pass their numeric value straight to
                            ' p_Genera_AdditionalItemProperty.
                            If validaEjes Then p_Genera_AdditionalItemProperty(writer, "Ejes", "5023",
                                    .Ejes, "Ejes")
                            If validaAsientos Then p_Genera_AdditionalItemProperty(writer, "Asientos", "5024",
                                        .Asientos, "Asientos")
                            If validaPasajeros Then p_Genera_AdditionalItemProperty(writer, "Pasajeros", "5025",
                                        .Pasajeros, "Pasajeros")
                            If validaRuedas Then p_Genera_AdditionalItemProperty(writer, "Ruedas", "5026",
                                    .Ruedas, "Ruedas")
                            If validaCarroceria Then p_Genera_AdditionalItemProperty(writer, "Carroceria", "5027",
                                    .Carroceria, "Carroceria")
                            If validaPotencia Then p_Genera_AdditionalItemProperty(writer, "Potencia", "5028",
                                    .Potencia, "Potencia")
                            If validaCilindros Then p_Genera_AdditionalItemProperty(writer, "Cilindros", "5029",
                                    .Cilindros, "Cilindros")
                            ' From Cilindrada on, only strictly positive values reach this call.
                            If validaCilindrada Then p_Genera_AdditionalItemProperty(writer, "Cilindrada", "5030",
                                    .Cilindrada, "Cilindrada")
                            If validaPesoBruto Then p_Genera_AdditionalItemProperty(writer, "Peso Bruto", "5031",
                                   .PesoBruto, "PesoBruto")
                            If validaPesoNeto Then p_Genera_AdditionalItemProperty(writer, "Peso Neto", "5032",
                                    .PesoNeto, "PesoNeto")
                            If validaCargaUtil Then p_Genera_AdditionalItemProperty(writer, "Carga Util", "5033",
                                        .CargaUtil, "CargaUtil")
                            If validaLongitud Then p_Genera_AdditionalItemProperty(writer, "Longitud", "5034",
                                    .Longitud, "Longitud")
                            If validaAltura Then p_Genera_AdditionalItemProperty(writer, "Altura", "5035",
                                    .Altura, "Altura")
                            ' Ancho, code 5036, is the last vehicle property.
                            If validaAncho Then p_Genera_AdditionalItemProperty(writer, "Ancho", "5036",
                                    .Ancho, "Ancho")
                        End With
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Partida Arancelaria en caso Exportaciones maritima , terrestre
                    If Not ObjDetalle.InformacionAdicionalDetalle Is Nothing Then
                        ' Only PartidaArancelaria is read from InformacionAdicionalDetalle; it is
                        ' copied to a local before the check and the write.
                        Dim PartidaArancelaria As String = ObjDetalle.InformacionAdicionalDetalle.PartidaArancelaria

                        ' The tariff heading is written only when this check passes.
                        Dim pValidaPartidaArancelaria As Boolean = p_ValidaNuloVacio(PartidaArancelaria)

                        ' The tariff heading is the last AdditionalItemProperty, code 7020,
                        ' written just before cac:Item closes.
                        If pValidaPartidaArancelaria Then p_Genera_AdditionalItemProperty(writer, "Partida Arancelaria", "7020",
                            PartidaArancelaria, "PartidaArancelaria")
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    xmlwriter.WriteEndElement() 'cac:Item

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    ''''''''''''''''''''''''''''''
                    'unitprice
                    xmlwriter.WriteStartElement("cac:Price")

                    ' The unit price inside cac:Price uses ValorVentaUnitario, the value without
                    ' IGV, and is formatted by f_transformar_decimales like the reference price.
                    xmlwriter.WriteStartElement("cbc:PriceAmount")
                    ' The currency is written as an attribute before the price value.
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(ObjDetalle.ValorVentaUnitario), "ValorVentaUnitario",
                                  "M")
                    ' Closes cbc:PriceAmount; the two ends that follow close cac:Price and then
                    ' cac:InvoiceLine.
                    xmlwriter.WriteEndElement()

                    ''''''''''''''''''''''''''''
                    xmlwriter.WriteEndElement() 'cac:Price

                    ''''''''''''''''''''''''''''
                    xmlwriter.WriteEndElement() 'cac:InvoiceLine
                    '''''''''''''''''''''''''''''
                Next
            End If

            ' This clears only the local alias. The caller's writer passed ByRef stays open and
            ' usable.
            xmlwriter = Nothing
        Catch ex As Exception
            ' The error is rethrown as a new Exception whose message has the form "|Proc;<group>
            ' Motivo;<message>". The group is read from _strGrupo when the catch runs, not
            ' captured at entry.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

End Class

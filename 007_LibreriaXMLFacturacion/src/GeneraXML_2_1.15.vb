' Writes the transport part of a UBL-style invoice through one shared XmlTextWriter.
' p_Genera_DetalleDetraccion walks each cargo transport entry of an item's detracción data and
' writes a cac:Delivery for it: destination and origin ubigeo and address, trip instructions and
' up to three reference amounts. It then calls p_Genera_DetalleDetraccion_Shipment_Consignment
' while that Delivery is still open, so the Shipment becomes its last child. Each element is
' written only when its flag is set, and every start is paired with an end so the writer's nesting
' stays balanced. p_Genera_AdditionalItemProperty separately writes one item property with a
' catalogue-55 name code.
Imports System.Xml
Imports log4net
Imports Libreria.Util.Facturacion
Imports ProyPruebaFirma_v1.Facturacion
Imports Libreria.Entidades.Facturacion
Partial Public Class GeneraXML_2_1

#Region "Generar XML Parte Final"

    ''' <summary>
    ''' Writes one cac:Delivery for each non-Nothing entry of
    ''' DetraccioDetalle.CargaTransporteDetalle, and writes nothing when DetraccioDetalle is
    ''' Nothing. Eight flags are computed from the entry first, and the inner gates reuse subsets of
    ''' them. Elements are written in the order DeliveryLocation, Despatch, DeliveryTerms 01 to 03,
    ''' then Shipment, and that is the order they take in the output.
    ''' </summary>
    Private Sub p_Genera_DetalleDetraccion(ByVal writer As XmlTextWriter, ByVal comprobanteDetalle As ENComprobanteDetalle)
        ' The method name goes into the rethrown message, so keep it in step if the method is
        ' renamed.
        Dim lc_NomMetd As String = "p_Genera_DetalleDetraccion"
        Try
            With writer
                Dim detr = comprobanteDetalle.DetraccioDetalle
                If detr Is Nothing Then
                    Exit Sub
                End If
                ' Each entry gets its own sibling cac:Delivery, and a Nothing entry is skipped. If
                ' the list itself is Nothing, For Each throws and the Catch below wraps that
                ' error.
                For Each ctdd As ENCargaTransporteDetalle In detr.CargaTransporteDetalle
                    If ctdd Is Nothing Then
                        Continue For
                    End If
                    ' The flags are decided once here so the outer gate and the inner gates see
                    ' the same answers, and each flag gates the element its name describes.
                    Dim bGUN_cac_DespatchAddress_cbc_ID As Boolean = p_ValidaNuloVacio_Cadena(ctdd.CodigoUbigeoOrigen)
                    Dim bGUN_cac_DespatchAddress_cac_AddressLine As Boolean = p_ValidaNuloVacio_Cadena(ctdd.DireccionOrigen)
                    Dim bGUN_cac_DeliveryLocation_cac_Address_cbc_ID As Boolean = p_ValidaNuloVacio_Cadena(ctdd.CodigoUbigeoDestino)
                    Dim bGUN_cac_DeliveryLocation_cac_Address_cac_AddressLine As Boolean = p_ValidaNuloVacio_Cadena(ctdd.DireccionDestino)
                    ' A Nothing DetalleViaje list counts as zero here instead of throwing, so the
                    ' flag needs at least one entry that p_ValidaNuloVacio_Cadena accepts.
                    Dim bGUN_cac_Despatch_cbc_Instructions_GR As Boolean = (If(ctdd.DetalleViaje Is Nothing, 0, ctdd.DetalleViaje.Where(Function(x) p_ValidaNuloVacio_Cadena(x)).ToList.Count) > 0)
                    ' The three amount flags need a strictly positive value, so a 0 or negative
                    ' value leaves out its DeliveryTerms block.
                    Dim bGUN_cac_DeliveryTerms_cbc_Amount_01 As Boolean = (ctdd.ValorReferencialTrans > 0)
                    Dim bGUN_cac_DeliveryTerms_cbc_Amount_02 As Boolean = (ctdd.ValorReferencialEfectiva > 0)
                    Dim bGUN_cac_DeliveryTerms_cbc_Amount_03 As Boolean = (ctdd.ValorReferencialUtil > 0)
                    If HayUnVerdadero(New Boolean() {bGUN_cac_DespatchAddress_cbc_ID _
                                                        , bGUN_cac_DespatchAddress_cac_AddressLine _
                                                        , bGUN_cac_DeliveryLocation_cac_Address_cbc_ID _
                                                        , bGUN_cac_DeliveryLocation_cac_Address_cac_AddressLine _
                                                        , bGUN_cac_Despatch_cbc_Instructions_GR _
                                                        , bGUN_cac_DeliveryTerms_cbc_Amount_01 _
                                                        , bGUN_cac_DeliveryTerms_cbc_Amount_02 _
                                                        , bGUN_cac_DeliveryTerms_cbc_Amount_03}) Then

                        ' Delivery is opened only after the gate, so an entry with no flagged data
                        ' leaves no empty element. Its matching end tag is at the bottom of the
                        ' loop body.
                        .WriteStartElement("cac:Delivery")
                        '<!-- DATOS DE UBIGEO Y DIRECCION DE DESTINO DE LA MERCADERÍA -->
                        If HayUnVerdadero(New Boolean() {bGUN_cac_DeliveryLocation_cac_Address_cbc_ID _
                                                            , bGUN_cac_DeliveryLocation_cac_Address_cac_AddressLine}) Then
                            ' DeliveryLocation and Address open together, and the two end calls
                            ' after both optional children close them.
                            .WriteStartElement("cac:DeliveryLocation")
                            .WriteStartElement("cac:Address")
                            If bGUN_cac_DeliveryLocation_cac_Address_cbc_ID Then
                                .WriteStartElement("cbc:ID")

                                ' Attributes must follow WriteStartElement before p_WriteValues
                                ' writes the text, because XmlWriter rejects attributes once
                                ' element content has begun.
                                p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                                p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                                p_WriteValues(writer, ctdd.CodigoUbigeoDestino, "CodigoUbigeoDestino", "M")
                                .WriteEndElement()
                            End If

                            If bGUN_cac_DeliveryLocation_cac_Address_cac_AddressLine Then
                                .WriteStartElement("cac:AddressLine")
                                p_WriteElementString(writer, ctdd.DireccionDestino, "cbc:Line", "DireccionDestino", "M")
                                .WriteEndElement()
                            End If

                            ' Closes Address, then DeliveryLocation.
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        '<!-- FIN DE DATOS DE UBIGEO Y DIRECCION DE DESTINO DE LA MERCADERÍA -->

                        '<!-- DATOS DEL TRANSPORTE Y DIRECCION DE ORIGEN DE LA MERCADERÍA -->
                        If HayUnVerdadero(New Boolean() {bGUN_cac_Despatch_cbc_Instructions_GR _
                                                            , bGUN_cac_DespatchAddress_cbc_ID _
                                                            , bGUN_cac_DespatchAddress_cac_AddressLine}) Then
                            ' Despatch opens when there are instructions or any origin data, so it
                            ' can hold Instructions without a DespatchAddress, or the reverse.
                            .WriteStartElement("cac:Despatch")

                            If bGUN_cac_Despatch_cbc_Instructions_GR Then
                                ' Every DetalleViaje entry is written as its own cbc:Instructions,
                                ' including any the flag check did not accept. The flag only
                                ' requires one accepted entry.
                                For Each det As String In ctdd.DetalleViaje
                                    p_WriteElementString(writer, det, "cbc:Instructions", "DetalleViaje", "M")
                                Next
                            End If

                            '<!-- DATOS DE UBIGEO Y DIRECCION DE ORIGEN DE LA MERCADERÍA -->
                            If HayUnVerdadero(New Boolean() {bGUN_cac_DespatchAddress_cbc_ID _
                                                                , bGUN_cac_DespatchAddress_cac_AddressLine}) Then
                                ' DespatchAddress has the same shape as the destination Address:
                                ' an ID with the Ubigeos and PE:INEI attributes, then an
                                ' AddressLine.
                                .WriteStartElement("cac:DespatchAddress")
                                If bGUN_cac_DespatchAddress_cbc_ID Then
                                    .WriteStartElement("cbc:ID")

                                    p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                                    p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                                    p_WriteValues(writer, ctdd.CodigoUbigeoOrigen, "CodigoUbigeoOrigen", "M")
                                    .WriteEndElement()
                                End If

                                If bGUN_cac_DespatchAddress_cac_AddressLine Then
                                    .WriteStartElement("cac:AddressLine")
                                    p_WriteElementString(writer, ctdd.DireccionOrigen, "cbc:Line", "DireccionOrigen", "M")
                                    .WriteEndElement()
                                End If

                                ' Closes DespatchAddress; the end tag that follows closes
                                ' Despatch.
                                .WriteEndElement()
                            End If
                            '<!-- FIN DE DATOS DE UBIGEO Y DIRECCION DE ORIGEN DE LA MERCADERÍA -->

                            .WriteEndElement()
                        End If
                        '<!-- FIN DE DATOS DEL TRANSPORTE Y DIRECCION DE ORIGEN DE LA MERCADERÍA -->

                        '<!-- DATOS DEL VALOR REFERENCIAL DEL SERVICIO DE TRANSPORTE -->
                        If bGUN_cac_DeliveryTerms_cbc_Amount_01 Then
                            ' The three DeliveryTerms blocks share one shape and differ only in ID
                            ' 01, 02 or 03 and the value they read. The currency attribute is
                            ' always PEN.
                            .WriteStartElement("cac:DeliveryTerms")
                            p_WriteElementString(writer, "01", "cbc:ID", "ID", "M")
                            .WriteStartElement("cbc:Amount")

                            p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                            ' The value is rounded to two decimals, then formatted with at least
                            ' one integer digit and exactly two decimals, so 1234.567 gives
                            ' "1234.57" and 0.5 gives "0.50". Math.Round's default midpoint rule
                            ' is to-even, so 2.125 gives "2.12".
                            p_WriteValues(writer, Math.Round(ctdd.ValorReferencialTrans, 2).ToString("#0.00"), "ValorReferencialTrans", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        '<!-- FIN DE DATOS DEL VALOR REFERENCIAL DEL SERVICIO DE TRANSPORTE -->

                        '<!-- DATOS DEL VALOR REFERENCIAL DEL SERVICIO EFECTIVAMENTE TRANSPORTADO -->
                        If bGUN_cac_DeliveryTerms_cbc_Amount_02 Then
                            .WriteStartElement("cac:DeliveryTerms")
                            p_WriteElementString(writer, "02", "cbc:ID", "ID", "M")
                            .WriteStartElement("cbc:Amount")

                            p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(ctdd.ValorReferencialEfectiva, 2).ToString("#0.00"), "ValorReferencialEfectiva", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        '<!-- FIN DE DATOS DEL VALOR REFERENCIAL DEL SERVICIO EFECTIVAMENTE TRANSPORTADO -->

                        '<!-- DATOS DEL VALOR REFERENCIAL SOBRE LA CARGA UTIL NOMINAL -->
                        If bGUN_cac_DeliveryTerms_cbc_Amount_03 Then
                            .WriteStartElement("cac:DeliveryTerms")
                            p_WriteElementString(writer, "03", "cbc:ID", "ID", "M")
                            .WriteStartElement("cbc:Amount")

                            p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(ctdd.ValorReferencialUtil, 2).ToString("#0.00"), "ValorReferencialUtil", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        '<!-- FIN DE DATOS DEL VALOR REFERENCIAL SOBRE LA CARGA UTIL NOMINAL -->

                        p_Genera_DetalleDetraccion_Shipment_Consignment(writer, ctdd)

                        ' Closes the cac:Delivery opened for this entry.
                        .WriteEndElement()
                    End If

                Next
            End With
        Catch ex As Exception

            ' A failure in the Shipment helper arrives here already wrapped, giving
            ' "|Proc;p_Genera_DetalleDetraccion
            ' Motivo;|Proc;p_Genera_DetalleDetraccion_Shipment_Consignment Motivo;<original>".
            ' Only the message text is carried into the new exception.
            Throw New Exception("|Proc;" & lc_NomMetd & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes at most one cac:Shipment for a transport entry. It holds one cac:Consignment per
    ''' position i, pairing the i-th CargaTramoDetalle (stretch) with the i-th CargaVehiculoDetalle
    ''' (vehicle). The lists may differ in length, and the shorter one supplies Nothing at the
    ''' missing positions.
    ''' </summary>
    Private Sub p_Genera_DetalleDetraccion_Shipment_Consignment(ByVal writer As XmlTextWriter, ByVal ctp As ENCargaTransporteDetalle)
        Dim lc_NomMetd As String = "p_Genera_DetalleDetraccion_Shipment_Consignment"
        Try
            With writer
                ' Counts stretches that have a description, either ubigeo, or a positive reference
                ' value. Nothing entries and a Nothing list count as zero.
                Dim iCount_CargaTramoDetalle As Integer = If(ctp.CargaTramoDetalle Is Nothing, 0, ctp.CargaTramoDetalle.Where(Function(ctd) If(ctd Is Nothing, False, p_ValidaNuloVacio_Cadena(ctd.Descripcion) OrElse p_ValidaNuloVacio_Cadena(ctd.CodigoUbigeoOrigen) OrElse p_ValidaNuloVacio_Cadena(ctd.CodigoUbigeoDestino) OrElse ctd.ValorReferencial > 0)).ToList.Count)
                ' A vehicle qualifies on a positive ValorPreliminar or ValorTM, a CodigoMTC, an
                ' Indicador above 0, or a CargaUtil or CargaTM of at least 0. Because the last two
                ' accept zero, a vehicle whose numbers are all 0 and whose code is empty still
                ' counts.
                Dim iCount_CargaVehiculoDetalle As Integer = If(ctp.CargaVehiculoDetalle Is Nothing, 0, ctp.CargaVehiculoDetalle.Where(Function(cvd) If(cvd Is Nothing, False, cvd.ValorPreliminar > 0 OrElse p_ValidaNuloVacio_Cadena(cvd.CodigoMTC) OrElse Not cvd.Indicador <= 0 OrElse cvd.ValorTM > 0 OrElse cvd.CargaUtil >= 0 OrElse cvd.CargaTM >= 0)).ToList.Count)

                ' The Shipment is written only when some entry qualifies. It then has as many
                ' positions as the longer of the two lists, qualifying or not. With 3 stretches
                ' and 1 vehicle there are 3 positions, and positions 2 and 3 carry stretch data
                ' only.
                Dim iCount_Shipment As Integer = IIf(iCount_CargaTramoDetalle > iCount_CargaVehiculoDetalle, iCount_CargaTramoDetalle, iCount_CargaVehiculoDetalle)
                ' Only the qualifying counts decide whether Shipment appears. The loop below runs
                ' over the raw list lengths instead.
                If iCount_Shipment > 0 Then
                    .WriteStartElement("cac:Shipment")
                    ' The Shipment ID is always 01, since a transport entry gets a single
                    ' Shipment.
                    p_WriteElementString(writer, "01", "cbc:ID", "Correlativo", "M")
                    ' The bound is the longer raw list length, so Nothing and non-qualifying
                    ' entries still take a position, and numbering stays tied to the list index.
                    For i As Integer = 0 To Math.Max(If(ctp.CargaTramoDetalle Is Nothing, 0, ctp.CargaTramoDetalle.Count), If(ctp.CargaVehiculoDetalle Is Nothing, 0, ctp.CargaVehiculoDetalle.Count)) - 1
                        Dim ctd As ENCargaTramoDetalle = Nothing
                        ' A lookup past the end of the shorter list, or on a Nothing list, throws.
                        ' The empty Catch leaves ctd as Nothing, so that position writes vehicle
                        ' data only.
                        Try
                            ctd = ctp.CargaTramoDetalle.Item(i)
                        Catch ex As Exception

                        End Try
                        Dim cvd As ENCargaVehiculoDetalle = Nothing
                        ' The same rule applies to the vehicle list: a missing vehicle leaves cvd
                        ' as Nothing.
                        Try
                            cvd = ctp.CargaVehiculoDetalle.Item(i)
                        Catch ex As Exception

                        End Try
                        ' The flags start False, so a missing stretch or vehicle adds nothing.
                        ' Their names differ from what they gate: Pickup gates
                        ' CarrierServiceInstructions, TransportEquipment_cbc_TypeCode gates
                        ' DeclaredForCarriageValueAmount, TransportEvent_Delivery gates the pickup
                        ' event with the origin ubigeo, and TransportEvent_Location gates the
                        ' delivery event with the destination ubigeo.
                        Dim bGUN_cac_TransportEvent_Pickup As Boolean = False
                        Dim bGUN_cac_TransportEvent_Delivery As Boolean = False
                        Dim bGUN_cac_TransportEvent_Location As Boolean = False
                        Dim bGUN_cac_TransportEvent_Location_DeliveryTerms As Boolean = False
                        Dim bGUN_cac_TransportEquipment_cbc_TypeCode As Boolean = False

                        ' Delivery_cbc_Amount gates SizeTypeCode, Measure_01 gates
                        ' ReturnabilityIndicator, Measure_02 gates the ValorTM amount, and the two
                        ' MeasurementDimension flags gate the CargaUtil and CargaTM measures.
                        Dim bGUN_cac_Delivery_cbc_Amount As Boolean = False
                        Dim bGUN_cac_Delivery_cbc_Measure_01 As Boolean = False
                        Dim bGUN_cac_Delivery_cbc_Measure_02 As Boolean = False
                        Dim bGUN_cac_MeasurementDimension_cbc_Measure_01 As Boolean = False
                        Dim bGUN_cac_MeasurementDimension_cbc_Measure_02 As Boolean = False
                        If Not ctd Is Nothing Then
                            bGUN_cac_TransportEvent_Pickup = p_ValidaNuloVacio_Cadena(ctd.Descripcion)
                            bGUN_cac_TransportEvent_Delivery = p_ValidaNuloVacio_Cadena(ctd.CodigoUbigeoOrigen)
                            bGUN_cac_TransportEvent_Location = p_ValidaNuloVacio_Cadena(ctd.CodigoUbigeoDestino)
                            bGUN_cac_TransportEvent_Location_DeliveryTerms = (ctd.ValorReferencial > 0)
                        End If

                        If Not cvd Is Nothing Then
                            bGUN_cac_TransportEquipment_cbc_TypeCode = (cvd.ValorPreliminar > 0)
                            bGUN_cac_Delivery_cbc_Amount = p_ValidaNuloVacio_Cadena(cvd.CodigoMTC)
                            bGUN_cac_Delivery_cbc_Measure_01 = ((Not cvd.Indicador <= 0))
                            bGUN_cac_Delivery_cbc_Measure_02 = cvd.ValorTM > 0
                            ' The >= 0 tests mean a CargaUtil or CargaTM of 0 still writes a
                            ' measure of 0.
                            bGUN_cac_MeasurementDimension_cbc_Measure_01 = (cvd.CargaUtil >= 0)
                            bGUN_cac_MeasurementDimension_cbc_Measure_02 = (cvd.CargaTM >= 0)
                        End If

                        If HayUnVerdadero(New Boolean() {bGUN_cac_TransportEvent_Pickup _
                                                           , bGUN_cac_TransportEquipment_cbc_TypeCode _
                                                           , bGUN_cac_TransportEvent_Delivery _
                                                           , bGUN_cac_TransportEvent_Location _
                                                           , bGUN_cac_TransportEvent_Location_DeliveryTerms _
                                                           , bGUN_cac_Delivery_cbc_Amount _
                                                           , bGUN_cac_Delivery_cbc_Measure_01 _
                                                           , bGUN_cac_Delivery_cbc_Measure_02 _
                                                           , bGUN_cac_MeasurementDimension_cbc_Measure_01 _
                                                           , bGUN_cac_MeasurementDimension_cbc_Measure_02}) Then

                            ' A Consignment opens only when its position has some flagged data, so
                            ' empty positions are skipped.
                            .WriteStartElement("cac:Consignment")

                            ' The ID is the position number, not a running count of written
                            ' consignments. With three positions where the second is empty, the
                            ' IDs are 1 and 3.
                            p_WriteElementString(writer, i + 1, "cbc:ID", "Correlativo", "M")

                            ' The first group holds the stretch data plus the vehicle's
                            ' ValorPreliminar, written directly under Consignment in the order
                            ' below.
                            If HayUnVerdadero(New Boolean() {bGUN_cac_TransportEvent_Pickup _
                                                           , bGUN_cac_TransportEquipment_cbc_TypeCode _
                                                           , bGUN_cac_TransportEvent_Delivery _
                                                           , bGUN_cac_TransportEvent_Location _
                                                           , bGUN_cac_TransportEvent_Location_DeliveryTerms}) Then

                                ' ctd is read only under flags that are True only when ctd was
                                ' found, so a missing stretch is never dereferenced.
                                If bGUN_cac_TransportEvent_Pickup Then
                                    p_WriteElementString(writer, ctd.Descripcion, "cbc:CarrierServiceInstructions", "Descripcion", "M")
                                End If

                                ' This reads cvd even though it sits among the stretch elements.
                                ' Its flag is True only when cvd is not Nothing.
                                If bGUN_cac_TransportEquipment_cbc_TypeCode Then
                                    .WriteStartElement("cbc:DeclaredForCarriageValueAmount")
                                    p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(cvd.ValorPreliminar, 2).ToString("#0.00"), "ValorPreliminar", "M")
                                    .WriteEndElement()
                                End If

                                If bGUN_cac_TransportEvent_Delivery Then

                                    ' The pickup event carries the origin ubigeo, and the delivery
                                    ' event below carries the destination. Each opens three nested
                                    ' elements and closes all three.
                                    .WriteStartElement("cac:PlannedPickupTransportEvent")
                                    .WriteStartElement("cac:Location")
                                    .WriteStartElement("cbc:ID")

                                    p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                                    p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                                    p_WriteValues(writer, ctd.CodigoUbigeoOrigen, "CodigoUbigeoOrigen", "M")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If

                                If bGUN_cac_TransportEvent_Location Then
                                    .WriteStartElement("cac:PlannedDeliveryTransportEvent")
                                    .WriteStartElement("cac:Location")
                                    .WriteStartElement("cbc:ID")

                                    p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                                    p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                                    p_WriteValues(writer, ctd.CodigoUbigeoDestino, "CodigoUbigeoDestino", "M")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If

                                ' The stretch's reference value uses the same PEN two-decimal
                                ' format as the Delivery amounts, but unlike them it has no
                                ' cbc:ID.
                                If bGUN_cac_TransportEvent_Location_DeliveryTerms Then
                                    .WriteStartElement("cac:DeliveryTerms")
                                    .WriteStartElement("cbc:Amount")

                                    p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(ctd.ValorReferencial, 2).ToString("#0.00"), "ValorReferencial", "M")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                            End If

                            If HayUnVerdadero(New Boolean() {bGUN_cac_Delivery_cbc_Amount _
                                                               , bGUN_cac_Delivery_cbc_Measure_01 _
                                                               , bGUN_cac_Delivery_cbc_Measure_02 _
                                                               , bGUN_cac_MeasurementDimension_cbc_Measure_01 _
                                                               , bGUN_cac_MeasurementDimension_cbc_Measure_02}) Then

                                ' TransportHandlingUnit wraps the vehicle data: TransportEquipment
                                ' for the code, indicator and ValorTM, then the two load measures
                                ' as its siblings.
                                .WriteStartElement("cac:TransportHandlingUnit")

                                If HayUnVerdadero(New Boolean() {bGUN_cac_Delivery_cbc_Amount _
                                                               , bGUN_cac_Delivery_cbc_Measure_01 _
                                                               , bGUN_cac_Delivery_cbc_Measure_02}) Then
                                    .WriteStartElement("cac:TransportEquipment")
                                    If bGUN_cac_Delivery_cbc_Amount Then
                                        .WriteStartElement("cbc:SizeTypeCode")

                                        ' Both list attributes must come before p_WriteValues
                                        ' writes CodigoMTC as the element text.
                                        p_WriteAtributotString(writer, "PE:MTC", "listAgencyName", "PE:MTC", "M")
                                        p_WriteAtributotString(writer, "Configuracion Vehícular", "listName", "Configuracion Vehícular", "M")
                                        p_WriteValues(writer, cvd.CodigoMTC, "CodigoMTC", "M")
                                        .WriteEndElement()
                                    End If

                                    If bGUN_cac_Delivery_cbc_Measure_01 Then
                                        ' The text is "true" only when Indicador equals "1", so an
                                        ' Indicador of 2 passes the flag yet writes "false".
                                        p_WriteElementString(writer, IIf(cvd.Indicador = "1", "true", "false"), "cbc:ReturnabilityIndicator", "Indicador", "M")
                                    End If

                                    If bGUN_cac_Delivery_cbc_Measure_02 Then
                                        ' ValorTM sits three levels deep (Delivery, DeliveryTerms,
                                        ' Amount) inside TransportEquipment, and the three end
                                        ' calls close them innermost first.
                                        .WriteStartElement("cac:Delivery")
                                        .WriteStartElement("cac:DeliveryTerms")
                                        .WriteStartElement("cbc:Amount")

                                        p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(cvd.ValorTM, 2).ToString("#0.00"), "ValorTM", "M")
                                        .WriteEndElement()
                                        .WriteEndElement()
                                        .WriteEndElement()
                                    End If

                                    ' Closes TransportEquipment before the measures, which are
                                    ' written as its siblings.
                                    .WriteEndElement()
                                End If

                                If bGUN_cac_MeasurementDimension_cbc_Measure_01 Then
                                    .WriteStartElement("cac:MeasurementDimension")
                                    ' AttributeID 01 marks CargaUtil and 02 marks CargaTM, both in
                                    ' unit TNE. These values go to p_WriteValues without the
                                    ' rounding applied to amounts.
                                    p_WriteElementString(writer, "01", "cbc:AttributeID", "ID", "M")
                                    .WriteStartElement("cbc:Measure")

                                    p_WriteAtributotString(writer, "TNE", "unitCode", "unitCode", "M")
                                    p_WriteValues(writer, cvd.CargaUtil, "CargaUtil", "M")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If

                                If bGUN_cac_MeasurementDimension_cbc_Measure_02 Then
                                    .WriteStartElement("cac:MeasurementDimension")
                                    p_WriteElementString(writer, "02", "cbc:AttributeID", "ID", "M")
                                    .WriteStartElement("cbc:Measure")

                                    p_WriteAtributotString(writer, "TNE", "unitCode", "unitCode", "M")
                                    p_WriteValues(writer, cvd.CargaTM, "CargaTM", "M")
                                    .WriteEndElement()
                                    .WriteEndElement()
                                End If
                                ' Closes TransportHandlingUnit.
                                .WriteEndElement()

                            End If

                            ' Closes this position's Consignment.
                            .WriteEndElement()
                        End If

                    Next
                    ' Closes the Shipment after all positions have been written.
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception

            ' Uses the same "|Proc; ... Motivo;" wrapping, which the caller's Catch wraps again.
            Throw New Exception("|Proc;" & lc_NomMetd & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:AdditionalItemProperty made of a cbc:Name, a cbc:NameCode carrying the SUNAT
    ''' catalogue-55 list attributes, and a cbc:Value. descripcionValor is only the label passed
    ''' along with valor. Every helper call here passes "C" where the Delivery methods pass "M".
    ''' There is no Try, so helper exceptions reach the caller unwrapped.
    ''' </summary>
    Private Sub p_Genera_AdditionalItemProperty(ByRef writer As XmlTextWriter, ByVal descripcion As String, ByVal nameCode As String, ByVal valor As String, ByVal descripcionValor As String)
        With writer
            .WriteStartElement("cac:AdditionalItemProperty")

            p_WriteElementString(writer, descripcion, "cbc:Name", "Descripción", "C")
            ' The three list attributes must be written before p_WriteValues adds nameCode as the
            ' text.
            .WriteStartElement("cbc:NameCode")

            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "C")
            p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "C")
            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "C")
            p_WriteValues(writer, nameCode, "NameCode", "C")
            .WriteEndElement()

            p_WriteElementString(writer, valor, "cbc:Value", descripcionValor, "C")
            .WriteEndElement()
        End With
    End Sub

#End Region
End Class

' Writes the transport part of a detraction into an XML document through the caller's
' XmlTextWriter. For each transport item of a comprobante line, p_Genera_DetalleDetraccion emits a
' cac:Delivery with destination, origin, trip instructions and reference amounts, then passes the
' same item to p_Genera_DetalleDetraccion_Shipment_Consignment, which writes a cac:Shipment with
' one cac:Consignment per index position of the item's two detail lists. Both methods write at the
' writer's current position, so the caller must have the parent element open, and each element
' started here is closed here. Field values are first turned into Boolean flags, and a parent
' element is opened when HayUnVerdadero accepts the flags of its children. Failures are rethrown
' as a new Exception whose message names the procedure.
Imports System.Xml
Imports log4net
Imports Libreria.XML
Imports System.Data.SqlClient


Partial Public Class GeneraBXML_2_1

    ''' <summary>
    ''' Produces one cac:Delivery per non-Nothing entry of DetraccioDetalle.CargaTransporteDetalle,
    ''' but writes nothing for an entry whose eight flags fail the HayUnVerdadero check.
    ''' </summary>
    Private Sub p_Genera_DetalleDetraccion(ByVal writer As XmlTextWriter, ByVal comprobanteDetalle As ENComprobanteDetalle)

        Dim nombreProceso As String = "p_Genera_DetalleDetraccion"
        Try
            Dim w = writer
            ' DetraccioDetalle can be Nothing for a line without a detraction; the early exit
            ' keeps the loop from dereferencing it.
            Dim detalle = comprobanteDetalle.DetraccioDetalle

            If detalle Is Nothing Then
                Exit Sub
            End If

            For Each ctp In detalle.CargaTransporteDetalle

                ' Nothing entries in the list are skipped and produce no output.
                If ctp Is Nothing Then Continue For

                'Delivery
                Dim despatch_DespatchAddressID = ModUtil.p_ValidaNuloVacio_Cadena(ctp.CodigoUbigeoOrigen)
                ' Every field is reduced to a flag before any element is opened, because an
                ' XmlTextWriter cannot take back an element once it has started, and the nesting
                ' decisions below depend on which children will exist.
                Dim despatch_DespatchAddressLine = ModUtil.p_ValidaNuloVacio_Cadena(ctp.DireccionOrigen)
                Dim delivery_DeliveryLocationAddressID = ModUtil.p_ValidaNuloVacio_Cadena(ctp.CodigoUbigeoDestino)
                Dim delivery_DeliveryLocationAddressLine = ModUtil.p_ValidaNuloVacio_Cadena(ctp.DireccionDestino)
                ' The instructions flag is True when at least one DetalleViaje entry passes
                ' p_ValidaNuloVacio_Cadena; a Nothing list counts as 0. Example: three entries of
                ' which one passes give a Count of 1, so the flag is True.
                Dim despatch_Instructions = If(ctp.DetalleViaje Is Nothing, 0, ctp.DetalleViaje.Where(
                    Function(x) ModUtil.p_ValidaNuloVacio_Cadena(x)).ToList().Count) > 0

                ' The reference amounts are tested with >= 0, so a zero value still sets its flag
                ' and emits its DeliveryTerms; only a negative value suppresses it. These flags
                ' are also in the outer check, so an item whose amounts are all 0 still opens
                ' cac:Delivery.
                Dim deliveryTerms_ValorReferencialTrans = ctp.ValorReferencialTrans >= 0D
                Dim deliveryTerms_ValorReferencialEfectiva = ctp.ValorReferencialEfectiva >= 0D
                Dim deliveryTerms_ValorReferencialUtil = ctp.ValorReferencialUtil >= 0D

                'Condición de obligatoriedad entre elementos y subelementos
                If HayUnVerdadero({
                    despatch_DespatchAddressID, despatch_DespatchAddressLine,
                    delivery_DeliveryLocationAddressID, delivery_DeliveryLocationAddressLine,
                    despatch_Instructions,
                    deliveryTerms_ValorReferencialTrans, deliveryTerms_ValorReferencialEfectiva,
                    deliveryTerms_ValorReferencialUtil
                    }) Then

                    '1 Delivery
                    w.WriteStartElement("cac:Delivery")

                    ' DeliveryLocation is built from the Destino fields and the origin fields go
                    ' to Despatch below. Address is opened inside it only when one of the two
                    ' destination flags is set, so it never stays empty.
                    If HayUnVerdadero({delivery_DeliveryLocationAddressID, delivery_DeliveryLocationAddressLine}) Then
                        '1.1 DeliveryLocation
                        w.WriteStartElement("cac:DeliveryLocation")

                        '1.1.1 Address
                        w.WriteStartElement("cac:Address")

                        '1.1.1.1 ID
                        If delivery_DeliveryLocationAddressID Then
                            ' The two scheme attribute calls come before p_WriteValues because
                            ' XmlTextWriter accepts attributes on an element only before its
                            ' content is written.
                            w.WriteStartElement("cbc:ID")
                            ModUtil.p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                            ModUtil.p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                            ModUtil.p_WriteValues(writer, ctp.CodigoUbigeoDestino, "CodigoUbigeoDestino", "M")
                            w.WriteEndElement() ' </cbc:ID>
                        End If

                        '1.1.1.2 AddressLine
                        If delivery_DeliveryLocationAddressLine Then
                            w.WriteStartElement("cac:AddressLine")
                            ModUtil.p_WriteElementString(writer, ctp.DireccionDestino, "cbc:Line", "DireccionDestino", "M")
                            w.WriteEndElement() ' </cac:AddressLine>
                        End If

                        w.WriteEndElement() ' </cac:Address>
                        w.WriteEndElement() ' </cac:DeliveryLocation>
                    End If


                    ' Despatch opens when any instruction or origin flag is set. Its instructions
                    ' are written before DespatchAddress, which fixes that child order.
                    If HayUnVerdadero({despatch_Instructions, despatch_DespatchAddressID, despatch_DespatchAddressLine}) Then
                        '1.2 Despatch
                        w.WriteStartElement("cac:Despatch")

                        '1.2.1 Instructions
                        If despatch_Instructions Then
                            ' Each DetalleViaje entry becomes its own cbc:Instructions, including
                            ' entries that did not pass the check behind despatch_Instructions;
                            ' one passing entry is enough for the whole list to be written.
                            For Each instruction In ctp.DetalleViaje
                                ModUtil.p_WriteElementString(writer, instruction, "cbc:Instructions", "DetalleViaje", "M")
                            Next
                        End If

                        '1.2.2 DespatchAddress
                        If HayUnVerdadero({despatch_DespatchAddressID, despatch_DespatchAddressLine}) Then
                            '1.2.2.1 DespatchAddress
                            w.WriteStartElement("cac:DespatchAddress")

                            '1.2.2.1.1 ID
                            If despatch_DespatchAddressID Then
                                w.WriteStartElement("cbc:ID")
                                ModUtil.p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                                ModUtil.p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                                ModUtil.p_WriteValues(writer, ctp.CodigoUbigeoOrigen, "CodigoUbigeoOrigen", "M")
                                w.WriteEndElement() ' </cbc:ID>
                            End If

                            '1.2.2.1.2 AddressLine
                            If despatch_DespatchAddressLine Then
                                w.WriteStartElement("cac:AddressLine")
                                ModUtil.p_WriteElementString(writer, ctp.DireccionOrigen, "cbc:Line", "DireccionOrigen", "M")
                                w.WriteEndElement() ' </cac:AddressLine>
                            End If

                            w.WriteEndElement() ' </cac:DespatchAddress>
                        End If

                        w.WriteEndElement() ' </cac:Despatch>
                    End If

                    '1.3 DeliveryTerms
                    If deliveryTerms_ValorReferencialTrans Then
                        ' Each reference amount gets its own cac:DeliveryTerms, told apart by a
                        ' fixed ID: 01 for ValorReferencialTrans, 02 for ValorReferencialEfectiva
                        ' and 03 for ValorReferencialUtil, written in that order.
                        w.WriteStartElement("cac:DeliveryTerms")

                        '1.3.1 ID
                        ModUtil.p_WriteElementString(writer, "01", "cbc:ID", "ID", "M")

                        '1.3.2 Amount
                        w.WriteStartElement("cbc:Amount")
                        ModUtil.p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                        ' The amount is rounded to two places and formatted with at least one
                        ' integer digit, so 1234.567 becomes "1234.57" and 0.5 becomes "0.50". The
                        ' currencyID here is the literal PEN.
                        ModUtil.p_WriteValues(writer, Math.Round(ctp.ValorReferencialTrans, 2).ToString("#0.00"), "ValorReferencialTrans", "M")
                        w.WriteEndElement() ' </cbc:Amount>

                        w.WriteEndElement() ' </cac:DeliveryTerms>
                    End If

                    ' This follows the same pattern as the 01 block, for ValorReferencialEfectiva
                    ' with ID 02.
                    If deliveryTerms_ValorReferencialEfectiva Then
                        w.WriteStartElement("cac:DeliveryTerms")

                        '1.4.1 ID
                        ModUtil.p_WriteElementString(writer, "02", "cbc:ID", "ID", "M")

                        '1.4.2 Amount
                        w.WriteStartElement("cbc:Amount")
                        ModUtil.p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                        ModUtil.p_WriteValues(writer, Math.Round(ctp.ValorReferencialEfectiva, 2).ToString("#0.00"), "ValorReferencialEfectiva", "M")
                        w.WriteEndElement() ' </cbc:Amount>

                        w.WriteEndElement() ' </cac:DeliveryTerms>
                    End If

                    ' This follows the same pattern again, for ValorReferencialUtil with ID 03.
                    If deliveryTerms_ValorReferencialUtil Then
                        '1.5 DeliveryTerms
                        w.WriteStartElement("cac:DeliveryTerms")

                        '1.5.1 ID
                        ModUtil.p_WriteElementString(writer, "03", "cbc:ID", "ID", "M")

                        '1.5.2 Amount
                        w.WriteStartElement("cbc:Amount")
                        ModUtil.p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                        ModUtil.p_WriteValues(writer, Math.Round(ctp.ValorReferencialUtil, 2).ToString("#0.00"), "ValorReferencialUtil", "M")
                        w.WriteEndElement() ' </cbc:Amount>

                        w.WriteEndElement() ' </cac:DeliveryTerms>
                    End If

                    '2 Shipment
                    p_Genera_DetalleDetraccion_Shipment_Consignment(writer, ctp)

                    ' Delivery is closed only after the Shipment call, so cac:Shipment becomes the
                    ' last child of this cac:Delivery; each branch above has already closed the
                    ' elements it opened.
                    w.WriteEndElement() ' </cac:Delivery>
                End If
            Next

            ' Clearing w only drops the local alias; writer stays open and positioned for the
            ' caller.
            w = Nothing
        Catch ex As Exception
            ' The message is "|Proc;p_Genera_DetalleDetraccion Motivo;" followed by the original
            ' text. A failure inside the Shipment method is already wrapped, so it arrives here as
            ' "|Proc;p_Genera_DetalleDetraccion
            ' Motivo;|Proc;p_Genera_DetalleDetraccion_Shipment_Consignment Motivo;…".
            Throw New Exception("|Proc;" & nombreProceso & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the cac:Shipment for one transport item by pairing CargaTramoDetalle and
    ''' CargaVehiculoDetalle by index. Position x takes entry x of each list, either of which may be
    ''' missing, and becomes the cac:Consignment numbered x + 1. It runs while the caller's
    ''' cac:Delivery is open.
    ''' </summary>
    Private Sub p_Genera_DetalleDetraccion_Shipment_Consignment(ByVal writer As XmlTextWriter, ByVal ctp As ENCargaTransporteDetalle)

        Dim nombreProceso As String = "p_Genera_DetalleDetraccion_Shipment_Consignment"
        Try
            Dim w = writer

            ' Counts the CargaTramoDetalle entries that carry at least one usable field, with a
            ' Nothing list counting as 0. The predicate repeats the per-position leg flags
            ' computed later.
            Dim cantidadTramosV = If(ctp.CargaTramoDetalle Is Nothing, 0, ctp.CargaTramoDetalle.Where(
                Function(ctd) ctd IsNot Nothing AndAlso
                    (
                    ModUtil.p_ValidaNuloVacio_Cadena(ctd.Descripcion) OrElse
                    ModUtil.p_ValidaNuloVacio_Cadena(ctd.CodigoUbigeoOrigen) OrElse
                    ModUtil.p_ValidaNuloVacio_Cadena(ctd.CodigoUbigeoDestino) OrElse
                    ctd.ValorReferencial > 0)
                ).ToList().Count)

            ' This is the same count for vehicle entries. Because CargaUtil and CargaTM are tested
            ' with >= 0, any non-Nothing entry with loads of zero or more is counted even when its
            ' other fields are empty.
            Dim cantidadVehiculosV = If(ctp.CargaVehiculoDetalle Is Nothing, 0, ctp.CargaVehiculoDetalle.Where(
                Function(cvd) cvd IsNot Nothing AndAlso
                    (
                    cvd.ValorPreliminar > 0 OrElse
                    ModUtil.p_ValidaNuloVacio_Cadena(cvd.CodigoMTC) OrElse
                    cvd.Indicador > 0 OrElse
                    cvd.ValorTM > 0 OrElse
                    cvd.CargaUtil >= 0 OrElse
                    cvd.CargaTM >= 0)
                ).ToList().Count)

            ' Takes the larger of the two counts, and only whether it is above zero is used.
            ' Example: 2 usable legs and 0 usable vehicles give 2, so Shipment is written; 0 and 0
            ' give 0, and nothing is written.
            Dim cantidadConsignment As Integer = IIf(cantidadTramosV > cantidadVehiculosV, cantidadTramosV, cantidadVehiculosV)

            If cantidadConsignment > 0 Then

                '2 Shipment
                w.WriteStartElement("cac:Shipment")
                ' The Shipment ID is the fixed text 01, since at most one Shipment is written per
                ' transport item.
                ModUtil.p_WriteElementString(writer, "01", "cbc:ID", "Correlativo", "M")

                ' The loop runs over the raw list lengths, Nothing entries included, rather than
                ' over the usable counts, so the index positions of both lists stay aligned.
                ' Example: 3 leg entries and 1 vehicle entry give positions 0 to 2, with a vehicle
                ' present only at 0.
                Dim cantidadPosiciones As Integer = Math.Max(
                    If(ctp.CargaTramoDetalle Is Nothing, 0, ctp.CargaTramoDetalle.Count()),
                    If(ctp.CargaVehiculoDetalle Is Nothing, 0, ctp.CargaVehiculoDetalle.Count()))

                For x = 0 To cantidadPosiciones - 1

                    Dim CargaTramoDetalleI As ENCargaTramoDetalle = Nothing
                    ' An index past the end of a list, or a Nothing list, throws inside this
                    ' inline Try and is swallowed, which leaves the variable Nothing; this is how
                    ' the shorter list is padded. In the example above, positions 1 and 2 get a
                    ' Nothing vehicle.
                    Try : CargaTramoDetalleI = ctp.CargaTramoDetalle(x) : Catch : End Try
                    Dim CargaVehiculoDetalleI As ENCargaVehiculoDetalle = Nothing
                    Try : CargaVehiculoDetalleI = ctp.CargaVehiculoDetalle(x) : Catch : End Try

                    'TRAMO
                    Dim Descripcion = False
                    Dim PlannedPickupTransportEventLocationID = False
                    Dim PlannedDeliveryTransportEventLocationID = False
                    Dim DeliveryTermsID = False

                    ' With no leg at this position, the four leg flags stay False and no leg
                    ' element is written.
                    If CargaTramoDetalleI IsNot Nothing Then

                        Descripcion = ModUtil.p_ValidaNuloVacio_Cadena(CargaTramoDetalleI.Descripcion)
                        PlannedPickupTransportEventLocationID = ModUtil.p_ValidaNuloVacio_Cadena(CargaTramoDetalleI.CodigoUbigeoOrigen)
                        PlannedDeliveryTransportEventLocationID = ModUtil.p_ValidaNuloVacio_Cadena(CargaTramoDetalleI.CodigoUbigeoDestino)
                        DeliveryTermsID = CargaTramoDetalleI.ValorReferencial > 0
                    End If

                    'VEHICULO
                    Dim CarrierServiceInstructions = False
                    Dim SizeTypeCode = False
                    Dim ReturnabilityIndicator = False
                    Dim Amount = False
                    Dim MeasurementDimension_CargaUtil = False
                    Dim MeasurementDimension_CargaTM = False

                    If CargaVehiculoDetalleI IsNot Nothing Then

                        CarrierServiceInstructions = CargaVehiculoDetalleI.ValorPreliminar > 0
                        SizeTypeCode = ModUtil.p_ValidaNuloVacio_Cadena(CargaVehiculoDetalleI.CodigoMTC)
                        ReturnabilityIndicator = CargaVehiculoDetalleI.Indicador > 0
                        Amount = CargaVehiculoDetalleI.ValorTM > 0
                        ' As in the count above, both load flags use >= 0, so a present vehicle
                        ' with zero loads still writes both MeasurementDimension elements.
                        MeasurementDimension_CargaUtil = CargaVehiculoDetalleI.CargaUtil >= 0
                        MeasurementDimension_CargaTM = CargaVehiculoDetalleI.CargaTM >= 0

                    End If

                    ' A position whose ten flags are all False writes no Consignment, yet x still
                    ' advances, so the written IDs can skip numbers. For example, if position 1 is
                    ' empty, the Consignments carry IDs 1 and 3.
                    If HayUnVerdadero({
                        Descripcion, CarrierServiceInstructions, PlannedPickupTransportEventLocationID, PlannedDeliveryTransportEventLocationID,
                        DeliveryTermsID, SizeTypeCode, ReturnabilityIndicator, Amount, MeasurementDimension_CargaUtil,
                        MeasurementDimension_CargaTM}) Then

                        '2.1 Consignment
                        w.WriteStartElement("cac:Consignment")
                        ' The ID is the 1-based position, not a running count of the Consignments
                        ' written.
                        ModUtil.p_WriteElementString(writer, x + 1, "cbc:ID", "Correlativo", "M")

                        '2.1 Consignment
                        If HayUnVerdadero({
                            Descripcion, CarrierServiceInstructions, PlannedPickupTransportEventLocationID, PlannedDeliveryTransportEventLocationID,
                            DeliveryTermsID
                        }) Then

                            '2.1.1 CarrierServiceInstructions
                            If Descripcion Then
                                ModUtil.p_WriteElementString(writer, CargaTramoDetalleI.Descripcion, "cbc:CarrierServiceInstructions", "Descripcion", "M")
                            End If

                            '2.1.2 DeclaredForCarriageValueAmount
                            If CarrierServiceInstructions Then
                                ' The flag named CarrierServiceInstructions holds ValorPreliminar
                                ' > 0 from the vehicle. It controls this amount element, not the
                                ' cbc:CarrierServiceInstructions written just above from the leg's
                                ' Descripcion.
                                w.WriteStartElement("cbc:DeclaredForCarriageValueAmount")
                                ModUtil.p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                ModUtil.p_WriteValues(writer, Math.Round(CargaVehiculoDetalleI.ValorPreliminar, 2).ToString("#0.00"), "ValorPreliminar", "M")
                                w.WriteEndElement()
                            End If

                            '2.1.3 PlannedPickupTransportEvent
                            If PlannedPickupTransportEventLocationID Then
                                ' The pickup and delivery events carry the leg's origin and
                                ' destination Ubigeo codes inside Location/ID, with the same two
                                ' scheme attributes as the Delivery addresses.
                                w.WriteStartElement("cac:PlannedPickupTransportEvent")

                                w.WriteStartElement("cac:Location")

                                w.WriteStartElement("cbc:ID")
                                ModUtil.p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                                ModUtil.p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                                ModUtil.p_WriteValues(writer, CargaTramoDetalleI.CodigoUbigeoOrigen, "CodigoUbigeoOrigen", "M")
                                w.WriteEndElement()

                                w.WriteEndElement() ' "cac:Location"

                                w.WriteEndElement() ' "cac:PlannedPickupTransportEvent"
                            End If


                            '2.1.4 PlannedDeliveryTransportEvent
                            If PlannedDeliveryTransportEventLocationID Then
                                w.WriteStartElement("cac:PlannedDeliveryTransportEvent")

                                w.WriteStartElement("cac:Location")

                                w.WriteStartElement("cbc:ID")
                                ModUtil.p_WriteAtributotString(writer, "Ubigeos", "schemeName", "Ubigeos", "M")
                                ModUtil.p_WriteAtributotString(writer, "PE:INEI", "schemeAgencyName", "PE:INEI", "M")
                                ModUtil.p_WriteValues(writer, CargaTramoDetalleI.CodigoUbigeoDestino, "CodigoUbigeoDestino", "M")
                                w.WriteEndElement()

                                w.WriteEndElement() ' "cac:Location"

                                w.WriteEndElement() ' "cac:PlannedDeliveryTransportEvent"
                            End If

                            '2.1.5 DeliveryTerms
                            If DeliveryTermsID Then
                                ' Unlike the item-level DeliveryTerms, this one has no cbc:ID and
                                ' holds only the leg's ValorReferencial, written when it is above
                                ' zero.
                                w.WriteStartElement("cac:DeliveryTerms")

                                '2.1.5.1 Amount
                                w.WriteStartElement("cbc:Amount")
                                ModUtil.p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                ModUtil.p_WriteValues(writer, Math.Round(CargaTramoDetalleI.ValorReferencial, 2).ToString("#0.00"), "ValorReferencial", "M")
                                w.WriteEndElement()

                                w.WriteEndElement()
                            End If

                        End If

                        '2.2 TransportHandlingUnit
                        If HayUnVerdadero({
                            SizeTypeCode, ReturnabilityIndicator, Amount, MeasurementDimension_CargaUtil,
                            MeasurementDimension_CargaTM}) Then

                            ' TransportHandlingUnit uses only vehicle fields. It opens when one of
                            ' the five vehicle flags is set and wraps TransportEquipment and the
                            ' MeasurementDimension entries.
                            w.WriteStartElement("cac:TransportHandlingUnit")

                            '2.2.1 TransportEquipment
                            If HayUnVerdadero({SizeTypeCode, ReturnabilityIndicator, Amount}) Then
                                ' TransportEquipment is opened only for the code, indicator and
                                ' ValorTM flags, so a vehicle with just loads skips it and writes
                                ' only MeasurementDimension.
                                w.WriteStartElement("cac:TransportEquipment")

                                '2.2.1.1 CodigoMTC
                                If SizeTypeCode Then
                                    w.WriteStartElement("cbc:SizeTypeCode")
                                    ModUtil.p_WriteAtributotString(writer, "PE:MTC", "listAgencyName", "PE:MTC", "M")
                                    ModUtil.p_WriteAtributotString(writer, "Configuracion Vehícular", "listName", "Configuracion Vehícular", "M")
                                    ModUtil.p_WriteValues(writer, CargaVehiculoDetalleI.CodigoMTC, "CodigoMTC", "M")
                                    w.WriteEndElement()
                                End If

                                '2.2.1.2 Indicador
                                If ReturnabilityIndicator Then
                                    ' Indicador > 0 decides whether the element appears, while
                                    ' equality with "1" decides its text, so a value of 1 writes
                                    ' true and a value of 2 writes false.
                                    ModUtil.p_WriteElementString(writer, IIf(CargaVehiculoDetalleI.Indicador = "1", "true", "false"), "cbc:ReturnabilityIndicator", "Indicador", "M")
                                End If

                                '2.2.1.3 ValorTM
                                If Amount Then
                                    ' ValorTM is nested as Delivery/DeliveryTerms/Amount inside
                                    ' TransportEquipment; this cac:Delivery is separate from the
                                    ' one the caller has open around the Shipment.
                                    w.WriteStartElement("cac:Delivery")
                                    w.WriteStartElement("cac:DeliveryTerms")

                                    w.WriteStartElement("cbc:Amount")
                                    ModUtil.p_WriteAtributotString(writer, "PEN", "currencyID", "CodigoMoneda", "M")
                                    ModUtil.p_WriteValues(writer, Math.Round(CargaVehiculoDetalleI.ValorTM, 2).ToString("#0.00"), "ValorTM", "M")
                                    w.WriteEndElement()

                                    w.WriteEndElement() ' "cac:DeliveryTerms"
                                    w.WriteEndElement() ' "cac:Delivery"
                                End If

                                w.WriteEndElement() ' </cac:TransportEquipment>
                            End If

                            '2.2.2 MeasurementDimension
                            If MeasurementDimension_CargaUtil Then
                                ' AttributeID 01 marks CargaUtil and 02 marks CargaTM. Both use
                                ' unitCode TNE, and their values are passed to p_WriteValues
                                ' without the two-decimal rounding used for amounts.
                                w.WriteStartElement("cac:MeasurementDimension")
                                ModUtil.p_WriteElementString(writer, "01", "cbc:AttributeID", "ID", "M")

                                '2.2.2.1 Measure
                                w.WriteStartElement("cbc:Measure")
                                ModUtil.p_WriteAtributotString(writer, "TNE", "unitCode", "unitCode", "M")
                                ModUtil.p_WriteValues(writer, CargaVehiculoDetalleI.CargaUtil, "CargaUtil", "M")
                                w.WriteEndElement()

                                w.WriteEndElement() ' </cac:MeasurementDimension>
                            End If

                            '2.2.2 MeasurementDimension
                            If MeasurementDimension_CargaTM Then
                                w.WriteStartElement("cac:MeasurementDimension")
                                ModUtil.p_WriteElementString(writer, "02", "cbc:AttributeID", "ID", "M")

                                '2.2.2.1 Measure
                                w.WriteStartElement("cbc:Measure")
                                ModUtil.p_WriteAtributotString(writer, "TNE", "unitCode", "unitCode", "M")
                                ModUtil.p_WriteValues(writer, CargaVehiculoDetalleI.CargaTM, "CargaTM", "M")
                                w.WriteEndElement()

                                w.WriteEndElement() ' </cac:MeasurementDimension>
                            End If

                            ' Each WriteEndElement in this branch matches a start in the same
                            ' branch, so every Consignment is fully closed before the next
                            ' position begins.
                            w.WriteEndElement() ' </cac:TransportHandlingUnit>
                        End If

                        w.WriteEndElement() ' </cac:Consignment>

                    End If

                Next

                ' Shipment is closed inside the same cantidadConsignment branch that opened it, so
                ' no unmatched end is written when there are no consignments.
                w.WriteEndElement() '</cac:Shipment>
            End If

            w = Nothing
        Catch ex As Exception
            ' The failure is wrapped the same way as in the caller, and the caller's Catch then
            ' wraps this message a second time.
            Throw New Exception("|Proc;" & nombreProceso & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

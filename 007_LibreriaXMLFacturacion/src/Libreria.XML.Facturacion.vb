Imports Libreria.XML
Imports log4net
Imports System.reflection
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Partial Public Class GeneraXML_2_1

#Region "XML Datos Comercio Exterior"
    ''' <summary>
    ''' Turns the first foreign-trade entry of a receipt into a flat run of "evdaria:" XML elements
    ''' on the caller's writer, skipping every field that is unset. It reads only
    ''' comprobante.ComercioExterior(0) and writes nothing when that list is Nothing or empty. Plain
    ''' text fields go through p_WriteElementString or p_WriteElementStringNulo; grouped data such
    ''' as volume, weights, shipment costs and concepts are wrapped in start/end element pairs
    ''' written on the Writer_tmp alias of the same writer. Some numeric amounts are formatted by
    ''' ProcesaFactura.f_transformar_decimales first. Any exception is rethrown with this method's
    ''' name in the message.
    ''' </summary>
    Friend Sub p_Genera_DatosComercioExteriorCabecera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is a shared field read by the Catch block, so it must be set before any write;
        ' otherwise the error text would name whichever method set it last.
        _strGrupo = "p_Genera_DatosComercioExteriorCabecera_UBLExtensions"
        Dim Writer_tmp As XmlTextWriter
        Try
            ' One ProcesaFactura instance per call, used only to format decimal amounts through
            ' f_transformar_decimales.
            Dim mod_proceso As New ProcesaFactura
            ' A null list and an empty list both end the method without writing anything; the two
            ' checks are nested so Count is never read on Nothing.
            If Not comprobante.ComercioExterior Is Nothing Then
                If comprobante.ComercioExterior.Count <> 0 Then
                    Dim comercioExterior As ENComercioExterior
                    ' Only the first entry is serialized; any further entries in the list are
                    ' ignored.
                    comercioExterior = comprobante.ComercioExterior(0)
                    ' Writer_tmp holds the same XmlTextWriter object as writer, so start and end
                    ' elements written through it wrap the children written through writer in one
                    ' stream. Every WriteStartElement below needs its matching WriteEndElement in
                    ' the same branch, or later siblings would nest inside the open element.
                    Writer_tmp = writer

                    ' These three fields are passed to the helper with no guard here, so they go
                    ' out whatever their value.
                    p_WriteElementString(writer, comercioExterior.ReferenciaExportacion, "evdaria:Reference", "ReferenciaExportacion", "C")
                    p_WriteElementString(writer, comercioExterior.Marcas, "evdaria:Marks", "Marcas", "C")
                    p_WriteElementString(writer, comercioExterior.Indicador, "evdaria:ComexIndicator", "Indicador", "C")
                    ' The fields from here to CondicionVenta and beyond are checked only against
                    ' Nothing, so an empty string still reaches the helper, unlike the fields
                    ' guarded by p_ValidaNuloVacio_Cadena.
                    If Not comercioExterior.Embarcacion Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.Embarcacion, "evdaria:Vessel", "Embarcacion", "C")
                    End If
                    If Not comercioExterior.PuertoEmbarque Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.PuertoEmbarque, "evdaria:PortLoading", "PuertoEmbarque", "C")
                    End If
                    If Not comercioExterior.PuertoDesembarque Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.PuertoDesembarque, "evdaria:Portlanding", "PuertoDesembarque", "C")
                    End If
                    ' The insurer is the only text field written as CDATA, inside an
                    ' evdaria:Insurer element opened and closed around the p_WriteCData call.
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Asegurador) Then
                        Writer_tmp.WriteStartElement("evdaria:Insurer")
                        p_WriteCData(writer, comercioExterior.Asegurador, "Asegurador", "C")
                        Writer_tmp.WriteEndElement()
                    End If
                    If Not comercioExterior.CondicionVenta Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.CondicionVenta, "evdaria:ConditionSale", "CondicionVenta", "C")
                    End If
                    If Not comercioExterior.BancoIntermediador Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.BancoIntermediador, "evdaria:IntermediaryBank", "BancoIntermediador", "C")
                    End If
                    If Not comercioExterior.Incoterm Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.Incoterm, "evdaria:Incoterm", "Incoterm", "C")
                    End If
                    If Not comercioExterior.Operador Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.Operador, "evdaria:Operator", "Operador", "C")
                    End If
                    If Not comercioExterior.Proforma Is Nothing Then
                        p_WriteElementString(writer, comercioExterior.Proforma, "evdaria:Order", "Nro_Proforma", "C")
                    End If
                    ' An unset DateTime formats as "0001-01-01", so this comparison skips a date
                    ' that was never assigned. The same test guards FechaExportacion and
                    ' FechaServicio below, and those dates keep the date-only format.
                    If comercioExterior.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                        p_WriteElementString(writer, comercioExterior.Fecha.ToString("yyyy-MM-dd"), "evdaria:Date", "Fecha", "C")
                    End If
                    ' From here on, most text fields are written only when
                    ' p_ValidaNuloVacio_Cadena returns True for them.
                    If p_ValidaNuloVacio_Cadena(comercioExterior.AgenciaAduana) Then
                        p_WriteElementString(writer, comercioExterior.AgenciaAduana, "evdaria:CustomerBroker", "AgenciaAduana", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.RepresentanteAgente) Then
                        p_WriteElementString(writer, comercioExterior.RepresentanteAgente, "evdaria:RepresentativeAgent", "RepresentanteAgente", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Linea) Then
                        p_WriteElementString(writer, comercioExterior.Linea, "evdaria:Line", "Linea", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Viaje) Then
                        p_WriteElementString(writer, comercioExterior.Viaje, "evdaria:Trip", "Viaje", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Aerolinea) Then
                        p_WriteElementString(writer, comercioExterior.Aerolinea, "evdaria:AirLine", "Aerolinea", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Lote) Then
                        p_WriteElementString(writer, comercioExterior.Lote, "evdaria:Lot", "Lote", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.CodigoGuia) Then
                        p_WriteElementString(writer, comercioExterior.CodigoGuia, "evdaria:GuideCode", "CodigoGuia", "C")

                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Poliza) Then
                        p_WriteElementString(writer, comercioExterior.Poliza, "evdaria:Policy", "Poliza", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Sunad) Then
                        p_WriteElementString(writer, comercioExterior.Sunad, "evdaria:Sunad", "Sunad", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Dias) Then
                        p_WriteElementString(writer, comercioExterior.Dias, "evdaria:Day", "Dias", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.TipoCarga) Then
                        p_WriteElementString(writer, comercioExterior.TipoCarga, "evdaria:TypeFreight", "TipoCarga", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroConfirmacion) Then
                        p_WriteElementString(writer, comercioExterior.NumeroConfirmacion, "evdaria:ConfirmationNumber", "NumeroConfirmacion", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.AgAduana) Then
                        p_WriteElementString(writer, comercioExterior.AgAduana, "evdaria:Aduana", "AgAduana", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Manifiesto) Then
                        p_WriteElementString(writer, comercioExterior.Manifiesto, "evdaria:Manifest", "Manifiesto", "C")
                    End If
                    ' IncotermBase and several later fields use p_WriteElementStringNulo rather
                    ' than p_WriteElementString, with the same name, label and flag arguments.
                    If p_ValidaNuloVacio_Cadena(comercioExterior.IncotermBase) Then
                        p_WriteElementStringNulo(writer, comercioExterior.IncotermBase, "evdaria:BasedIncoterm", "IncotermBase", "C")
                    End If
                    ' Same unset-date test as Fecha; for example, a FechaExportacion left at
                    ' DateTime.MinValue produces no evdaria:ExportDate element.
                    If comercioExterior.FechaExportacion.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                        p_WriteElementString(writer, comercioExterior.FechaExportacion.ToString("yyyy-MM-dd"), "evdaria:ExportDate", "fechaExportacion", "C")
                    End If
                    ' Writes one evdaria:DescriptionMerchandise wrapper holding one evdaria:detail
                    ' per string in list order; a null or empty list writes no wrapper at all.
                    If Not comercioExterior.DescripcionMercaderia Is Nothing Then
                        If comercioExterior.DescripcionMercaderia.Count > 0 Then
                            Writer_tmp.WriteStartElement("evdaria:DescriptionMerchandise")
                            For Each ItemDesc As String In comercioExterior.DescripcionMercaderia
                                p_WriteElementStringNulo(writer, ItemDesc, "evdaria:detail", "DescriptionMerchandise", "C")
                            Next
                            Writer_tmp.WriteEndElement()
                        End If
                    End If
                    ' Volume takes one of two shapes. With a unit, an evdaria:Volume element gets
                    ' a UnitCode attribute followed by the formatted value. Without a unit, it is
                    ' a plain element holding only the value. A volume of zero or less writes
                    ' nothing, even when a unit is set.
                    If comercioExterior.Volumen > 0 Then
                        If p_ValidaNuloVacio_Cadena(comercioExterior.VolumenUnidad) Then
                            Writer_tmp.WriteStartElement("evdaria:Volume")
                            ' The attribute has to be written right after WriteStartElement and
                            ' before any content, because XmlTextWriter only accepts attributes
                            ' while the start tag is still open.
                            p_WriteAtributotString(writer, comercioExterior.VolumenUnidad, "UnitCode", "VolumenUnidad", "M")
                            p_WriteValues(writer, mod_proceso.f_transformar_decimales(comercioExterior.Volumen), "Volumen", "M")
                            Writer_tmp.WriteEndElement()
                        Else
                            p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.Volumen), "evdaria:Volume", "Volumen", "C")
                        End If
                    End If
                    ' Quantity follows the same two shapes as volume, chosen by whether
                    ' CantidadUnidad passes the guard.
                    If comercioExterior.cantidad > 0 Then
                        If p_ValidaNuloVacio_Cadena(comercioExterior.CantidadUnidad) Then
                            Writer_tmp.WriteStartElement("evdaria:Quantity")
                            p_WriteAtributotString(writer, comercioExterior.CantidadUnidad, "UnitCode", "CantidadUnidad", "M")
                            p_WriteValues(writer, mod_proceso.f_transformar_decimales(comercioExterior.cantidad), "cantidad", "M")
                            Writer_tmp.WriteEndElement()
                        Else
                            p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.cantidad), "evdaria:Quantity", "cantidad", "C")
                        End If
                    End If
                    ' Coil and pallet counts are passed to the helper without
                    ' f_transformar_decimales and are written only when greater than zero.
                    If comercioExterior.bobina > 0 Then
                        p_WriteElementString(writer, comercioExterior.bobina, "evdaria:Coil", "bobina", "C")
                    End If
                    If comercioExterior.paleta > 0 Then
                        p_WriteElementString(writer, comercioExterior.paleta, "evdaria:pallets", "paleta", "C")
                    End If
                    ' The letter-of-guarantee, boarding-type and Incoterm-detail fields all use
                    ' the Nulo helper behind the same guard.
                    If p_ValidaNuloVacio_Cadena(comercioExterior.CondicionCartaFianza) Then
                        p_WriteElementStringNulo(writer, comercioExterior.CondicionCartaFianza, "evdaria:ConditionLetterGuarantee", "CondicionCartaFianza", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroCartaFianza) Then
                        p_WriteElementStringNulo(writer, comercioExterior.NumeroCartaFianza, "evdaria:NumberLetterGuarantee", "NumeroCartaFianza", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.TipoEmbarque) Then
                        p_WriteElementStringNulo(writer, comercioExterior.TipoEmbarque, "evdaria:BoardingType", "TipoEmbarque", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.IncotermDetalle) Then
                        p_WriteElementStringNulo(writer, comercioExterior.IncotermDetalle, "evdaria:IncotermDetail", "IncotermDetalle", "C")
                    End If
                    ' Merchandise size follows the same pattern as volume: an attribute form when
                    ' a unit is present, a plain element otherwise, and nothing when the size is
                    ' zero or less.
                    If comercioExterior.TamanhoMercaderia > 0 Then
                        If p_ValidaNuloVacio_Cadena(comercioExterior.TamanhoMercaderiaUnidad) Then
                            Writer_tmp.WriteStartElement("evdaria:merchandiseSize")
                            p_WriteAtributotString(writer, comercioExterior.TamanhoMercaderiaUnidad, "UnitCode", "TamanhoMercaderiaUnidad", "M")
                            p_WriteValues(writer, mod_proceso.f_transformar_decimales(comercioExterior.TamanhoMercaderia), "TamanhoMercaderia", "M")
                            Writer_tmp.WriteEndElement()
                        Else
                            p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.TamanhoMercaderia), "evdaria:merchandiseSize", "TamanhoMercaderia", "C")
                        End If
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.PackingList) Then
                        p_WriteElementStringNulo(writer, comercioExterior.PackingList, "evdaria:PackingList", "PackingList", "C")
                    End If
                    ' In Visual Basic a Nothing string compares equal to "", so a null Carrier is
                    ' skipped here just like an empty one. The carrier name is nested as
                    ' evdaria:Name inside evdaria:ExportingCarrier.
                    If comercioExterior.Carrier <> "" Then
                        Writer_tmp.WriteStartElement("evdaria:ExportingCarrier")
                        p_WriteElementString(writer, comercioExterior.Carrier, "evdaria:Name", "Carrier", "C")
                        Writer_tmp.WriteEndElement()
                    End If
                    ' The BL number is nested as evdaria:ID inside evdaria:TransportContract, and
                    ' a null value is skipped through the same string comparison rule.
                    If comercioExterior.NumeroBL <> "" Then
                        Writer_tmp.WriteStartElement("evdaria:TransportContract")
                        p_WriteElementString(writer, comercioExterior.NumeroBL, "evdaria:ID", "NumeroBL", "C")
                        Writer_tmp.WriteEndElement()
                    End If
                    ' The shipping date has a year threshold rather than the unset-date test. For
                    ' example, 2010-12-31 and DateTime.MinValue are both left out, while
                    ' 2011-01-01 is written as "2011-01-01 00:00:00" inside
                    ' evdaria:EstimatedDeliveryPeriod.
                    If comercioExterior.FechaEmbarque.Year >= 2011 Then
                        Writer_tmp.WriteStartElement("evdaria:EstimatedDeliveryPeriod")
                        p_WriteElementString(writer, comercioExterior.FechaEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartDate", "FechaEmbarque", "C")
                        Writer_tmp.WriteEndElement()
                    End If
                    ' evdaria:NetWT opens when either a unit is present or the weight is positive.
                    ' UnitCode is then always written inside it, even when only the weight
                    ' triggered the block, and Value is added only for a positive weight.
                    If p_ValidaNuloVacio_Cadena(comercioExterior.PesoNetoUnidad) OrElse comercioExterior.PesoNeto > 0 Then
                        Writer_tmp.WriteStartElement("evdaria:NetWT")
                        p_WriteElementString(writer, comercioExterior.PesoNetoUnidad, "evdaria:UnitCode", "NetWT - UnitCode", "C")
                        If comercioExterior.PesoNeto > 0 Then
                            p_WriteElementStringNulo(writer, mod_proceso.f_transformar_decimales(comercioExterior.PesoNeto), "evdaria:Value", "NetWT - Value", "M")
                        End If
                        Writer_tmp.WriteEndElement()
                    End If
                    ' Gross weight depends only on its unit. When the unit is set, both UnitCode
                    ' and Value are written, so a PesoBruto of zero still produces a Value
                    ' element.
                    If comercioExterior.PesoBrutoUnidad <> "" Then
                        Writer_tmp.WriteStartElement("evdaria:GrossWT")
                        p_WriteElementString(writer, comercioExterior.PesoBrutoUnidad, "evdaria:UnitCode", "GrossWT - UnitCode", "M")
                        p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.PesoBruto), "evdaria:Value", "GrossWT - Value", "M")
                        Writer_tmp.WriteEndElement()
                    End If
                    ' The waybill, commercial-invoice and ship fields are single-line guarded
                    ' writes in this fixed order.
                    If p_ValidaNuloVacio_Cadena(comercioExterior.GuiaMAWB) Then p_WriteElementString(writer, comercioExterior.GuiaMAWB, "evdaria:WaybillFather", "GuiaMAWB", "C")
                    If p_ValidaNuloVacio_Cadena(comercioExterior.GuiaHAWB) Then p_WriteElementString(writer, comercioExterior.GuiaHAWB, "evdaria:WaybillSon", "GuiaHAWB", "C")
                    If p_ValidaNuloVacio_Cadena(comercioExterior.FacturaComercial) Then p_WriteElementString(writer, comercioExterior.FacturaComercial, "evdaria:InvoiceCommercial", "FacturaComercial", "C")
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Nave) Then p_WriteElementString(writer, comercioExterior.Nave, "evdaria:Ship", "Nave", "C")
                    ' FOB and CIF are formatted by f_transformar_decimales and written only when
                    ' positive, so a zero value leaves out its element.
                    If comercioExterior.FOB > 0 Then p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.FOB), "evdaria:FOBValue", "FOB", "C")
                    If comercioExterior.CIF > 0 Then p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.CIF), "evdaria:CIFValue", "CIF", "C")

                    ' The evdaria:Shipment wrapper opens only if at least one of its seven
                    ' possible children will be written, so no empty wrapper appears. Or does not
                    ' short-circuit, so all seven conditions are evaluated every time.
                    If comercioExterior.ManejoCarga > 0 Or comercioExterior.GastosDespacho > 0 Or comercioExterior.GastosDestino > 0 Or comercioExterior.Seguro > 0 Or comercioExterior.Flete > 0 Or p_ValidaNuloVacio_Cadena(comercioExterior.CodigoPuertoDesembarque) Or p_ValidaNuloVacio_Cadena(comercioExterior.CodigoPuertoEmbarque) Then
                        Writer_tmp.WriteStartElement("evdaria:Shipment")
                        ' Handling, office and destination expenses are written as raw values,
                        ' while insurance and freight below pass through f_transformar_decimales
                        ' first.
                        If comercioExterior.ManejoCarga > 0 Then p_WriteElementString(writer, comercioExterior.ManejoCarga, "evdaria:HandlingTotalAmount", "ManejoCarga", "C")
                        If comercioExterior.GastosDespacho > 0 Then p_WriteElementString(writer, comercioExterior.GastosDespacho, "evdaria:OfficeExpenses", "GastosDespacho", "C")
                        If comercioExterior.GastosDestino > 0 Then p_WriteElementString(writer, comercioExterior.GastosDestino, "evdaria:ExpensesDestination", "GastosDestino", "C")
                        If comercioExterior.Seguro > 0 Then p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.Seguro), "evdaria:InsuranceValueAmount", "Seguro", "C")
                        ' Freight is nested twice, as evdaria:Amount inside
                        ' evdaria:FreightAllowanceCharge inside evdaria:Shipment.
                        If comercioExterior.Flete > 0 Then
                            Writer_tmp.WriteStartElement("evdaria:FreightAllowanceCharge")
                            p_WriteElementString(writer, mod_proceso.f_transformar_decimales(comercioExterior.Flete), "evdaria:Amount", "Flete", "C")
                            Writer_tmp.WriteEndElement()
                        End If
                        ' The port codes are checked here with <> "", while the outer condition
                        ' uses p_ValidaNuloVacio_Cadena. The final WriteEndElement after these
                        ' closes evdaria:Shipment itself.
                        If comercioExterior.CodigoPuertoDesembarque <> "" Then
                            Writer_tmp.WriteStartElement("evdaria:FirstArrivalPortLocation")
                            p_WriteElementString(writer, comercioExterior.CodigoPuertoDesembarque, "evdaria:ID", "CodigoPuertoDesembarque", "C")
                            Writer_tmp.WriteEndElement()
                        End If
                        If comercioExterior.CodigoPuertoEmbarque <> "" Then
                            Writer_tmp.WriteStartElement("evdaria:LastExitPortLocation")
                            p_WriteElementString(writer, comercioExterior.CodigoPuertoEmbarque, "evdaria:ID", "CodigoPuertoEmbarque", "C")
                            Writer_tmp.WriteEndElement()
                        End If
                        Writer_tmp.WriteEndElement()
                    End If
                    ' Operation, the voyage dates and the vessel data that follow are written
                    ' after the Shipment block, in this order in the output.
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Operacion) Then
                        p_WriteElementString(writer, comercioExterior.Operacion, "evdaria:Operation", "Operacion", "C")
                    End If
                    ' A date formatted with "yyyy-MM-dd" has no time part, so the first comparison
                    ' is what decides this test. An unset Partida is skipped, and a set one is
                    ' written with its time, for example "2024-03-05 14:30:00".
                    If comercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, comercioExterior.Partida.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartingDate", "Partida", "C")
                    End If
                    If comercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, comercioExterior.Llegada.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:ArrivalDate", "Llegada", "C")
                    End If
                    ' Ship length is written as a raw value, only when greater than zero.
                    If comercioExterior.Eslora > 0 Then
                        p_WriteElementString(writer, comercioExterior.Eslora, "evdaria:ShipLength", "Eslora", "C")
                    End If
                    If comercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, comercioExterior.InicioEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartBoardingShip", "InicioEmbarque", "C")
                    End If
                    If comercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, comercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:EndLandingShip", "TerminoDesembarqueNave", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.ToneladaRegistroBruto) Then
                        p_WriteElementString(writer, comercioExterior.ToneladaRegistroBruto, "evdaria:Trb", "ToneladaRegistroBruto", "C")
                    End If
                    ' Estimated arrival uses the same unset-date test and date-time format as
                    ' Partida, Llegada, InicioEmbarque and TerminoDesembarqueNave.
                    If comercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, comercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:EstimatedTimeArrival", "EstimadoTiempoArribo", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.CodigoViaje) Then
                        p_WriteElementString(writer, comercioExterior.CodigoViaje, "evdaria:Travel", "CodigoViaje", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.BKNG) Then
                        p_WriteElementString(writer, comercioExterior.BKNG, "evdaria:Booking", "BKNG", "C")
                    End If
                    ' Every concept entry is checked separately. An entry is written only when its
                    ' text passes the guard and its amount is above zero, so an entry such as a
                    ' concept with amount 0 is dropped. And evaluates both sides for every entry.
                    If Not comercioExterior.Concepto Is Nothing Then
                        For j_concepto As Integer = 0 To comercioExterior.Concepto.Count - 1
                            If p_ValidaNuloVacio_Cadena(comercioExterior.Concepto(j_concepto).Concepto) And comercioExterior.Concepto(j_concepto).Monto > 0 Then
                                ' Each accepted entry gets its own evdaria:Concept wrapper holding
                                ' a child evdaria:Concept with the text and evdaria:Amount with
                                ' the unformatted Monto.
                                Writer_tmp.WriteStartElement("evdaria:Concept")
                                p_WriteElementString(writer, comercioExterior.Concepto(j_concepto).Concepto, "evdaria:Concept", "comercioExterior.Concepto", "C")
                                p_WriteElementString(writer, comercioExterior.Concepto(j_concepto).Monto, "evdaria:Amount", "comercioExterior.Monto", "C")
                                Writer_tmp.WriteEndElement()
                            End If
                        Next
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroOrdenAduana) Then
                        p_WriteElementString(writer, comercioExterior.NumeroOrdenAduana, "evdaria:AduanaOrdenNumber", "NumeroOrdenAduana", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.MawbMbl) Then
                        p_WriteElementString(writer, comercioExterior.MawbMbl, "evdaria:MawbMbl", "MawbMbl", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.HawbHbl) Then
                        p_WriteElementString(writer, comercioExterior.HawbHbl, "evdaria:HawbHbl", "HawbHbl", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.LineaAerolinea) Then
                        p_WriteElementString(writer, comercioExterior.LineaAerolinea, "evdaria:LineOrAirline", "LineaAerolinea", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroBooking) Then
                        p_WriteElementString(writer, comercioExterior.NumeroBooking, "evdaria:BookingNumber", "NumeroBooking", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Contenedor) Then
                        p_WriteElementString(writer, comercioExterior.Contenedor, "evdaria:Container", "Contenedor", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.ValorReferencial) Then
                        p_WriteElementString(writer, comercioExterior.ValorReferencial, "evdaria:ReferenceValue", "ValorReferencial", "C")
                    End If
                    ' FechaServicio uses the same unset-date test as Fecha and is written
                    ' date-only.
                    If comercioExterior.FechaServicio.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                        p_WriteElementString(writer, comercioExterior.FechaServicio.ToString("yyyy-MM-dd"), "evdaria:DateService", "FechaServicio", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.DUA) Then
                        p_WriteElementString(writer, comercioExterior.DUA, "evdaria:DUA", "DUA", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Bultos) Then
                        p_WriteElementString(writer, comercioExterior.Bultos, "evdaria:Package", "Bultos", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comercioExterior.Regimen) Then
                        p_WriteElementString(writer, comercioExterior.Regimen, "evdaria:Regimen", "Regimen", "C")
                    End If
                    ' Clearing the local alias has no effect on the caller's writer, which stays
                    ' open and positioned after the last element written here.
                    Writer_tmp = Nothing
                End If
            End If
        Catch excepcion As Exception
            ' Rethrows as a plain Exception whose message reads "|Proc;" followed by the method
            ' name, " Motivo;" and the original message. Only that message text is carried over;
            ' the original exception is not attached as InnerException.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & excepcion.Message)
        End Try
    End Sub
#End Region
End Class

Imports System
Imports System.Xml

Partial Public Class GeneraNCXML_2_1


    ''' <summary>
    ''' Writes the foreign-trade data of a credit note as a flat run of "evdaria:"-prefixed elements
    ''' into whatever element the caller currently has open on the writer, using only the first
    ''' ENComercioExterior entry of the comprobante. Each field is emitted only when it holds a
    ''' value: strings pass p_ValidaNuloVacio_Cadena or a non-empty or IsNot Nothing test, numbers
    ''' must be above zero, and dates must differ from the default DateTime, detected through their
    ''' "0001-01-01" text. Decimal amounts are formatted by ProcesaFactura.f_transformar_decimales
    ''' before being handed to the shared p_Write* helpers. The order of the statements fixes the
    ''' order of the elements in the output. Any exception is rethrown with this method's name in
    ''' its message.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorCabecera_UBLExtensions(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        ' The class-level _strGrupo is set before any work so that the Catch block can name this
        ' method in the rethrown message.
        _strGrupo = "p_Genera_DatosComercioExteriorCabecera_UBLExtensions"
        Try
            ' This instance is used only to format decimal amounts with f_transformar_decimales.
            ' It is created before the empty-input checks, so it exists even when nothing is
            ' written.
            Dim objProcezaFactura As New ProcesaFactura
            ' A missing or empty ComercioExterior list jumps to exithere, which sits inside the
            ' Try just before Catch. The method then returns normally without writing anything to
            ' the writer.
            If comprobante.ComercioExterior Is Nothing Then GoTo exithere
            If comprobante.ComercioExterior.Count = 0 Then GoTo exithere
            Dim objComercioExterior As ENComercioExterior
            ' Only the first entry is serialized, and any further entries in the list are ignored.
            objComercioExterior = comprobante.ComercioExterior(0)
            ' The With block lets the bare .WriteStartElement and .WriteEndElement calls act on
            ' the same writer that is passed to the helper methods. Those helpers and the bare
            ' calls must stay balanced so that every element opened here is closed here.
            With writer
                ' These three elements have no guard of their own, so how a Nothing or empty value
                ' is handled depends entirely on p_WriteElementString. In each helper call the
                ' third argument is the XML element name and the fourth is the field label passed
                ' along to the helper.
                p_WriteElementString(writer, objComercioExterior.ReferenciaExportacion, "evdaria:Reference", "ReferenciaExportacion", "C")
                p_WriteElementString(writer, objComercioExterior.Marcas, "evdaria:Marks", "Marcas", "C")
                p_WriteElementString(writer, objComercioExterior.Indicador, "evdaria:ComexIndicator", "Indicador", "C")
                ' These fields are checked only with IsNot Nothing, so an empty string still
                ' reaches the helper. The p_ValidaNuloVacio_Cadena checks further down apply that
                ' helper's own empty test instead.
                If objComercioExterior.Embarcacion IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.Embarcacion, "evdaria:Vessel", "Embarcacion", "C")
                If objComercioExterior.PuertoEmbarque IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.PuertoEmbarque, "evdaria:PortLoading", "PuertoEmbarque", "C")
                If objComercioExterior.PuertoDesembarque IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.PuertoDesembarque, "evdaria:Portlanding", "PuertoDesembarque", "C")
                ' In a single-line If, every colon-separated statement belongs to the If, so the
                ' start tag, the CDATA content and the end tag are written together or not at all.
                ' Writing the insurer as CDATA keeps characters such as & and < literal in the XML
                ' instead of escaping them.
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Asegurador) Then .WriteStartElement("evdaria:Insurer") : p_WriteCData(writer, objComercioExterior.Asegurador, "Asegurador", "C") : .WriteEndElement()
                If objComercioExterior.CondicionVenta IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.CondicionVenta, "evdaria:ConditionSale", "CondicionVenta", "C")
                If objComercioExterior.BancoIntermediador IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.BancoIntermediador, "evdaria:IntermediaryBank", "BancoIntermediador", "C")
                If objComercioExterior.Incoterm IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.Incoterm, "evdaria:Incoterm", "Incoterm", "C")
                If objComercioExterior.Operador IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.Operador, "evdaria:Operator", "Operador", "C")
                If objComercioExterior.Proforma IsNot Nothing Then p_WriteElementString(writer, objComercioExterior.Proforma, "evdaria:Order", "Nro_Proforma", "C")
                ' The default DateTime formats as "0001-01-01", so a Fecha that was never assigned
                ' is skipped. Any other value is written as a date only, for example in the
                ' yyyy-MM-dd pattern with no time part.
                If objComercioExterior.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, objComercioExterior.Fecha.ToString("yyyy-MM-dd"), "evdaria:Date", "Fecha", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.AgenciaAduana) Then p_WriteElementString(writer, objComercioExterior.AgenciaAduana, "evdaria:CustomerBroker", "AgenciaAduana", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.RepresentanteAgente) Then p_WriteElementString(writer, objComercioExterior.RepresentanteAgente, "evdaria:RepresentativeAgent", "RepresentanteAgente", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Linea) Then p_WriteElementString(writer, objComercioExterior.Linea, "evdaria:Line", "Linea", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Viaje) Then p_WriteElementString(writer, objComercioExterior.Viaje, "evdaria:Trip", "Viaje", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Aerolinea) Then p_WriteElementString(writer, objComercioExterior.Aerolinea, "evdaria:AirLine", "Aerolinea", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Lote) Then p_WriteElementString(writer, objComercioExterior.Lote, "evdaria:Lot", "Lote", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.CodigoGuia) Then p_WriteElementString(writer, objComercioExterior.CodigoGuia, "evdaria:GuideCode", "CodigoGuia", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Poliza) Then p_WriteElementString(writer, objComercioExterior.Poliza, "evdaria:Policy", "Poliza", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Sunad) Then p_WriteElementString(writer, objComercioExterior.Sunad, "evdaria:Sunad", "Sunad", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Dias) Then p_WriteElementString(writer, objComercioExterior.Dias, "evdaria:Day", "Dias", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.TipoCarga) Then p_WriteElementString(writer, objComercioExterior.TipoCarga, "evdaria:TypeFreight", "TipoCarga", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.NumeroConfirmacion) Then p_WriteElementString(writer, objComercioExterior.NumeroConfirmacion, "evdaria:ConfirmationNumber", "NumeroConfirmacion", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.AgAduana) Then p_WriteElementString(writer, objComercioExterior.AgAduana, "evdaria:Aduana", "AgAduana", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Manifiesto) Then p_WriteElementString(writer, objComercioExterior.Manifiesto, "evdaria:Manifest", "Manifiesto", "C")
                ' IncotermBase goes through the p_WriteElementStringNulo variant even though it
                ' has already passed the null-or-empty check.
                If p_ValidaNuloVacio_Cadena(objComercioExterior.IncotermBase) Then p_WriteElementStringNulo(writer, objComercioExterior.IncotermBase, "evdaria:BasedIncoterm", "IncotermBase", "C")
                ' FechaExportacion uses the same default-date test as Fecha and is written as a
                ' date only.
                If objComercioExterior.FechaExportacion.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, objComercioExterior.FechaExportacion.ToString("yyyy-MM-dd"), "evdaria:ExportDate", "fechaExportacion", "C")

                ' The DescriptionMerchandise wrapper is opened only when the list exists and has
                ' at least one line, so an empty wrapper element is never produced. Each string
                ' becomes one evdaria:detail child, in list order.
                If objComercioExterior.DescripcionMercaderia IsNot Nothing Then
                    If objComercioExterior.DescripcionMercaderia.Count > 0 Then
                        .WriteStartElement("evdaria:DescriptionMerchandise")
                        For Each txtDescrip As String In objComercioExterior.DescripcionMercaderia
                            p_WriteElementStringNulo(writer, txtDescrip, "evdaria:detail", "DescriptionMerchandise", "C")
                        Next
                        .WriteEndElement()
                    End If
                End If

                ' A positive Volumen with a unit produces a Volume element with a UnitCode
                ' attribute and the value as content. A positive Volumen without a unit produces a
                ' plain Volume element with no attribute. A unit without a positive Volumen
                ' produces nothing. For example, a volume of 12.5 with a unit gives one Volume
                ' element carrying that unit as its attribute and the formatted 12.5 as its value.
                If objComercioExterior.Volumen > 0.0 Then
                    If p_ValidaNuloVacio_Cadena(objComercioExterior.VolumenUnidad) Then
                        .WriteStartElement("evdaria:Volume")
                        ' The attribute must be written before p_WriteValues emits content,
                        ' because an XmlWriter throws if an attribute is written after element
                        ' content.
                        p_WriteAtributotString(writer, objComercioExterior.VolumenUnidad, "UnitCode", "VolumenUnidad", "M")
                        p_WriteValues(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.Volumen), "Volumen", "M")
                        .WriteEndElement()
                    Else
                        p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.Volumen), "evdaria:Volume", "Volumen", "C")
                    End If
                End If

                ' Quantity follows the same rules as Volume: it needs a positive amount, and the
                ' UnitCode attribute is added only when CantidadUnidad has text.
                If objComercioExterior.cantidad > 0.0 Then
                    If p_ValidaNuloVacio_Cadena(objComercioExterior.CantidadUnidad) Then
                        .WriteStartElement("evdaria:Quantity")
                        p_WriteAtributotString(writer, objComercioExterior.CantidadUnidad, "UnitCode", "CantidadUnidad", "M")
                        p_WriteValues(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.cantidad), "cantidad", "M")
                        .WriteEndElement()
                    Else


                        p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.cantidad), "evdaria:Quantity", "cantidad", "C")
                    End If
                End If

                ' Coil and pallet counts are written only when positive, and they are passed
                ' unformatted rather than through f_transformar_decimales.
                If objComercioExterior.bobina > 0 Then p_WriteElementString(writer, objComercioExterior.bobina, "evdaria:Coil", "bobina", "C")
                If objComercioExterior.paleta > 0 Then p_WriteElementString(writer, objComercioExterior.paleta, "evdaria:pallets", "paleta", "C")
                ' These guarantee, boarding and Incoterm-detail strings each pass the
                ' null-or-empty check first and are then written with the Nulo variant of the
                ' helper.
                If p_ValidaNuloVacio_Cadena(objComercioExterior.CondicionCartaFianza) Then p_WriteElementStringNulo(writer, objComercioExterior.CondicionCartaFianza, "evdaria:ConditionLetterGuarantee", "CondicionCartaFianza", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.NumeroCartaFianza) Then p_WriteElementStringNulo(writer, objComercioExterior.NumeroCartaFianza, "evdaria:NumberLetterGuarantee", "NumeroCartaFianza", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.TipoEmbarque) Then p_WriteElementStringNulo(writer, objComercioExterior.TipoEmbarque, "evdaria:BoardingType", "TipoEmbarque", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.IncotermDetalle) Then p_WriteElementStringNulo(writer, objComercioExterior.IncotermDetalle, "evdaria:IncotermDetail", "IncotermDetalle", "C")


                ' merchandiseSize uses the same amount-plus-optional-unit pattern as Volume and
                ' Quantity.
                If objComercioExterior.TamanhoMercaderia > 0.0 Then
                    If p_ValidaNuloVacio_Cadena(objComercioExterior.TamanhoMercaderiaUnidad) Then
                        .WriteStartElement("evdaria:merchandiseSize")
                        p_WriteAtributotString(writer, objComercioExterior.TamanhoMercaderiaUnidad, "UnitCode", "TamanhoMercaderiaUnidad", "M")
                        p_WriteValues(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.TamanhoMercaderia), "TamanhoMercaderia", "M")
                        .WriteEndElement()
                    Else
                        p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.TamanhoMercaderia), "evdaria:merchandiseSize", "TamanhoMercaderia", "C")
                    End If
                End If

                If p_ValidaNuloVacio_Cadena(objComercioExterior.PackingList) Then p_WriteElementStringNulo(writer, objComercioExterior.PackingList, "evdaria:PackingList", "PackingList", "C")
                ' In Visual Basic, comparing a string with "" treats Nothing as equal to "", so a
                ' Nothing carrier is skipped just like an empty one. The carrier name is nested
                ' inside ExportingCarrier as a Name child.
                If objComercioExterior.Carrier <> "" Then .WriteStartElement("evdaria:ExportingCarrier") : p_WriteElementString(writer, objComercioExterior.Carrier, "evdaria:Name", "Carrier", "C") : .WriteEndElement()
                ' The BL number is nested as an ID child of TransportContract, and Nothing is
                ' skipped here for the same reason as the carrier.
                If objComercioExterior.NumeroBL <> "" Then .WriteStartElement("evdaria:TransportContract") : p_WriteElementString(writer, objComercioExterior.NumeroBL, "evdaria:ID", "NumeroBL", "C") : .WriteEndElement()
                ' FechaEmbarque is filtered by a year threshold instead of the default-date text,
                ' so shipment dates before 2011, not only the unset one, are dropped. A date that
                ' passes is written with its time part.
                If objComercioExterior.FechaEmbarque.Year >= 2011 Then .WriteStartElement("evdaria:EstimatedDeliveryPeriod") : p_WriteElementString(writer, objComercioExterior.FechaEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartDate", "FechaEmbarque", "C") : .WriteEndElement()

                ' NetWT is opened when either a unit is present or the net weight is positive.
                ' UnitCode is written as a child element, not as an attribute as in Volume, and it
                ' is written unconditionally. With a weight but no unit, the helper therefore
                ' receives an empty unit.
                If p_ValidaNuloVacio_Cadena(objComercioExterior.PesoNetoUnidad) OrElse objComercioExterior.PesoNeto > 0 Then
                    .WriteStartElement("evdaria:NetWT")

                    p_WriteElementString(writer, objComercioExterior.PesoNetoUnidad, "evdaria:UnitCode", "NetWT - UnitCode", "C")

                    ' Value is added only for a positive net weight, so a unit with a weight of
                    ' zero yields a NetWT containing only its UnitCode.
                    If objComercioExterior.PesoNeto > 0 Then
                        p_WriteElementStringNulo(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.PesoNeto), "evdaria:Value", "NetWT - Value", "M")
                    End If
                    .WriteEndElement()
                End If

                ' GrossWT depends only on its unit being non-empty, and its Value is then written
                ' even when PesoBruto is zero.
                If objComercioExterior.PesoBrutoUnidad <> "" Then
                    .WriteStartElement("evdaria:GrossWT")
                    p_WriteElementString(writer, objComercioExterior.PesoBrutoUnidad, "evdaria:UnitCode", "GrossWT - UnitCode", "M")
                    p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.PesoBruto), "evdaria:Value", "GrossWT - Value", "M")
                    .WriteEndElement()
                End If

                If p_ValidaNuloVacio_Cadena(objComercioExterior.GuiaMAWB) Then p_WriteElementString(writer, objComercioExterior.GuiaMAWB, "evdaria:WaybillFather", "GuiaMAWB", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.GuiaHAWB) Then p_WriteElementString(writer, objComercioExterior.GuiaHAWB, "evdaria:WaybillSon", "GuiaHAWB", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.FacturaComercial) Then p_WriteElementString(writer, objComercioExterior.FacturaComercial, "evdaria:InvoiceCommercial", "FacturaComercial", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Nave) Then p_WriteElementString(writer, objComercioExterior.Nave, "evdaria:Ship", "Nave", "C")
                ' FOB and CIF are each written only when positive, and both are formatted through
                ' f_transformar_decimales.
                If objComercioExterior.FOB > 0.0 Then p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.FOB), "evdaria:FOBValue", "FOB", "C")
                If objComercioExterior.CIF > 0.0 Then p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.CIF), "evdaria:CIFValue", "CIF", "C")

                ' The Shipment wrapper opens when at least one of its seven possible children will
                ' be written, which keeps it from being emitted empty. The conditions use Or, so
                ' all of them are evaluated and none short-circuits.
                If objComercioExterior.ManejoCarga > 0.0 Or objComercioExterior.GastosDespacho > 0.0 Or objComercioExterior.GastosDestino > 0.0 Or objComercioExterior.Seguro > 0 Or objComercioExterior.Flete > 0 Or p_ValidaNuloVacio_Cadena(objComercioExterior.CodigoPuertoDesembarque) Or p_ValidaNuloVacio_Cadena(objComercioExterior.CodigoPuertoEmbarque) Then
                    .WriteStartElement("evdaria:Shipment")
                    ' Handling, dispatch and destination expenses are passed as raw numbers, while
                    ' insurance and freight below are formatted through f_transformar_decimales.
                    If objComercioExterior.ManejoCarga > 0.0 Then p_WriteElementString(writer, objComercioExterior.ManejoCarga, "evdaria:HandlingTotalAmount", "ManejoCarga", "C")
                    If objComercioExterior.GastosDespacho > 0.0 Then p_WriteElementString(writer, objComercioExterior.GastosDespacho, "evdaria:OfficeExpenses", "GastosDespacho", "C")
                    If objComercioExterior.GastosDestino > 0.0 Then p_WriteElementString(writer, objComercioExterior.GastosDestino, "evdaria:ExpensesDestination", "GastosDestino", "C")
                    If objComercioExterior.Seguro > 0 Then p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.Seguro), "evdaria:InsuranceValueAmount", "Seguro", "C")

                    ' Freight is nested two levels deep: FreightAllowanceCharge contains an Amount
                    ' child.
                    If objComercioExterior.Flete > 0 Then
                        .WriteStartElement("evdaria:FreightAllowanceCharge")
                        p_WriteElementString(writer, objProcezaFactura.f_transformar_decimales(objComercioExterior.Flete), "evdaria:Amount", "Flete", "C")
                        .WriteEndElement()
                    End If

                    ' Each port code is wrapped in its own location element with an ID child.
                    ' Arrival uses the unloading-port code and exit uses the loading-port code.
                    If objComercioExterior.CodigoPuertoDesembarque <> "" Then
                        .WriteStartElement("evdaria:FirstArrivalPortLocation")
                        p_WriteElementString(writer, objComercioExterior.CodigoPuertoDesembarque, "evdaria:ID", "CodigoPuertoDesembarque", "C")
                        .WriteEndElement()
                    End If

                    If objComercioExterior.CodigoPuertoEmbarque <> "" Then
                        .WriteStartElement("evdaria:LastExitPortLocation")
                        p_WriteElementString(writer, objComercioExterior.CodigoPuertoEmbarque, "evdaria:ID", "CodigoPuertoEmbarque", "C")
                        .WriteEndElement()
                    End If

                    ' This closes the Shipment element opened above, after all of its optional
                    ' children have been written.
                    .WriteEndElement()
                End If

                If p_ValidaNuloVacio_Cadena(objComercioExterior.Operacion) Then p_WriteElementString(writer, objComercioExterior.Operacion, "evdaria:Operation", "Operacion", "C")
                ' Partida is written with date and time whenever its date text differs from the
                ' default DateTime.
                If objComercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01" And objComercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then p_WriteElementString(writer, objComercioExterior.Partida.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartingDate", "Partida", "C")
                If objComercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01" And objComercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then p_WriteElementString(writer, objComercioExterior.Llegada.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:ArrivalDate", "Llegada", "C")
                ' Ship length is written only when positive and is passed unformatted.
                If objComercioExterior.Eslora > 0.0 Then p_WriteElementString(writer, objComercioExterior.Eslora, "evdaria:ShipLength", "Eslora", "C")
                ' The boarding-start, landing-end and estimated-arrival dates use the same
                ' default-date test and are written with their time part.
                If objComercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01" And objComercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then p_WriteElementString(writer, objComercioExterior.InicioEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartBoardingShip", "InicioEmbarque", "C")
                If objComercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01" And objComercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then p_WriteElementString(writer, objComercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:EndLandingShip", "TerminoDesembarqueNave", "C")
                ' The remaining string fields each follow the same pattern as the earlier ones:
                ' write the element only when the value passes p_ValidaNuloVacio_Cadena.
                If p_ValidaNuloVacio_Cadena(objComercioExterior.ToneladaRegistroBruto) Then p_WriteElementString(writer, objComercioExterior.ToneladaRegistroBruto, "evdaria:Trb", "ToneladaRegistroBruto", "C")
                If objComercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01" And objComercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then p_WriteElementString(writer, objComercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:EstimatedTimeArrival", "EstimadoTiempoArribo", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.CodigoViaje) Then p_WriteElementString(writer, objComercioExterior.CodigoViaje, "evdaria:Travel", "CodigoViaje", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.BKNG) Then p_WriteElementString(writer, objComercioExterior.BKNG, "evdaria:Booking", "BKNG", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.NumeroOrdenAduana) Then p_WriteElementString(writer, objComercioExterior.NumeroOrdenAduana, "evdaria:AduanaOrdenNumber", "NumeroOrdenAduana", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.MawbMbl) Then p_WriteElementString(writer, objComercioExterior.MawbMbl, "evdaria:MawbMbl", "MawbMbl", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.HawbHbl) Then p_WriteElementString(writer, objComercioExterior.HawbHbl, "evdaria:HawbHbl", "HawbHbl", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.LineaAerolinea) Then p_WriteElementString(writer, objComercioExterior.LineaAerolinea, "evdaria:LineOrAirline", "LineaAerolinea", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.NumeroBooking) Then p_WriteElementString(writer, objComercioExterior.NumeroBooking, "evdaria:BookingNumber", "NumeroBooking", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Contenedor) Then p_WriteElementString(writer, objComercioExterior.Contenedor, "evdaria:Container", "Contenedor", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.ValorReferencial) Then p_WriteElementString(writer, objComercioExterior.ValorReferencial, "evdaria:ReferenceValue", "ValorReferencial", "C")
                ' FechaServicio is written as a date only, unlike the voyage dates above, which
                ' include the time.
                If objComercioExterior.FechaServicio.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, objComercioExterior.FechaServicio.ToString("yyyy-MM-dd"), "evdaria:DateService", "FechaServicio", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.DUA) Then p_WriteElementString(writer, objComercioExterior.DUA, "evdaria:DUA", "DUA", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Bultos) Then p_WriteElementString(writer, objComercioExterior.Bultos, "evdaria:Package", "Bultos", "C")
                If p_ValidaNuloVacio_Cadena(objComercioExterior.Regimen) Then p_WriteElementString(writer, objComercioExterior.Regimen, "evdaria:Regimen", "Regimen", "C")

            End With
' This is the target of the early exits for a missing or empty list. Reaching it by falling
' through the code changes nothing.
exithere:
        Catch exc As Exception
            ' The caller receives only a new message built from the method name and the original
            ' message, with no inner exception attached. For example, a helper failing with "X"
            ' surfaces as "|Proc;p_Genera_DatosComercioExteriorCabecera_UBLExtensions Motivo;X".
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & exc.Message)
        End Try
    End Sub

End Class

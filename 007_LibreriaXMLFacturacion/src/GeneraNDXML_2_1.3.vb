Imports System.Xml
Imports Libreria.XML.Facturacion.ModUtil
Imports log4net
Imports ProyFirmaDigital
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports ProyPruebaFirma_v1.Certificado
Imports ProyPruebaFirma_v1.FirmaXML_ICOER
Imports System.Data.SqlClient

Partial Public Class GeneraNDXML_2_1

#Region "Variables"
#End Region


#Region "Metodos Privados"

    ''' <summary>
    ''' Writes the foreign-trade header elements of the first ComercioExterior entry into the writer
    ''' at its current position, producing no element when the data is absent. Each element is
    ''' written only when its own test passes: strings go through p_ValidaNuloVacio_Cadena, a
    ''' comparison with "" or a Nothing check, numbers must be positive, and dates must differ from
    ''' the default date. Any error is re-thrown tagged with this method's name.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorCabecera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' The shared _strGrupo field is set first, so the Catch block can name this method in its
        ' message even when the failure comes from a helper call.
        _strGrupo = "p_Genera_DatosComercioExteriorCabecera_UBLExtensions"
        Try
            ' processFactura is used only for f_transformar_decimales, which formats volume,
            ' quantity, size, weights, FOB, CIF, insurance and freight before they are written.
            ' Other numeric fields such as bobina or ManejoCarga are passed as they are.
            Dim processFactura As New ProcesaFactura
            Dim comercioExterior As ENComercioExterior
            ' A missing or empty list ends the method before anything is written, so the caller
            ' gets no foreign-trade elements at all. Only index 0 is ever read; any further
            ' entries in the list are ignored.
            If comprobante.ComercioExterior Is Nothing = True OrElse comprobante.ComercioExterior.Count = 0 Then Exit Sub
            comercioExterior = comprobante.ComercioExterior(0)

            ' The With block lets the bare .WriteStartElement and .WriteEndElement calls act on
            ' writer. Elements come out in the order of the statements below, so moving a block
            ' changes the order of the generated XML.
            With writer

                ' Reference, Marks and ComexIndicator are written unconditionally, with no Nothing
                ' or empty test, unlike every element that follows.
                p_WriteElementString(writer, comercioExterior.ReferenciaExportacion, "evdaria:Reference", "ReferenciaExportacion", "C")
                p_WriteElementString(writer, comercioExterior.Marcas, "evdaria:Marks", "Marcas", "C")
                p_WriteElementString(writer, comercioExterior.Indicador, "evdaria:ComexIndicator", "Indicador", "C")

                ' Vessel, the two ports, ConditionSale, IntermediaryBank, Incoterm, Operator and
                ' Order are tested only against Nothing, so an empty string still produces its
                ' element.
                If comercioExterior.Embarcacion Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.Embarcacion, "evdaria:Vessel", "Embarcacion", "C")
                End If
                If comercioExterior.PuertoEmbarque Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.PuertoEmbarque, "evdaria:PortLoading", "PuertoEmbarque", "C")
                End If
                If comercioExterior.PuertoDesembarque Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.PuertoDesembarque, "evdaria:Portlanding", "PuertoDesembarque", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.Asegurador) = True Then
                    ' Insurer is opened here and its text goes through p_WriteCData, so the
                    ' insurer value is written as character data inside this element. The matching
                    ' WriteEndElement closes it.
                    .WriteStartElement("evdaria:Insurer")
                    p_WriteCData(writer, comercioExterior.Asegurador, "Asegurador", "C")
                    .WriteEndElement()
                End If

                If comercioExterior.CondicionVenta Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.CondicionVenta, "evdaria:ConditionSale", "CondicionVenta", "C")
                End If
                If comercioExterior.BancoIntermediador Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.BancoIntermediador, "evdaria:IntermediaryBank", "BancoIntermediador", "C")
                End If
                If comercioExterior.Incoterm Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.Incoterm, "evdaria:Incoterm", "Incoterm", "C")
                End If
                If comercioExterior.Operador Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.Operador, "evdaria:Operator", "Operador", "C")
                End If

                If comercioExterior.Proforma Is Nothing = False Then
                    p_WriteElementString(writer, comercioExterior.Proforma, "evdaria:Order", "Nro_Proforma", "C")
                End If
                ' An unset Date holds the default value 0001-01-01, and the formatted text is
                ' compared with that value. A Fecha that was never assigned formats as
                ' "0001-01-01" and is skipped. Any other value is written as date only, with the
                ' time part dropped.
                If comercioExterior.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    p_WriteElementString(writer, comercioExterior.Fecha.ToString("yyyy-MM-dd"), "evdaria:Date", "Fecha", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.AgenciaAduana) = True Then
                    p_WriteElementString(writer, comercioExterior.AgenciaAduana, "evdaria:CustomerBroker", "AgenciaAduana", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Consignatario) = True Then
                    p_WriteElementString(writer, comercioExterior.Consignatario, "evdaria:Consignee", "Consignatario", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.RepresentanteAgente) = True Then
                    p_WriteElementString(writer, comercioExterior.RepresentanteAgente, "evdaria:RepresentativeAgent", "RepresentanteAgente", "C")
                End If


                If p_ValidaNuloVacio_Cadena(comercioExterior.Linea) = True Then
                    p_WriteElementString(writer, comercioExterior.Linea, "evdaria:Line", "Linea", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Viaje) = True Then
                    p_WriteElementString(writer, comercioExterior.Viaje, "evdaria:Trip", "Viaje", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Aerolinea) = True Then
                    p_WriteElementString(writer, comercioExterior.Aerolinea, "evdaria:AirLine", "Aerolinea", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Lote) = True Then
                    p_WriteElementString(writer, comercioExterior.Lote, "evdaria:Lot", "Lote", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.CodigoGuia) = True Then
                    p_WriteElementString(writer, comercioExterior.CodigoGuia, "evdaria:GuideCode", "CodigoGuia", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Poliza) = True Then
                    p_WriteElementString(writer, comercioExterior.Poliza, "evdaria:Policy", "Poliza", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.Sunad) = True Then
                    p_WriteElementString(writer, comercioExterior.Sunad, "evdaria:Sunad", "Sunad", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Dias) = True Then
                    p_WriteElementString(writer, comercioExterior.Dias, "evdaria:Day", "Dias", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.TipoCarga) = True Then
                    p_WriteElementString(writer, comercioExterior.TipoCarga, "evdaria:TypeFreight", "TipoCarga", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroConfirmacion) = True Then
                    p_WriteElementString(writer, comercioExterior.NumeroConfirmacion, "evdaria:ConfirmationNumber", "NumeroConfirmacion", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.AgAduana) = True Then
                    p_WriteElementString(writer, comercioExterior.AgAduana, "evdaria:Aduana", "AgAduana", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Manifiesto) = True Then
                    p_WriteElementString(writer, comercioExterior.Manifiesto, "evdaria:Manifest", "Manifiesto", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.IncotermBase) = True Then
                    ' IncotermBase, the guarantee-letter fields, BoardingType, IncotermDetail and
                    ' PackingList use p_WriteElementStringNulo rather than p_WriteElementString,
                    ' after the same p_ValidaNuloVacio_Cadena test.
                    p_WriteElementStringNulo(writer, comercioExterior.IncotermBase, "evdaria:BasedIncoterm", "IncotermBase", "C")
                End If
                If comercioExterior.FechaExportacion.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    p_WriteElementString(writer, comercioExterior.FechaExportacion.ToString("yyyy-MM-dd"), "evdaria:ExportDate", "fechaExportacion", "C")
                End If


                ' The nested test keeps Count from being read on a Nothing list. A list with zero
                ' items writes no DescriptionMerchandise wrapper, so an empty element never
                ' appears.
                If comercioExterior.DescripcionMercaderia Is Nothing = False Then
                    If comercioExterior.DescripcionMercaderia.Count > 0 Then
                        .WriteStartElement("evdaria:DescriptionMerchandise")
                        ' Each string becomes its own evdaria:detail child inside the single
                        ' DescriptionMerchandise wrapper, keeping the list order. A list of three
                        ' descriptions yields three detail elements.
                        For Each DescripcionMercaderia As String In comercioExterior.DescripcionMercaderia
                            p_WriteElementStringNulo(writer, DescripcionMercaderia, "evdaria:detail", "DescriptionMerchandise", "C")
                        Next
                        .WriteEndElement()
                    End If
                End If


                ' A positive volume is written in one of two shapes. When a unit is present, the
                ' element is opened and the unit is written under the name UnitCode before the
                ' value. Otherwise a plain Volume element holds only the formatted number. A zero
                ' or negative volume writes nothing.
                If comercioExterior.Volumen > 0 Then
                    If p_ValidaNuloVacio_Cadena(comercioExterior.VolumenUnidad) = True Then
                        .WriteStartElement("evdaria:Volume")
                        ' XmlWriter accepts attributes only before any content of the open
                        ' element, so the unit call has to come ahead of p_WriteValues. Swapping
                        ' the two calls would make the writer raise an error.
                        p_WriteAtributotString(writer, comercioExterior.VolumenUnidad, "UnitCode", "VolumenUnidad", "M")
                        p_WriteValues(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.Volumen)), "Volumen", "M")
                        .WriteEndElement()
                    Else
                        p_WriteElementString(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.Volumen)), "evdaria:Volume", "Volumen", "C")
                    End If
                End If

                ' Quantity follows the same two-shape rule as Volume: the element carries the unit
                ' under UnitCode when CantidadUnidad passes the check, and holds only the number
                ' when it does not.
                If comercioExterior.cantidad > 0 Then
                    If p_ValidaNuloVacio_Cadena(comercioExterior.CantidadUnidad) = True Then
                        .WriteStartElement("evdaria:Quantity")
                        p_WriteAtributotString(writer, comercioExterior.CantidadUnidad, "UnitCode", "CantidadUnidad", "M")
                        p_WriteValues(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.cantidad)), "cantidad", "M")
                        .WriteEndElement()
                    Else
                        p_WriteElementString(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.cantidad)), "evdaria:Quantity", "cantidad", "C")
                    End If
                End If

                ' Coil and pallets are written only when positive, and their raw values are passed
                ' without f_transformar_decimales.
                If comercioExterior.bobina > 0 Then
                    p_WriteElementString(writer, comercioExterior.bobina, "evdaria:Coil", "bobina", "C")
                End If
                If comercioExterior.paleta > 0 Then
                    p_WriteElementString(writer, comercioExterior.paleta, "evdaria:pallets", "paleta", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.CondicionCartaFianza) = True Then
                    p_WriteElementStringNulo(writer, comercioExterior.CondicionCartaFianza, "evdaria:ConditionLetterGuarantee", "CondicionCartaFianza", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroCartaFianza) = True Then
                    p_WriteElementStringNulo(writer, comercioExterior.NumeroCartaFianza, "evdaria:NumberLetterGuarantee", "NumeroCartaFianza", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.TipoEmbarque) = True Then
                    p_WriteElementStringNulo(writer, comercioExterior.TipoEmbarque, "evdaria:BoardingType", "TipoEmbarque", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.IncotermDetalle) = True Then
                    p_WriteElementStringNulo(writer, comercioExterior.IncotermDetalle, "evdaria:IncotermDetail", "IncotermDetalle", "C")
                End If

                ' merchandiseSize repeats the Volume pattern for TamanhoMercaderia with
                ' TamanhoMercaderiaUnidad as the unit.
                If comercioExterior.TamanhoMercaderia > 0 Then
                    If p_ValidaNuloVacio_Cadena(comercioExterior.TamanhoMercaderiaUnidad) = True Then
                        .WriteStartElement("evdaria:merchandiseSize")
                        p_WriteAtributotString(writer, comercioExterior.TamanhoMercaderiaUnidad, "UnitCode", "TamanhoMercaderiaUnidad", "M")
                        p_WriteValues(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.TamanhoMercaderia)), "TamanhoMercaderia", "M")
                        .WriteEndElement()
                    Else
                        p_WriteElementString(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.TamanhoMercaderia)), "evdaria:merchandiseSize", "TamanhoMercaderia", "C")
                    End If
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.PackingList) = True Then
                    p_WriteElementStringNulo(writer, comercioExterior.PackingList, "evdaria:PackingList", "PackingList", "C")
                End If


                ' In Visual Basic, a string that is Nothing compares equal to "", so this test
                ' skips both Nothing and empty carriers. The carrier name is nested as
                ' evdaria:Name inside ExportingCarrier.
                If comercioExterior.Carrier <> "" Then
                    .WriteStartElement("evdaria:ExportingCarrier")
                    p_WriteElementString(writer, comercioExterior.Carrier, "evdaria:Name", "Carrier", "C")
                    .WriteEndElement()
                End If
                ' The bill of lading number goes into an evdaria:ID child of TransportContract,
                ' and is skipped under the same Nothing-or-empty rule as Carrier.
                If comercioExterior.NumeroBL <> "" Then
                    .WriteStartElement("evdaria:TransportContract")
                    p_WriteElementString(writer, comercioExterior.NumeroBL, "evdaria:ID", "NumeroBL", "C")
                    .WriteEndElement()
                End If
                ' The year threshold also filters out the default date, because an unset
                ' FechaEmbarque has year 1. A shipment date in any year before 2011 is omitted.
                ' Kept dates are written with their time inside StartDate.
                If comercioExterior.FechaEmbarque.Year >= 2011 Then
                    .WriteStartElement("evdaria:EstimatedDeliveryPeriod")
                    p_WriteElementString(writer, comercioExterior.FechaEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartDate", "FechaEmbarque", "C")
                    .WriteEndElement()
                End If
                ' NetWT is opened when either the unit passes the check or the weight is positive.
                ' The UnitCode child is written whenever the wrapper is open, even when the unit
                ' is empty. The Value child is added only for a positive weight, so a unit with
                ' zero weight yields a wrapper holding just the unit.
                If p_ValidaNuloVacio_Cadena(comercioExterior.PesoNetoUnidad) = True OrElse comercioExterior.PesoNeto > 0 Then
                    .WriteStartElement("evdaria:NetWT")
                    p_WriteElementString(writer, comercioExterior.PesoNetoUnidad, "evdaria:UnitCode", "NetWT - UnitCode", "C")
                    If comercioExterior.PesoNeto > 0 Then
                        p_WriteElementStringNulo(writer, processFactura.f_transformar_decimales(comercioExterior.PesoNeto), "evdaria:Value", "NetWT - Value", "M")
                    End If

                    .WriteEndElement()
                End If
                ' GrossWT depends only on the unit being non-empty. Once it is opened, both
                ' UnitCode and Value are always written, so a zero PesoBruto still appears as a
                ' formatted value.
                If comercioExterior.PesoBrutoUnidad <> "" Then
                    .WriteStartElement("evdaria:GrossWT")
                    p_WriteElementString(writer, comercioExterior.PesoBrutoUnidad, "evdaria:UnitCode", "GrossWT - UnitCode", "C")
                    p_WriteElementString(writer, processFactura.f_transformar_decimales(comercioExterior.PesoBruto), "evdaria:Value", "GrossWT - Value", "M")
                    .WriteEndElement()
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.GuiaMAWB) = True Then
                    p_WriteElementString(writer, comercioExterior.GuiaMAWB, "evdaria:WaybillFather", "GuiaMAWB", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.GuiaHAWB) = True Then
                    p_WriteElementString(writer, comercioExterior.GuiaHAWB, "evdaria:WaybillSon", "GuiaHAWB", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.FacturaComercial) = True Then
                    p_WriteElementString(writer, comercioExterior.FacturaComercial, "evdaria:InvoiceCommercial", "FacturaComercial", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.Nave) = True Then
                    p_WriteElementString(writer, comercioExterior.Nave, "evdaria:Ship", "Nave", "C")
                End If
                If comercioExterior.FOB > 0 Then
                    p_WriteElementString(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.FOB)), "evdaria:FOBValue", "FOB", "C")
                End If
                If comercioExterior.CIF > 0 Then
                    p_WriteElementString(writer, processFactura.f_transformar_decimales(CDec(comercioExterior.CIF)), "evdaria:CIFValue", "CIF", "C")
                End If

                ' The Shipment wrapper opens if any one of its seven possible children has data,
                ' which avoids an empty Shipment element. Each child below repeats its own test,
                ' so only the parts that have data are written inside it. The non-short-circuit Or
                ' evaluates every condition each time.
                If comercioExterior.ManejoCarga > 0 Or comercioExterior.GastosDespacho > 0 Or comercioExterior.GastosDestino > 0 Or comercioExterior.Seguro > 0 Or comercioExterior.Flete > 0 Or p_ValidaNuloVacio_Cadena(comercioExterior.CodigoPuertoDesembarque) Or p_ValidaNuloVacio_Cadena(comercioExterior.CodigoPuertoEmbarque) Then
                    .WriteStartElement("evdaria:Shipment")
                    ' ManejoCarga, GastosDespacho and GastosDestino are written as raw values,
                    ' while Seguro and Flete go through f_transformar_decimales. Flete is further
                    ' wrapped in FreightAllowanceCharge with an Amount child.
                    If comercioExterior.ManejoCarga > 0 Then p_WriteElementString(writer, comercioExterior.ManejoCarga, "evdaria:HandlingTotalAmount", "ManejoCarga", "C")
                    If comercioExterior.GastosDespacho > 0 Then p_WriteElementString(writer, comercioExterior.GastosDespacho, "evdaria:OfficeExpenses", "GastosDespacho", "C")
                    If comercioExterior.GastosDestino > 0 Then p_WriteElementString(writer, comercioExterior.GastosDestino, "evdaria:ExpensesDestination", "GastosDestino", "C")
                    If comercioExterior.Seguro > 0 Then p_WriteElementString(writer, processFactura.f_transformar_decimales(comercioExterior.Seguro), "evdaria:InsuranceValueAmount", "Seguro", "C")
                    If comercioExterior.Flete > 0 Then
                        .WriteStartElement("evdaria:FreightAllowanceCharge")
                        p_WriteElementString(writer, processFactura.f_transformar_decimales(comercioExterior.Flete), "evdaria:Amount", "Flete", "C")
                        .WriteEndElement()
                    End If
                    ' The port codes inside Shipment are tested with <> "" rather than
                    ' p_ValidaNuloVacio_Cadena, which is the test used in the condition that
                    ' opened Shipment. Each code is nested as an ID under its own port-location
                    ' element.
                    If comercioExterior.CodigoPuertoDesembarque <> "" Then
                        .WriteStartElement("evdaria:FirstArrivalPortLocation")
                        p_WriteElementString(writer, comercioExterior.CodigoPuertoDesembarque, "evdaria:ID", "CodigoPuertoDesembarque", "C")
                        .WriteEndElement()
                    End If
                    If comercioExterior.CodigoPuertoEmbarque <> "" Then
                        .WriteStartElement("evdaria:LastExitPortLocation")
                        p_WriteElementString(writer, comercioExterior.CodigoPuertoEmbarque, "evdaria:ID", "CodigoPuertoEmbarque", "C")
                        .WriteEndElement()
                    End If
                    .WriteEndElement()
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.Operacion) = True Then
                    p_WriteElementString(writer, comercioExterior.Operacion, "evdaria:Operation", "Operacion", "C")
                End If

                ' A default Partida formats as "0001-01-01" under the date-only pattern and is
                ' skipped. A set date is written with hours, minutes and seconds. Llegada,
                ' InicioEmbarque, TerminoDesembarqueNave and EstimadoTiempoArribo below use the
                ' same pattern.
                If comercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, comercioExterior.Partida.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartingDate", "Partida", "C")
                End If

                If comercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, comercioExterior.Llegada.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:ArrivalDate", "Llegada", "C")
                End If

                ' Eslora is written raw when positive, without decimal formatting.
                If comercioExterior.Eslora > 0 Then
                    p_WriteElementString(writer, comercioExterior.Eslora, "evdaria:ShipLength", "Eslora", "C")
                End If

                If comercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, comercioExterior.InicioEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:StartBoardingShip", "InicioEmbarque", "C")
                End If

                If comercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, comercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:EndLandingShip", "TerminoDesembarqueNave", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.ToneladaRegistroBruto) = True Then
                    p_WriteElementString(writer, comercioExterior.ToneladaRegistroBruto, "evdaria:Trb", "ToneladaRegistroBruto", "C")
                End If

                If comercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01" And comercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, comercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd HH:mm:ss"), "evdaria:EstimatedTimeArrival", "EstimadoTiempoArribo", "C")
                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.CodigoViaje) = True Then
                    p_WriteElementString(writer, comercioExterior.CodigoViaje, "evdaria:Travel", "CodigoViaje", "C")
                End If


                If p_ValidaNuloVacio_Cadena(comercioExterior.BKNG) = True Then
                    p_WriteElementString(writer, comercioExterior.BKNG, "evdaria:Booking", "BKNG", "C")
                End If

                If comercioExterior.Concepto Is Nothing = False Then
                    ' Each concept entry is written as an outer evdaria:Concept holding an inner
                    ' evdaria:Concept (the text) and an evdaria:Amount. Entries with empty text or
                    ' a zero or negative amount are skipped one at a time. Because And does not
                    ' short-circuit, both the text check and the amount are read for every entry,
                    ' so no entry can be Nothing.
                    For i As Integer = 0 To comercioExterior.Concepto.Count - 1
                        If p_ValidaNuloVacio_Cadena(comercioExterior.Concepto(i).Concepto) = True And comercioExterior.Concepto(i).Monto > 0 Then

                            ' <evdaria:Concept>
                            '    <evdaria:Concept>HANDLING_IMPORT</evdaria:Concept>
                            '    <evdaria:Amount>330.78</evdaria:Amount>
                            '</evdaria:Concept>

                            .WriteStartElement("evdaria:Concept")
                            p_WriteElementString(writer, comercioExterior.Concepto(i).Concepto, "evdaria:Concept", "comercioExterior.Concepto", "C")
                            p_WriteElementString(writer, comercioExterior.Concepto(i).Monto, "evdaria:Amount", "comercioExterior.Monto", "C")
                            .WriteEndElement()


                        End If
                    Next

                End If

                If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroOrdenAduana) = True Then
                    p_WriteElementString(writer, comercioExterior.NumeroOrdenAduana, "evdaria:AduanaOrdenNumber", "NumeroOrdenAduana", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.MawbMbl) = True Then
                    p_WriteElementString(writer, comercioExterior.MawbMbl, "evdaria:MawbMbl", "MawbMbl", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.HawbHbl) = True Then
                    p_WriteElementString(writer, comercioExterior.HawbHbl, "evdaria:HawbHbl", "HawbHbl", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.LineaAerolinea) = True Then
                    p_WriteElementString(writer, comercioExterior.LineaAerolinea, "evdaria:LineOrAirline", "LineaAerolinea", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.NumeroBooking) = True Then
                    p_WriteElementString(writer, comercioExterior.NumeroBooking, "evdaria:BookingNumber", "NumeroBooking", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Contenedor) = True Then
                    p_WriteElementString(writer, comercioExterior.Contenedor, "evdaria:Container", "Contenedor", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.ValorReferencial) = True Then
                    p_WriteElementString(writer, comercioExterior.ValorReferencial, "evdaria:ReferenceValue", "ValorReferencial", "C")
                End If
                ' FechaServicio uses the same default-date test as Fecha and is written date-only,
                ' without a time part.
                If comercioExterior.FechaServicio.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    p_WriteElementString(writer, comercioExterior.FechaServicio.ToString("yyyy-MM-dd"), "evdaria:DateService", "FechaServicio", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.DUA) = True Then
                    p_WriteElementString(writer, comercioExterior.DUA, "evdaria:DUA", "DUA", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Bultos) = True Then
                    p_WriteElementString(writer, comercioExterior.Bultos, "evdaria:Package", "Bultos", "C")
                End If
                If p_ValidaNuloVacio_Cadena(comercioExterior.Regimen) = True Then
                    p_WriteElementString(writer, comercioExterior.Regimen, "evdaria:Regimen", "Regimen", "C")
                End If

            End With


        Catch ex As Exception
            ' The new exception carries the method name from _strGrupo and the original message in
            ' a "|Proc;...Motivo;..." text. The original exception is not attached as the inner
            ' exception, so callers receive only this text.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try
    End Sub

#End Region

End Class

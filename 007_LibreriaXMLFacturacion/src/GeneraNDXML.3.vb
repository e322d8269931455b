' Serializes the foreign-trade data of a comprobante into XML on a caller-owned XmlTextWriter, as
' a run of optional elements plus a few nested groups. Only the first ENComercioExterior in the
' list is read. Each field is emitted only when its own test passes: non-Nothing, accepted by
' p_ValidaNuloVacio_Cadena, above zero, or not the default date. Every WriteStartElement is paired
' with a WriteEndElement in the same branch, so on success the writer's nesting is as it was on
' entry. Output order follows statement order, and failures are rethrown carrying the method name.
Imports System.Xml

Partial Public Class GeneraNDXML

    ''' <summary>
    ''' Writes into whatever element the caller currently has open and opens no wrapping element of
    ''' its own, so the caller must position the writer before the call and close its own parent
    ''' afterwards. The writer is passed ByRef but is never replaced here.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorCabecera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is a class field, not a local, and the Catch reads it at the moment of
        ' rethrowing, so the message names whatever value the field holds then.
        _strGrupo = "p_Genera_DatosComercioExteriorCabecera_UBLExtensions"

        Try

            ' A fresh ProcesaFactura is created on each call and is used only for
            ' f_transformar_decimales on the decimal amounts below: Volumen, cantidad,
            ' TamanhoMercaderia, PesoNeto, PesoBruto, FOB, CIF, Seguro and Flete.
            Dim objProcesa As New ProcesaFactura

            ' A Nothing list and an empty list both write nothing at all. When the list holds
            ' several entries, only Item(0) is serialized and the rest are ignored.
            If comprobante.ComercioExterior IsNot Nothing AndAlso comprobante.ComercioExterior.Count <> 0 Then

                ' COMERCIO EXTERIOR
                Dim ce As ENComercioExterior = comprobante.ComercioExterior.Item(0)

                ' Inside this With, a leading dot means writer, the same object the helper calls
                ' receive, so direct writes and helper writes interleave on one stream.
                With writer

                    ' These three are written without any test, so a Nothing or empty
                    ' ReferenciaExportacion, Marcas or Indicador still reaches
                    ' p_WriteElementString, and what appears then is up to that helper.
                    p_WriteElementString(writer, ce.ReferenciaExportacion, "cbc:Reference", "ReferenciaExportacion", "C")
                    p_WriteElementString(writer, ce.Marcas, "cbc:Marks", "Marcas", "C")
                    p_WriteElementString(writer, ce.Indicador, "cbc:ComexIndicator", "Indicador", "C")
                    ' Unlike the fields checked by p_ValidaNuloVacio_Cadena, fields tested only
                    ' with IsNot Nothing let an empty string through to the helper.
                    If ce.Embarcacion IsNot Nothing Then
                        p_WriteElementString(writer, ce.Embarcacion, "cbc:Vessel", "Embarcacion", "C")
                    End If
                    If ce.PuertoEmbarque IsNot Nothing Then
                        p_WriteElementString(writer, ce.PuertoEmbarque, "cbc:PortLoading", "PuertoEmbarque", "C")
                    End If
                    If ce.PuertoDesembarque IsNot Nothing Then
                        p_WriteElementString(writer, ce.PuertoDesembarque, "cbc:Portlanding", "PuertoDesembarque", "C")
                    End If

                    ' Asegurador is the one text field written through p_WriteCData, with the
                    ' element opened and closed here rather than inside a helper, so the start and
                    ' end calls must stay together.
                    If p_ValidaNuloVacio_Cadena(ce.Asegurador) Then
                        .WriteStartElement("cbc:Insurer")
                        p_WriteCData(writer, ce.Asegurador, "Asegurador", "C")
                        .WriteEndElement()
                    End If

                    If ce.CondicionVenta IsNot Nothing Then
                        p_WriteElementString(writer, ce.CondicionVenta, "cbc:ConditionSale", "CondicionVenta", "C")
                    End If
                    If ce.BancoIntermediador IsNot Nothing Then
                        p_WriteElementString(writer, ce.BancoIntermediador, "cbc:IntermediaryBank", "BancoIntermediador", "C")
                    End If
                    If ce.Incoterm IsNot Nothing Then
                        p_WriteElementString(writer, ce.Incoterm, "cbc:Incoterm", "Incoterm", "C")
                    End If
                    If ce.Operador IsNot Nothing Then
                        p_WriteElementString(writer, ce.Operador, "cbc:Operator", "Operador", "C")
                    End If
                    If ce.Proforma IsNot Nothing Then
                        p_WriteElementString(writer, ce.Proforma, "cbc:Order", "Nro_Proforma", "C")
                    End If

                    ' An unset Date in VB holds 0001-01-01 00:00:00, which formats as
                    ' "0001-01-01", so this test skips a Fecha that was never assigned. For
                    ' example, 2023-05-04 is written as "2023-05-04" with no time part.
                    If ce.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                        p_WriteElementString(writer, ce.Fecha.ToString("yyyy-MM-dd"), "cbc:Date", "Fecha", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.AgenciaAduana) Then
                        p_WriteElementString(writer, ce.AgenciaAduana, "cbc:CustomerBroker", "AgenciaAduana", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Consignatario) Then
                        p_WriteElementString(writer, ce.Consignatario, "cbc:Consignee", "Consignatario", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.RepresentanteAgente) Then
                        p_WriteElementString(writer, ce.RepresentanteAgente, "cbc:RepresentativeAgent", "RepresentanteAgente", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Linea) Then
                        p_WriteElementString(writer, ce.Linea, "cbc:Line", "Linea", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Viaje) Then
                        p_WriteElementString(writer, ce.Viaje, "cbc:Trip", "Viaje", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Aerolinea) Then
                        p_WriteElementString(writer, ce.Aerolinea, "cbc:AirLine", "Aerolinea", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Lote) Then
                        p_WriteElementString(writer, ce.Lote, "cbc:Lot", "Lote", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.CodigoGuia) Then
                        p_WriteElementString(writer, ce.CodigoGuia, "cbc:GuideCode", "CodigoGuia", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Poliza) Then
                        p_WriteElementString(writer, ce.Poliza, "cbc:Policy", "Poliza", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Sunad) Then
                        p_WriteElementString(writer, ce.Sunad, "cbc:Sunad", "Sunad", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Dias) Then
                        p_WriteElementString(writer, ce.Dias, "cbc:Day", "Dias", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.TipoCarga) Then
                        p_WriteElementString(writer, ce.TipoCarga, "cbc:TypeFreight", "TipoCarga", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.NumeroConfirmacion) Then
                        p_WriteElementString(writer, ce.NumeroConfirmacion, "cbc:ConfirmationNumber", "NumeroConfirmacion", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.AgAduana) Then
                        p_WriteElementString(writer, ce.AgAduana, "cbc:Aduana", "AgAduana", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Manifiesto) Then
                        p_WriteElementString(writer, ce.Manifiesto, "cbc:Manifest", "Manifiesto", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.IncotermBase) Then
                        ' IncotermBase, like the other fields below that go to
                        ' p_WriteElementStringNulo, is still screened by p_ValidaNuloVacio_Cadena
                        ' first, so the Nulo variant only sees values that passed that check.
                        p_WriteElementStringNulo(writer, ce.IncotermBase, "cbc:BasedIncoterm", "IncotermBase", "C")
                    End If
                    If ce.FechaExportacion.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                        p_WriteElementString(writer, ce.FechaExportacion.ToString("yyyy-MM-dd"), "cbc:ExportDate", "fechaExportacion", "C")
                    End If

                    ' The cac:DescriptionMerchandise wrapper is written only for a non-empty list,
                    ' so no empty container appears; a Nothing list and a zero-count list both
                    ' skip it.
                    If ce.DescripcionMercaderia IsNot Nothing Then

                        If ce.DescripcionMercaderia.Count > 0 Then

                            .WriteStartElement("cac:DescriptionMerchandise")

                            ' Each string is passed as-is with no screening, so a Nothing or empty
                            ' entry in the list still becomes its own cbc:detail call, in list
                            ' order.
                            For Each data As String In ce.DescripcionMercaderia
                                p_WriteElementStringNulo(writer, data, "cbc:detail", "DescriptionMerchandise", "C")
                            Next

                            .WriteEndElement()

                        End If

                    End If

                    ' A Volumen of 0 or less writes nothing. With a unit accepted, the result is a
                    ' cac:Volume start tag carrying UnitCode with the transformed number as its
                    ' text. Without a unit, the same number goes out as a plain cac:Volume element
                    ' with no attribute.
                    If ce.Volumen > 0 Then

                        If p_ValidaNuloVacio_Cadena(ce.VolumenUnidad) Then

                            .WriteStartElement("cac:Volume")

                            ' The attribute helper runs before p_WriteValues because an
                            ' XmlTextWriter takes attributes only while the start tag is still
                            ' open; once text has been written, an attribute makes the writer
                            ' throw.
                            p_WriteAtributotString(writer, ce.VolumenUnidad, "UnitCode", "VolumenUnidad", "M")

                            p_WriteValues(writer, objProcesa.f_transformar_decimales(ce.Volumen), "Volumen", "M")

                            .WriteEndElement()

                        Else

                            p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.Volumen), "cac:Volume", "Volumen", "C")

                        End If

                    End If

                    ' Same two shapes as Volume, but the element is cbc:Quantity; a cantidad equal
                    ' to 0 writes neither shape.
                    If ce.cantidad > 0 Then

                        If p_ValidaNuloVacio_Cadena(ce.CantidadUnidad) Then

                            .WriteStartElement("cbc:Quantity")

                            p_WriteAtributotString(writer, ce.CantidadUnidad, "UnitCode", "CantidadUnidad", "M")

                            p_WriteValues(writer, objProcesa.f_transformar_decimales(ce.cantidad), "cantidad", "M")

                            .WriteEndElement()

                        Else

                            p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.cantidad), "cbc:Quantity", "cantidad", "C")

                        End If

                    End If

                    ' bobina and paleta go to the helper without f_transformar_decimales, as do
                    ' ManejoCarga, GastosDespacho, GastosDestino, Eslora and Monto further down.
                    ' Their text is therefore whatever the plain conversion of the value gives.
                    If ce.bobina > 0 Then
                        p_WriteElementString(writer, ce.bobina, "cbc:Coil", "bobina", "C")
                    End If
                    If ce.paleta > 0 Then
                        p_WriteElementString(writer, ce.paleta, "cbc:pallets", "paleta", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.CondicionCartaFianza) Then
                        p_WriteElementStringNulo(writer, ce.CondicionCartaFianza, "cbc:ConditionLetterGuarantee", "CondicionCartaFianza", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.NumeroCartaFianza) Then
                        p_WriteElementStringNulo(writer, ce.NumeroCartaFianza, "cbc:NumberLetterGuarantee", "NumeroCartaFianza", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.TipoEmbarque) Then
                        p_WriteElementStringNulo(writer, ce.TipoEmbarque, "cbc:BoardingType", "TipoEmbarque", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.IncotermDetalle) Then
                        p_WriteElementStringNulo(writer, ce.IncotermDetalle, "cbc:IncotermDetail", "IncotermDetalle", "C")
                    End If

                    ' Third use of the unit-or-plain pattern, here for cbc:merchandiseSize,
                    ' skipped entirely when TamanhoMercaderia is 0 or less.
                    If ce.TamanhoMercaderia > 0 Then

                        If p_ValidaNuloVacio_Cadena(ce.TamanhoMercaderiaUnidad) Then

                            .WriteStartElement("cbc:merchandiseSize")

                            p_WriteAtributotString(writer, ce.TamanhoMercaderiaUnidad, "UnitCode", "TamanhoMercaderiaUnidad", "M")

                            p_WriteValues(writer, objProcesa.f_transformar_decimales(ce.TamanhoMercaderia), "TamanhoMercaderia", "M")

                            .WriteEndElement()

                        Else

                            p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.TamanhoMercaderia), "cbc:merchandiseSize", "TamanhoMercaderia", "C")

                        End If

                    End If

                    If p_ValidaNuloVacio_Cadena(ce.PackingList) Then
                        p_WriteElementStringNulo(writer, ce.PackingList, "cbc:PackingList", "PackingList", "C")
                    End If

                    ' In VB a string compared with "" treats Nothing as empty, so a Carrier that
                    ' is Nothing or "" skips this wrapper either way; the same holds for every
                    ' other <> "" test below.
                    If ce.Carrier <> "" Then
                        .WriteStartElement("cac:ExportingCarrier")
                        p_WriteElementString(writer, ce.Carrier, "cbc:Name", "Carrier", "C")
                        .WriteEndElement()
                    End If

                    If ce.NumeroBL <> "" Then
                        .WriteStartElement("cac:TransportContract")
                        p_WriteElementString(writer, ce.NumeroBL, "cbc:ID", "NumeroBL", "C")
                        .WriteEndElement()
                    End If

                    ' Here the year test decides, not the default-date test: 2010-12-31 is
                    ' skipped, while 2011-03-15 is written with a time part in HH:mm:ss form,
                    ' because this element keeps the time.
                    If ce.FechaEmbarque.Year >= 2011 Then
                        .WriteStartElement("cac:EstimatedDeliveryPeriod")
                        p_WriteElementString(writer, ce.FechaEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartDate", "FechaEmbarque", "C")
                        .WriteEndElement()
                    End If

                    ' Either a unit or a positive weight opens cac:NetWT. The UnitCode child is
                    ' always written inside it, even when only the weight triggered the block,
                    ' while the Value child is written only when PesoNeto > 0. For example, unit
                    ' "KGM" with PesoNeto 0 yields NetWT holding just UnitCode.
                    If p_ValidaNuloVacio_Cadena(ce.PesoNetoUnidad) OrElse ce.PesoNeto > 0 Then

                        .WriteStartElement("cac:NetWT")

                        p_WriteElementString(writer, ce.PesoNetoUnidad, "cbc:UnitCode", "NetWT - UnitCode", "C")

                        If ce.PesoNeto > 0 Then
                            p_WriteElementStringNulo(writer, objProcesa.f_transformar_decimales(ce.PesoNeto), "cbc:Value", "NetWT - Value", "M")
                        End If

                        .WriteEndElement()

                    End If


                    ' GrossWT depends only on its unit. With a unit set, the Value child is
                    ' written even when PesoBruto is 0; with no unit, the weight is dropped
                    ' whatever its size.
                    If ce.PesoBrutoUnidad <> "" Then
                        .WriteStartElement("cac:GrossWT")
                        p_WriteElementString(writer, ce.PesoBrutoUnidad, "cbc:UnitCode", "GrossWT - UnitCode", "C")
                        p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.PesoBruto), "cbc:Value", "GrossWT - Value", "M")
                        .WriteEndElement()
                    End If

                    If p_ValidaNuloVacio_Cadena(ce.GuiaMAWB) Then
                        p_WriteElementString(writer, ce.GuiaMAWB, "cbc:WaybillFather", "GuiaMAWB", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.GuiaHAWB) Then
                        p_WriteElementString(writer, ce.GuiaHAWB, "cbc:WaybillSon", "GuiaHAWB", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.FacturaComercial) Then
                        p_WriteElementString(writer, ce.FacturaComercial, "cbc:InvoiceCommercial", "FacturaComercial", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Nave) Then
                        p_WriteElementString(writer, ce.Nave, "cbc:Ship", "Nave", "C")
                    End If
                    ' FOB and CIF use strictly positive tests, so a zero or negative value
                    ' produces no element.
                    If ce.FOB > 0 Then
                        p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.FOB), "cbc:FOBValue", "FOB", "C")
                    End If
                    If ce.CIF > 0 Then
                        p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.CIF), "cbc:CIFValue", "CIF", "C")
                    End If

                    ' The wrapper opens if any one of the seven conditions holds, and each child
                    ' then has its own test, so cac:Shipment can hold any subset, for example only
                    ' Flete. Because these are Or, not OrElse, every operand is evaluated.
                    If ce.ManejoCarga > 0 Or ce.GastosDespacho > 0 Or ce.GastosDestino > 0 Or ce.Seguro > 0 Or ce.Flete > 0 Or p_ValidaNuloVacio_Cadena(ce.CodigoPuertoDesembarque) Or p_ValidaNuloVacio_Cadena(ce.CodigoPuertoEmbarque) Then

                        .WriteStartElement("cac:Shipment")
                        If ce.ManejoCarga > 0 Then
                            p_WriteElementString(writer, ce.ManejoCarga, "cbc:HandlingTotalAmount", "ManejoCarga", "C")
                        End If
                        If ce.GastosDespacho > 0 Then
                            p_WriteElementString(writer, ce.GastosDespacho, "cbc:OfficeExpenses", "GastosDespacho", "C")
                        End If
                        If ce.GastosDestino > 0 Then
                            p_WriteElementString(writer, ce.GastosDestino, "cbc:ExpensesDestination", "GastosDestino", "C")
                        End If
                        If ce.Seguro > 0 Then
                            p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.Seguro), "cbc:InsuranceValueAmount", "Seguro", "C")
                        End If

                        ' Flete is the only amount nested a level deeper, under
                        ' cac:FreightAllowanceCharge inside cac:Shipment.
                        If ce.Flete > 0 Then
                            .WriteStartElement("cac:FreightAllowanceCharge")
                            p_WriteElementString(writer, objProcesa.f_transformar_decimales(ce.Flete), "cbc:Amount", "Flete", "C")
                            .WriteEndElement()
                        End If

                        ' The port children use <> "" while the outer condition uses
                        ' p_ValidaNuloVacio_Cadena for the same fields, so the two tests decide
                        ' independently of each other.
                        If ce.CodigoPuertoDesembarque <> "" Then
                            .WriteStartElement("cac:FirstArrivalPortLocation")
                            p_WriteElementString(writer, ce.CodigoPuertoDesembarque, "cbc:ID", "CodigoPuertoDesembarque", "C")
                            .WriteEndElement()
                        End If
                        If ce.CodigoPuertoEmbarque <> "" Then
                            .WriteStartElement("cac:LastExitPortLocation")
                            p_WriteElementString(writer, ce.CodigoPuertoEmbarque, "cbc:ID", "CodigoPuertoEmbarque", "C")
                            .WriteEndElement()
                        End If
                        ' Closes cac:Shipment; it must stay after all the children and inside the
                        ' If, or the writer's nesting no longer matches.
                        .WriteEndElement()
                    End If

                    If p_ValidaNuloVacio_Cadena(ce.Operacion) Then
                        p_WriteElementString(writer, ce.Operacion, "cbc:Operation", "Operacion", "C")
                    End If
                    ' Only the date part decides: a Partida on 0001-01-01 is skipped at any time
                    ' of day, and any other value is written with its time in yyyy-MM-dd HH:mm:ss
                    ' form. The same rule applies to Llegada, InicioEmbarque,
                    ' TerminoDesembarqueNave and EstimadoTiempoArribo.
                    If ce.Partida.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.Partida.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, ce.Partida.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartingDate", "Partida", "C")
                    End If
                    If ce.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, ce.Llegada.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:ArrivalDate", "Llegada", "C")
                    End If
                    If ce.Eslora > 0 Then
                        p_WriteElementString(writer, ce.Eslora, "cbc:ShipLength", "Eslora", "C")
                    End If
                    If ce.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, ce.InicioEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartBoardingShip", "InicioEmbarque", "C")
                    End If
                    If ce.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, ce.TerminoDesembarqueNave.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EndLandingShip", "TerminoDesembarqueNave", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.ToneladaRegistroBruto) Then
                        p_WriteElementString(writer, ce.ToneladaRegistroBruto, "cbc:Trb", "ToneladaRegistroBruto", "C")
                    End If
                    If ce.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                        p_WriteElementString(writer, ce.EstimadoTiempoArribo.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EstimatedTimeArrival", "EstimadoTiempoArribo", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.CodigoViaje) Then
                        p_WriteElementString(writer, ce.CodigoViaje, "cbc:Travel", "CodigoViaje", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.BKNG) Then
                        p_WriteElementString(writer, ce.BKNG, "cbc:Booking", "BKNG", "C")
                    End If

                    ' A Nothing list writes no concepts; otherwise the loop walks the list by
                    ' index, in order.
                    If ce.Concepto IsNot Nothing Then

                        For i As Integer = 0 To ce.Concepto.Count - 1

                            ' An entry is written only if its text passes the check and its Monto
                            ' is above zero. A failing entry is skipped without a trace, so the
                            ' written cac:Concept elements need not line up one-to-one with list
                            ' positions. Because this is And, not AndAlso, both sides are
                            ' evaluated for every entry.
                            If p_ValidaNuloVacio_Cadena(ce.Concepto(i).Concepto) And ce.Concepto(i).Monto > 0 Then
                                .WriteStartElement("cac:Concept")
                                p_WriteElementString(writer, ce.Concepto(i).Concepto, "cbc:Concept", "comercioExterior.Concepto", "C")
                                p_WriteElementString(writer, ce.Concepto(i).Monto, "cbc:Amount", "comercioExterior.Monto", "C")
                                .WriteEndElement()
                            End If

                        Next

                    End If

                    If p_ValidaNuloVacio_Cadena(ce.NumeroOrdenAduana) Then
                        p_WriteElementString(writer, ce.NumeroOrdenAduana, "cbc:AduanaOrdenNumber", "NumeroOrdenAduana", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.MawbMbl) Then
                        p_WriteElementString(writer, ce.MawbMbl, "cbc:MawbMbl", "MawbMbl", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.HawbHbl) Then
                        p_WriteElementString(writer, ce.HawbHbl, "cbc:HawbHbl", "HawbHbl", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.LineaAerolinea) Then
                        p_WriteElementString(writer, ce.LineaAerolinea, "cbc:LineOrAirline", "LineaAerolinea", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.NumeroBooking) Then
                        p_WriteElementString(writer, ce.NumeroBooking, "cbc:BookingNumber", "NumeroBooking", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Contenedor) Then
                        p_WriteElementString(writer, ce.Contenedor, "cbc:Container", "Contenedor", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.ValorReferencial) Then
                        p_WriteElementString(writer, ce.ValorReferencial, "cbc:ReferenceValue", "ValorReferencial", "C")
                    End If
                    ' FechaServicio uses the plain default-date test and, like Fecha, is written
                    ' without a time part.
                    If ce.FechaServicio.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                        p_WriteElementString(writer, ce.FechaServicio.ToString("yyyy-MM-dd"), "cbc:DateService", "FechaServicio", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.DUA) Then
                        p_WriteElementString(writer, ce.DUA, "cbc:DUA", "DUA", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Bultos) Then
                        p_WriteElementString(writer, ce.Bultos, "cbc:Package", "Bultos", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(ce.Regimen) Then
                        p_WriteElementString(writer, ce.Regimen, "cbc:Regimen", "Regimen", "C")
                    End If
                End With

            End If

        Catch ex As Exception
            ' Every exception from the body, including those from the helpers, becomes a new
            ' Exception whose message is "|Proc;", then the method name, then " Motivo;", then the
            ' original message. The original is not attached as InnerException, so only its
            ' message text travels up. Any start tag opened before the failure is left unclosed in
            ' the writer.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

End Class

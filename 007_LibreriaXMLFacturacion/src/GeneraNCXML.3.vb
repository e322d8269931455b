' Serializes the first foreign-trade record of a comprobante into an XmlTextWriter that the caller
' already has open. The output is a run of cbc: elements plus a few cac: wrappers for merchandise,
' volume, carrier, contract, delivery period, weights, shipment and concepts. Most fields are
' written only when they carry a value: strings must pass p_ValidaNuloVacio_Cadena or a Nothing
' check, numbers must exceed zero, and dates must differ from the DateTime default. The p_Write*
' helpers of the partial class do the writing, and ProcesaFactura.f_transformar_decimales formats
' decimals. Any failure is rethrown tagged with the method name.
Imports log4net
Imports log4net.Config
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Web
Partial Public Class GeneraNCXML

    ''' <summary>
    ''' The elements land inside whatever element the caller has open on writer. Every wrapper
    ''' started here is closed here, so the writer is left at the same depth it had on entry.
    ''' Elements come out in the order of the statements below, so moving a block changes the order
    ''' of the resulting XML.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorCabecera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Records the method name so that the Catch block at the end can say where the failure
        ' happened.
        Me._strGrupo = "p_Genera_DatosComercioExteriorCabecera_UBLExtensions"
        Try
            ' This instance is used only to format decimal amounts through f_transformar_decimales
            ' before they are written.
            Dim _objProcesaFactura As New ProcesaFactura
            Dim objNComercioExterior As ENComercioExterior
            Dim d_writer As XmlTextWriter

            ' A missing or empty list writes nothing at all. When the list has several records,
            ' only the first one is serialized and the rest are ignored.
            If comprobante.ComercioExterior Is Nothing OrElse comprobante.ComercioExterior.Count = 0 Then
                Exit Sub
            End If

            objNComercioExterior = comprobante.ComercioExterior(0)
            ' d_writer refers to the same writer object, so start and end calls made on either one
            ' nest within the same element stack.
            d_writer = writer

            ' These three elements are written without any presence check. Unlike the fields
            ' below, they are emitted even when the value is empty.
            p_WriteElementString(writer, objNComercioExterior.ReferenciaExportacion, "cbc:Reference", "ReferenciaExportacion", "C")
            p_WriteElementString(writer, objNComercioExterior.Marcas, "cbc:Marks", "Marcas", "C")
            p_WriteElementString(writer, objNComercioExterior.Indicador, "cbc:ComexIndicator", "Indicador", "C")
            If Not objNComercioExterior.Embarcacion Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.Embarcacion, "cbc:Vessel", "Embarcacion", "C")
            End If
            If Not objNComercioExterior.PuertoEmbarque Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.PuertoEmbarque, "cbc:PortLoading", "PuertoEmbarque", "C")
            End If
            If Not objNComercioExterior.PuertoDesembarque Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.PuertoDesembarque, "cbc:Portlanding", "PuertoDesembarque", "C")
            End If
            ' The insurer name is wrapped in CDATA, so characters such as ampersands reach the XML
            ' unescaped. The start and end calls around it must stay paired.
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Asegurador) Then
                d_writer.WriteStartElement("cbc:Insurer")
                p_WriteCData(writer, objNComercioExterior.Asegurador, "Asegurador", "C")
                d_writer.WriteEndElement()
            End If
            If Not objNComercioExterior.CondicionVenta Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.CondicionVenta, "cbc:ConditionSale", "CondicionVenta", "C")
            End If
            If Not objNComercioExterior.BancoIntermediador Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.BancoIntermediador, "cbc:IntermediaryBank", "BancoIntermediador", "C")
            End If
            If Not objNComercioExterior.Incoterm Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.Incoterm, "cbc:Incoterm", "Incoterm", "C")
            End If
            If Not objNComercioExterior.Operador Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.Operador, "cbc:Operator", "Operador", "C")
            End If
            If Not objNComercioExterior.Proforma Is Nothing Then
                p_WriteElementString(writer, objNComercioExterior.Proforma, "cbc:Order", "Nro_Proforma", "C")
            End If
            ' A Fecha left at the DateTime default formats as 0001-01-01 and is skipped. Any real
            ' date is written in yyyy-MM-dd form, with no time part.
            If objNComercioExterior.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                p_WriteElementString(writer, objNComercioExterior.Fecha.ToString("yyyy-MM-dd"), "cbc:Date", "Fecha", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.AgenciaAduana) Then
                p_WriteElementString(writer, objNComercioExterior.AgenciaAduana, "cbc:CustomerBroker", "AgenciaAduana", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Consignatario) Then
                p_WriteElementString(writer, objNComercioExterior.Consignatario, "cbc:Consignee", "Consignatario", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.RepresentanteAgente) Then
                p_WriteElementString(writer, objNComercioExterior.RepresentanteAgente, "cbc:RepresentativeAgent", "RepresentanteAgente", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Linea) Then
                p_WriteElementString(writer, objNComercioExterior.Linea, "cbc:Line", "Linea", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Viaje) Then
                p_WriteElementString(writer, objNComercioExterior.Viaje, "cbc:Trip", "Viaje", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Aerolinea) Then
                p_WriteElementString(writer, objNComercioExterior.Aerolinea, "cbc:AirLine", "Aerolinea", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Lote) Then
                p_WriteElementString(writer, objNComercioExterior.Lote, "cbc:Lot", "Lote", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.CodigoGuia) Then
                p_WriteElementString(writer, objNComercioExterior.CodigoGuia, "cbc:GuideCode", "CodigoGuia", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Poliza) Then
                p_WriteElementString(writer, objNComercioExterior.Poliza, "cbc:Policy", "Poliza", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Sunad) Then
                p_WriteElementString(writer, objNComercioExterior.Sunad, "cbc:Sunad", "Sunad", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Dias) Then
                p_WriteElementString(writer, objNComercioExterior.Dias, "cbc:Day", "Dias", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.TipoCarga) Then
                p_WriteElementString(writer, objNComercioExterior.TipoCarga, "cbc:TypeFreight", "TipoCarga", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.NumeroConfirmacion) Then
                p_WriteElementString(writer, objNComercioExterior.NumeroConfirmacion, "cbc:ConfirmationNumber", "NumeroConfirmacion", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.AgAduana) Then
                p_WriteElementString(writer, objNComercioExterior.AgAduana, "cbc:Aduana", "AgAduana", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Manifiesto) Then
                p_WriteElementString(writer, objNComercioExterior.Manifiesto, "cbc:Manifest", "Manifiesto", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.IncotermBase) Then
                ' Several fields, from here on, use the Nulo variant of the helper, while
                ' neighbouring fields use p_WriteElementString. The difference between the two
                ' lies in the helpers themselves.
                p_WriteElementStringNulo(writer, objNComercioExterior.IncotermBase, "cbc:BasedIncoterm", "IncotermBase", "C")
            End If
            If objNComercioExterior.FechaExportacion.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                p_WriteElementString(writer, objNComercioExterior.FechaExportacion.ToString("yyyy-MM-dd"), "cbc:ExportDate", "fechaExportacion", "C")
            End If
            ' The cac:DescriptionMerchandise wrapper is opened only when the list holds at least
            ' one line, so an empty list produces no empty wrapper. Each string becomes its own
            ' cbc:detail child.
            If Not objNComercioExterior.DescripcionMercaderia Is Nothing Then
                If objNComercioExterior.DescripcionMercaderia.Count > 0 Then
                    d_writer.WriteStartElement("cac:DescriptionMerchandise")
                    For Each strDetalleMerc As String In objNComercioExterior.DescripcionMercaderia
                        p_WriteElementStringNulo(writer, strDetalleMerc, "cbc:detail", "DescriptionMerchandise", "C")
                    Next
                    d_writer.WriteEndElement()
                End If
            End If
            ' With a unit, the output is cac:Volume carrying a UnitCode attribute and the
            ' formatted number as text. The attribute must be written before the value, because
            ' attributes cannot follow element content. Without a unit, a plain element is
            ' written. A volume of zero or less writes nothing.
            If objNComercioExterior.Volumen > 0 Then
                If p_ValidaNuloVacio_Cadena(objNComercioExterior.VolumenUnidad) Then
                    d_writer.WriteStartElement("cac:Volume")
                    p_WriteAtributotString(writer, objNComercioExterior.VolumenUnidad, "UnitCode", "VolumenUnidad", "M")
                    p_WriteValues(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.Volumen), "Volumen", "M")
                    d_writer.WriteEndElement()
                Else
                    p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.Volumen), "cac:Volume", "Volumen", "C")
                End If
            End If
            ' Follows the same pattern as volume, giving cbc:Quantity with or without a UnitCode
            ' attribute depending on CantidadUnidad.
            If objNComercioExterior.cantidad > 0 Then
                If p_ValidaNuloVacio_Cadena(objNComercioExterior.CantidadUnidad) Then
                    d_writer.WriteStartElement("cbc:Quantity")
                    p_WriteAtributotString(writer, objNComercioExterior.CantidadUnidad, "UnitCode", "CantidadUnidad", "M")
                    p_WriteValues(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.cantidad), "cantidad", "M")
                    d_writer.WriteEndElement()
                Else
                    p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.cantidad), "cbc:Quantity", "cantidad", "C")
                End If
            End If
            ' Coil and pallet counts are passed to the helper as they are, without
            ' f_transformar_decimales, and only when they are above zero.
            If objNComercioExterior.bobina > 0 Then
                p_WriteElementString(writer, objNComercioExterior.bobina, "cbc:Coil", "bobina", "C")
            End If
            If objNComercioExterior.paleta > 0 Then
                p_WriteElementString(writer, objNComercioExterior.paleta, "cbc:pallets", "paleta", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.CondicionCartaFianza) Then
                p_WriteElementStringNulo(writer, objNComercioExterior.CondicionCartaFianza, "cbc:ConditionLetterGuarantee", "CondicionCartaFianza", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.NumeroCartaFianza) Then
                p_WriteElementStringNulo(writer, objNComercioExterior.NumeroCartaFianza, "cbc:NumberLetterGuarantee", "NumeroCartaFianza", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.TipoEmbarque) Then
                p_WriteElementStringNulo(writer, objNComercioExterior.TipoEmbarque, "cbc:BoardingType", "TipoEmbarque", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.IncotermDetalle) Then
                p_WriteElementStringNulo(writer, objNComercioExterior.IncotermDetalle, "cbc:IncotermDetail", "IncotermDetalle", "C")
            End If
            ' Merchandise size follows the same attribute-or-plain pattern as volume and quantity.
            If objNComercioExterior.TamanhoMercaderia > 0 Then
                If p_ValidaNuloVacio_Cadena(objNComercioExterior.TamanhoMercaderiaUnidad) Then
                    d_writer.WriteStartElement("cbc:merchandiseSize")
                    p_WriteAtributotString(writer, objNComercioExterior.TamanhoMercaderiaUnidad, "UnitCode", "TamanhoMercaderiaUnidad", "M")
                    p_WriteValues(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.TamanhoMercaderia), "TamanhoMercaderia", "M")
                    d_writer.WriteEndElement()
                Else
                    p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.TamanhoMercaderia), "cbc:merchandiseSize", "TamanhoMercaderia", "C")
                End If
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.PackingList) Then
                p_WriteElementStringNulo(writer, objNComercioExterior.PackingList, "cbc:PackingList", "PackingList", "C")
            End If
            ' In VB a Nothing string compares equal to "", so both Nothing and empty skip the
            ' cac:ExportingCarrier wrapper.
            If objNComercioExterior.Carrier <> "" Then
                d_writer.WriteStartElement("cac:ExportingCarrier")
                p_WriteElementString(writer, objNComercioExterior.Carrier, "cbc:Name", "Carrier", "C")
                d_writer.WriteEndElement()
            End If
            If objNComercioExterior.NumeroBL <> "" Then
                d_writer.WriteStartElement("cac:TransportContract")
                p_WriteElementString(writer, objNComercioExterior.NumeroBL, "cbc:ID", "NumeroBL", "C")
                d_writer.WriteEndElement()
            End If
            'cac:EstimatedDeliveryPeriod
            If objNComercioExterior.FechaEmbarque.Year >= 2011 Then
                d_writer.WriteStartElement("cac:EstimatedDeliveryPeriod")
                p_WriteElementString(writer, objNComercioExterior.FechaEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartDate", "FechaEmbarque", "C")
                d_writer.WriteEndElement()
            End If
            'cac:NetWT
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.PesoNetoUnidad) OrElse objNComercioExterior.PesoNeto > 0 Then
                d_writer.WriteStartElement("cac:NetWT")
                p_WriteElementString(writer, objNComercioExterior.PesoNetoUnidad, "cbc:UnitCode", "NetWT - UnitCode", "C")
                If objNComercioExterior.PesoNeto > 0 Then
                    p_WriteElementStringNulo(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.PesoNeto), "cbc:Value", "NetWT - Value", "M")
                End If
                d_writer.WriteEndElement()
            End If
            'cac:GrossWT
            If objNComercioExterior.PesoBrutoUnidad <> "" Then
                d_writer.WriteStartElement("cac:GrossWT")
                p_WriteElementString(writer, objNComercioExterior.PesoBrutoUnidad, "cbc:UnitCode", "GrossWT - UnitCode", "M")
                p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.PesoBruto), "cbc:Value", "GrossWT - Value", "M")
                d_writer.WriteEndElement()
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.GuiaMAWB) Then
                p_WriteElementString(writer, objNComercioExterior.GuiaMAWB, "cbc:WaybillFather", "GuiaMAWB", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.GuiaHAWB) Then
                p_WriteElementString(writer, objNComercioExterior.GuiaHAWB, "cbc:WaybillSon", "GuiaHAWB", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.FacturaComercial) Then
                p_WriteElementString(writer, objNComercioExterior.FacturaComercial, "cbc:InvoiceCommercial", "FacturaComercial", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Nave) Then
                p_WriteElementString(writer, objNComercioExterior.Nave, "cbc:Ship", "Nave", "C")
            End If
            ' FOB and CIF are formatted with f_transformar_decimales and written only when above
            ' zero.
            If objNComercioExterior.FOB > 0 Then
                p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.FOB), "cbc:FOBValue", "FOB", "C")
            End If
            If objNComercioExterior.CIF > 0 Then
                p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.CIF), "cbc:CIFValue", "CIF", "C")
            End If
            ' cac:Shipment is opened when at least one of its seven children has data. Each child
            ' is then checked again individually, so only the children with data appear inside it.
            If (objNComercioExterior.ManejoCarga > 0 Or objNComercioExterior.GastosDespacho > 0 Or objNComercioExterior.GastosDestino > 0 Or
                     objNComercioExterior.Seguro > 0 Or objNComercioExterior.Flete > 0 Or p_ValidaNuloVacio_Cadena(objNComercioExterior.CodigoPuertoDesembarque) Or
                                                p_ValidaNuloVacio_Cadena(objNComercioExterior.CodigoPuertoEmbarque)) Then
                d_writer.WriteStartElement("cac:Shipment")
                ' Handling, dispatch and destination expenses are passed to the helper
                ' unformatted, while insurance and freight below go through
                ' f_transformar_decimales.
                If objNComercioExterior.ManejoCarga > 0 Then
                    p_WriteElementString(writer, objNComercioExterior.ManejoCarga, "cbc:HandlingTotalAmount", "ManejoCarga", "C")
                End If
                If objNComercioExterior.GastosDespacho > 0 Then
                    p_WriteElementString(writer, objNComercioExterior.GastosDespacho, "cbc:OfficeExpenses", "GastosDespacho", "C")
                End If
                If objNComercioExterior.GastosDestino > 0 Then
                    p_WriteElementString(writer, objNComercioExterior.GastosDestino, "cbc:ExpensesDestination", "GastosDestino", "C")
                End If
                If objNComercioExterior.Seguro > 0 Then
                    p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.Seguro), "cbc:InsuranceValueAmount", "Seguro", "C")
                End If
                If objNComercioExterior.Flete > 0 Then
                    d_writer.WriteStartElement("cac:FreightAllowanceCharge")
                    p_WriteElementString(writer, _objProcesaFactura.f_transformar_decimales(objNComercioExterior.Flete), "cbc:Amount", "Flete", "C")
                    d_writer.WriteEndElement()
                End If
                If objNComercioExterior.CodigoPuertoDesembarque <> "" Then
                    d_writer.WriteStartElement("cac:FirstArrivalPortLocation")
                    p_WriteElementString(writer, objNComercioExterior.CodigoPuertoDesembarque, "cbc:ID", "CodigoPuertoDesembarque", "C")
                    d_writer.WriteEndElement()
                End If
                If objNComercioExterior.CodigoPuertoEmbarque <> "" Then
                    d_writer.WriteStartElement("cac:LastExitPortLocation")
                    p_WriteElementString(writer, objNComercioExterior.CodigoPuertoEmbarque, "cbc:ID", "CodigoPuertoEmbarque", "C")
                    d_writer.WriteEndElement()
                End If
                ' Closes cac:Shipment. It must stay inside the If, or an unopened element would be
                ' closed.
                d_writer.WriteEndElement()
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Operacion) Then
                p_WriteElementString(writer, objNComercioExterior.Operacion, "cbc:Operation", "Operacion", "C")
            End If
            ' Dates equal to the DateTime default are skipped. Dates that are set are written with
            ' a time part in yyyy-MM-dd HH:mm:ss form, as in 2024-03-05 14:30:00, unlike Fecha and
            ' FechaServicio, which are written without one.
            If objNComercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01" And objNComercioExterior.Partida.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                p_WriteElementString(writer, objNComercioExterior.Partida.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartingDate", "Partida", "C")
            End If
            If objNComercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01" And objNComercioExterior.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                p_WriteElementString(writer, objNComercioExterior.Llegada.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:ArrivalDate", "Llegada", "C")
            End If
            If objNComercioExterior.Eslora > 0 Then
                p_WriteElementString(writer, objNComercioExterior.Eslora, "cbc:ShipLength", "Eslora", "C")
            End If
            If objNComercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01" And objNComercioExterior.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                p_WriteElementString(writer, objNComercioExterior.InicioEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartBoardingShip", "InicioEmbarque", "C")
            End If
            If objNComercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01" And objNComercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                p_WriteElementString(writer, objNComercioExterior.TerminoDesembarqueNave.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EndLandingShip", "TerminoDesembarqueNave", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.ToneladaRegistroBruto) Then
                p_WriteElementString(writer, objNComercioExterior.ToneladaRegistroBruto, "cbc:Trb", "ToneladaRegistroBruto", "C")
            End If
            If objNComercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01" And objNComercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00" Then
                p_WriteElementString(writer, objNComercioExterior.EstimadoTiempoArribo.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EstimatedTimeArrival", "EstimadoTiempoArribo", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.CodigoViaje) Then
                p_WriteElementString(writer, objNComercioExterior.CodigoViaje, "cbc:Travel", "CodigoViaje", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.BKNG) Then
                p_WriteElementString(writer, objNComercioExterior.BKNG, "cbc:Booking", "BKNG", "C")
            End If

            ' Each concept becomes its own cac:Concept only when its name passes the check and its
            ' amount is above zero. For example, a concept named Handling with amount 0 is
            ' dropped, while one with amount 150 is written.
            If Not objNComercioExterior.Concepto Is Nothing Then
                For i As Integer = 0 To objNComercioExterior.Concepto.Count - 1
                    If p_ValidaNuloVacio_Cadena(objNComercioExterior.Concepto(i).Concepto) And objNComercioExterior.Concepto(i).Monto > 0 Then
                        d_writer.WriteStartElement("cac:Concept")
                        p_WriteElementString(writer, objNComercioExterior.Concepto(i).Concepto, "cbc:Concept", "comercioExterior.Concepto", "C")
                        p_WriteElementString(writer, objNComercioExterior.Concepto(i).Monto, "cbc:Amount", "comercioExterior.Monto", "C")
                        d_writer.WriteEndElement()
                    End If
                Next
            End If

            If p_ValidaNuloVacio_Cadena(objNComercioExterior.NumeroOrdenAduana) Then
                p_WriteElementString(writer, objNComercioExterior.NumeroOrdenAduana, "cbc:AduanaOrdenNumber", "NumeroOrdenAduana", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.MawbMbl) Then
                p_WriteElementString(writer, objNComercioExterior.MawbMbl, "cbc:MawbMbl", "MawbMbl", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.HawbHbl) Then
                p_WriteElementString(writer, objNComercioExterior.HawbHbl, "cbc:HawbHbl", "HawbHbl", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.LineaAerolinea) Then
                p_WriteElementString(writer, objNComercioExterior.LineaAerolinea, "cbc:LineOrAirline", "LineaAerolinea", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.NumeroBooking) Then
                p_WriteElementString(writer, objNComercioExterior.NumeroBooking, "cbc:BookingNumber", "NumeroBooking", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Contenedor) Then
                p_WriteElementString(writer, objNComercioExterior.Contenedor, "cbc:Container", "Contenedor", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.ValorReferencial) Then
                p_WriteElementString(writer, objNComercioExterior.ValorReferencial, "cbc:ReferenceValue", "ValorReferencial", "C")
            End If
            ' The service date uses the same default-date test as Fecha and is written without a
            ' time part.
            If objNComercioExterior.FechaServicio.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                p_WriteElementString(writer, objNComercioExterior.FechaServicio.ToString("yyyy-MM-dd"), "cbc:DateService", "FechaServicio", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.DUA) Then
                p_WriteElementString(writer, objNComercioExterior.DUA, "cbc:DUA", "DUA", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Bultos) Then
                p_WriteElementString(writer, objNComercioExterior.Bultos, "cbc:Package", "Bultos", "C")
            End If
            If p_ValidaNuloVacio_Cadena(objNComercioExterior.Regimen) Then
                p_WriteElementString(writer, objNComercioExterior.Regimen, "cbc:Regimen", "Regimen", "C")
            End If

            ' Clears only the local alias. The writer itself stays open for the caller to continue
            ' with.
            d_writer = Nothing
        Catch ex As Exception
            ' The new exception keeps only the message text, in the form |Proc;<method name>
            ' Motivo;<original message>. The original exception is not attached as the inner
            ' exception.
            Throw New Exception("|Proc;" & Me._strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
End Class

Imports Libreria.XML.Facturacion.ModUtil
Imports System.Xml
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports log4net
Imports System.Linq


Partial Public Class GeneraXML

    ''' <summary>
    ''' Writes the foreign-trade header fields of one invoice into the UBL extensions. Each field is
    ''' emitted only when it holds a value, in a fixed element order. Nothing at all is written when
    ''' ComercioExterior is Nothing or empty.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorCabecera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        ' _strGrupo is an instance field, not a local. It is set here so the catch block can name
        ' this procedure in its error message.
        _strGrupo = "p_Genera_DatosComercioExteriorCabecera_UBLExtensions"

        Try
            ' cls_funcFactura is used here only for f_transformar_decimales on numeric values.
            Dim cls_funcFactura As New ProcesaFactura
            Dim ENComercioExt As ENComercioExterior
            'COMERCIO EXTERIOR CABECERA

            If comprobante.ComercioExterior Is Nothing OrElse comprobante.ComercioExterior.Count = 0 Then
                Exit Sub
            End If

            ' Only the first ComercioExterior entry is written. Any further entries in the list
            ' are ignored.
            ENComercioExt = comprobante.ComercioExterior.Item(0)
            With ENComercioExt

                ' These three fields are written with no presence check here, unlike every field
                ' after them.
                p_WriteElementString(writer, .ReferenciaExportacion, "cbc:Reference", "ReferenciaExportacion", "C")
                p_WriteElementString(writer, .Marcas, "cbc:Marks", "Marcas", "C")
                p_WriteElementString(writer, .Indicador, "cbc:ComexIndicator", "Indicador", "C")

                ' This and the next few fields use only an Is Nothing check, not
                ' p_ValidaNuloVacio_Cadena. An empty string therefore still reaches
                ' p_WriteElementString.
                If Not .Embarcacion Is Nothing Then
                    p_WriteElementString(writer, .Embarcacion, "cbc:Vessel", "Embarcacion", "C")
                End If

                If Not .PuertoEmbarque Is Nothing Then
                    p_WriteElementString(writer, .PuertoEmbarque, "cbc:PortLoading", "PuertoEmbarque", "C")
                End If

                If Not .PuertoDesembarque Is Nothing Then
                    p_WriteElementString(writer, .PuertoDesembarque, "cbc:Portlanding", "PuertoDesembarque", "C")
                End If

                ' Insurer is the only field here written through p_WriteCData, inside a
                ' cbc:Insurer element that is opened and closed right here.
                If p_ValidaNuloVacio_Cadena(.Asegurador) Then
                    writer.WriteStartElement("cbc:Insurer")
                    p_WriteCData(writer, .Asegurador, "Asegurador", "C")
                    writer.WriteEndElement()
                End If
                If Not .CondicionVenta Is Nothing Then
                    p_WriteElementString(writer, .CondicionVenta, "cbc:ConditionSale", "CondicionVenta", "C")
                End If

                If Not .BancoIntermediador Is Nothing Then
                    p_WriteElementString(writer, .BancoIntermediador, "cbc:IntermediaryBank", "BancoIntermediador", "C")
                End If

                If Not .Incoterm Is Nothing Then
                    p_WriteElementString(writer, .Incoterm, "cbc:Incoterm", "Incoterm", "C")
                End If

                If Not .Operador Is Nothing Then
                    p_WriteElementString(writer, .Operador, "cbc:Operator", "Operador", "C")
                End If

                If Not .Proforma Is Nothing Then
                    p_WriteElementString(writer, .Proforma, "cbc:Order", "Nro_Proforma", "C")
                End If

                ' A DateTime that was never assigned formats as "0001-01-01", so that string is
                ' taken to mean no date. Only the date part is written.
                If Not .Fecha.ToString("yyyy-MM-dd") = "0001-01-01" Then
                    p_WriteElementString(writer, .Fecha.ToString("yyyy-MM-dd"), "cbc:Date", "Fecha", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.AgenciaAduana) Then
                    p_WriteElementString(writer, .AgenciaAduana, "cbc:CustomerBroker", "AgenciaAduana", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.RepresentanteAgente) Then
                    p_WriteElementString(writer, .RepresentanteAgente, "cbc:RepresentativeAgent", "RepresentanteAgente", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Linea) Then
                    p_WriteElementString(writer, .Linea, "cbc:Line", "Linea", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Viaje) Then
                    p_WriteElementString(writer, .Viaje, "cbc:Trip", "Viaje", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Aerolinea) Then
                    p_WriteElementString(writer, .Aerolinea, "cbc:AirLine", "Aerolinea", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Lote) Then
                    p_WriteElementString(writer, .Lote, "cbc:Lot", "Lote", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.CodigoGuia) Then
                    p_WriteElementString(writer, .CodigoGuia, "cbc:GuideCode", "CodigoGuia", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Poliza) Then
                    p_WriteElementString(writer, .Poliza, "cbc:Policy", "Poliza", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Sunad) Then
                    p_WriteElementString(writer, .Sunad, "cbc:Sunad", "Sunad", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Dias) Then
                    p_WriteElementString(writer, .Dias, "cbc:Day", "Dias", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.TipoCarga) Then
                    p_WriteElementString(writer, .TipoCarga, "cbc:TypeFreight", "TipoCarga", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.NumeroConfirmacion) Then
                    p_WriteElementString(writer, .NumeroConfirmacion, "cbc:ConfirmationNumber", "NumeroConfirmacion", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.AgAduana) Then
                    p_WriteElementString(writer, .AgAduana, "cbc:Aduana", "AgAduana", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Manifiesto) Then
                    p_WriteElementString(writer, .Manifiesto, "cbc:Manifest", "Manifiesto", "C")
                End If

                ' This and several later fields go through p_WriteElementStringNulo rather than
                ' p_WriteElementString.
                If p_ValidaNuloVacio_Cadena(.IncotermBase) Then
                    p_WriteElementStringNulo(writer, .IncotermBase, "cbc:BasedIncoterm", "IncotermBase", "C")
                End If

                If Not .FechaExportacion.ToString("yyyy-MM-dd") = "0001-01-01" Then
                    p_WriteElementString(writer, .FechaExportacion.ToString("yyyy-MM-dd"), "cbc:ExportDate", "fechaExportacion", "C")
                End If

                ' The cac:DescriptionMerchandise wrapper is opened only for a non-null, non-empty
                ' list, so no empty wrapper is written. Each string becomes one cbc:detail child.
                If Not .DescripcionMercaderia Is Nothing Then
                    If Not .DescripcionMercaderia.Count <= 0 Then
                        writer.WriteStartElement("cac:DescriptionMerchandise")
                        For Each item As String In .DescripcionMercaderia
                            p_WriteElementStringNulo(writer, item, "cbc:detail", "DescriptionMerchandise", "C")
                        Next
                        writer.WriteEndElement()
                    End If
                End If

                ' Volume, quantity, size, weights and money values are written only when positive.
                ' A zero or negative value omits the element.
                If .Volumen > 0 Then
                    If p_ValidaNuloVacio_Cadena(.VolumenUnidad) Then
                        ' With a unit, Volume carries the unit as a UnitCode attribute and the
                        ' value as content. The attribute has to be written before the value,
                        ' because an XmlTextWriter accepts attributes only before element content.
                        ' Without a unit, a plain element holding only the value is written.
                        writer.WriteStartElement("cac:Volume")
                        p_WriteAtributotString(writer, .VolumenUnidad, "UnitCode", "VolumenUnidad", "M")
                        p_WriteValues(writer, cls_funcFactura.f_transformar_decimales(.Volumen), "Volumen", "M")
                        writer.WriteEndElement()
                    Else
                        p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.Volumen), "cac:Volume", "Volumen", "C")
                    End If
                End If

                If .cantidad > 0 Then
                    If p_ValidaNuloVacio_Cadena(.CantidadUnidad) Then
                        ' Quantity follows the same layout as Volume: the unit attribute comes
                        ' first and the value second, and a plain element is used when there is no
                        ' unit.
                        writer.WriteStartElement("cbc:Quantity")
                        p_WriteAtributotString(writer, .CantidadUnidad, "UnitCode", "CantidadUnidad", "M")
                        p_WriteValues(writer, cls_funcFactura.f_transformar_decimales(.cantidad), "cantidad", "M")
                        writer.WriteEndElement()
                    Else
                        p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.cantidad), "cbc:Quantity", "cantidad", "C")
                    End If
                End If

                ' Coil and pallet counts are written only when above zero, and are passed as they
                ' stand.
                If .bobina > 0 Then
                    p_WriteElementString(writer, .bobina, "cbc:Coil", "bobina", "C")
                End If

                If .paleta > 0 Then
                    p_WriteElementString(writer, .paleta, "cbc:pallets", "paleta", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.CondicionCartaFianza) Then
                    p_WriteElementStringNulo(writer, .CondicionCartaFianza, "cbc:ConditionLetterGuarantee", "CondicionCartaFianza", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.NumeroCartaFianza) Then
                    p_WriteElementStringNulo(writer, .NumeroCartaFianza, "cbc:NumberLetterGuarantee", "NumeroCartaFianza", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.TipoEmbarque) Then
                    p_WriteElementStringNulo(writer, .TipoEmbarque, "cbc:BoardingType", "TipoEmbarque", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.IncotermDetalle) Then
                    p_WriteElementStringNulo(writer, .IncotermDetalle, "cbc:IncotermDetail", "IncotermDetalle", "C")
                End If

                If .TamanhoMercaderia > 0 Then
                    If p_ValidaNuloVacio_Cadena(.TamanhoMercaderiaUnidad) Then
                        ' The layout is the same as Volume. The no-unit branch below also passes
                        ' the size through f_transformar_decimales.
                        writer.WriteStartElement("cbc:merchandiseSize")
                        p_WriteAtributotString(writer, .TamanhoMercaderiaUnidad, "UnitCode", "TamanhoMercaderiaUnidad", "M")
                        p_WriteValues(writer, cls_funcFactura.f_transformar_decimales(.TamanhoMercaderia), "TamanhoMercaderia", "M")
                        writer.WriteEndElement()
                    Else
                        p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.TamanhoMercaderia), "cbc:merchandiseSize", "TamanhoMercaderia", "C")
                    End If
                End If

                If p_ValidaNuloVacio_Cadena(.PackingList) Then
                    p_WriteElementStringNulo(writer, .PackingList, "cbc:PackingList", "PackingList", "C")
                End If

                ' Comparing with "" is true for Nothing as well as for an empty string, so both
                ' skip the ExportingCarrier block.
                If Not .Carrier = "" Then
                    writer.WriteStartElement("cac:ExportingCarrier")
                    p_WriteElementString(writer, .Carrier, "cbc:Name", "Carrier", "C")
                    writer.WriteEndElement()
                End If

                If Not .NumeroBL = "" Then
                    writer.WriteStartElement("cac:TransportContract")
                    p_WriteElementString(writer, .NumeroBL, "cbc:ID", "NumeroBL", "C")
                    writer.WriteEndElement()
                End If

                ' Shipping dates in years before 2011, which include the default DateTime,
                ' suppress the whole EstimatedDeliveryPeriod block. Unlike the other dates here,
                ' this one is written with its time part.
                If Not .FechaEmbarque.Year < 2011 Then
                    writer.WriteStartElement("cac:EstimatedDeliveryPeriod")
                    p_WriteElementString(writer, .FechaEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartDate", "FechaEmbarque", "C")
                    writer.WriteEndElement()
                End If


                ' NetWT is written when either the unit or a positive weight is present. The
                ' UnitCode child is always written inside it, while Value appears only for a
                ' weight above zero.
                If p_ValidaNuloVacio_Cadena(.PesoNetoUnidad) OrElse .PesoNeto > 0 Then
                    writer.WriteStartElement("cac:NetWT")
                    p_WriteElementString(writer, .PesoNetoUnidad, "cbc:UnitCode", "NetWT - UnitCode", "C")
                    If .PesoNeto > 0 Then
                        p_WriteElementStringNulo(writer, cls_funcFactura.f_transformar_decimales(.PesoNeto), "cbc:Value", "NetWT - Value", "M")
                    End If
                    writer.WriteEndElement()
                End If

                ' GrossWT depends only on the unit. Once a unit is set, Value is written even when
                ' PesoBruto is zero. In VB, a Nothing string equals "", so a null unit also skips
                ' the block.
                If Not .PesoBrutoUnidad = "" Then
                    writer.WriteStartElement("cac:GrossWT")
                    p_WriteElementString(writer, .PesoBrutoUnidad, "cbc:UnitCode", "GrossWT - UnitCode", "M")
                    p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.PesoBruto), "cbc:Value", "GrossWT - Value", "M")
                    writer.WriteEndElement()
                End If

                If p_ValidaNuloVacio_Cadena(.GuiaMAWB) Then
                    p_WriteElementString(writer, .GuiaMAWB, "cbc:WaybillFather", "GuiaMAWB", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.GuiaHAWB) Then
                    p_WriteElementString(writer, .GuiaHAWB, "cbc:WaybillSon", "GuiaHAWB", "C")
                End If


                If p_ValidaNuloVacio_Cadena(.FacturaComercial) Then
                    p_WriteElementString(writer, .FacturaComercial, "cbc:InvoiceCommercial", "FacturaComercial", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Nave) Then
                    p_WriteElementString(writer, .Nave, "cbc:Ship", "Nave", "C")
                End If

                If .FOB > 0 Then
                    p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.FOB), "cbc:FOBValue", "FOB", "C")
                End If

                If .CIF > 0 Then
                    p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.CIF), "cbc:CIFValue", "CIF", "C")
                End If

                ' The cac:Shipment wrapper is opened only when at least one of its children will
                ' be written, so no empty Shipment element is produced. Any condition added below
                ' must also be added to this test. Or does not short-circuit, so every operand is
                ' evaluated.
                If .ManejoCarga > 0 Or .GastosDespacho > 0 Or .GastosDestino > 0 Or .Seguro > 0 Or .Flete > 0 Or p_ValidaNuloVacio_Cadena(.CodigoPuertoDesembarque) Or p_ValidaNuloVacio_Cadena(.CodigoPuertoEmbarque) Then
                    writer.WriteStartElement("cac:Shipment")

                    If .ManejoCarga > 0 Then
                        ' These three amounts are written as they stand, without
                        ' f_transformar_decimales, unlike Seguro and Flete below.
                        p_WriteElementString(writer, .ManejoCarga, "cbc:HandlingTotalAmount", "ManejoCarga", "C")
                    End If

                    If .GastosDespacho > 0 Then
                        p_WriteElementString(writer, .GastosDespacho, "cbc:OfficeExpenses", "GastosDespacho", "C")
                    End If

                    If .GastosDestino > 0 Then
                        p_WriteElementString(writer, .GastosDestino, "cbc:ExpensesDestination", "GastosDestino", "C")
                    End If

                    If .Seguro > 0 Then
                        p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.Seguro), "cbc:InsuranceValueAmount", "Seguro", "C")
                    End If

                    If .Flete > 0 Then
                        ' The freight amount is nested in its own cac:FreightAllowanceCharge
                        ' element inside Shipment.
                        writer.WriteStartElement("cac:FreightAllowanceCharge")
                        p_WriteElementString(writer, cls_funcFactura.f_transformar_decimales(.Flete), "cbc:Amount", "Flete", "C")
                        writer.WriteEndElement()
                    End If

                    ' This test uses = "" while the Shipment condition above uses
                    ' p_ValidaNuloVacio_Cadena. Keep the two consistent when either one changes.
                    If Not .CodigoPuertoDesembarque = "" Then
                        writer.WriteStartElement("cac:FirstArrivalPortLocation")
                        p_WriteElementString(writer, .CodigoPuertoDesembarque, "cbc:ID", "CodigoPuertoDesembarque", "C")
                        writer.WriteEndElement()
                    End If

                    If Not .CodigoPuertoEmbarque = "" Then
                        writer.WriteStartElement("cac:LastExitPortLocation")
                        p_WriteElementString(writer, .CodigoPuertoEmbarque, "cbc:ID", "CodigoPuertoEmbarque", "C")
                        writer.WriteEndElement()

                    End If

                    ' This closes cac:Shipment and must stay paired with the WriteStartElement
                    ' above it. Otherwise the later elements would nest inside Shipment.
                    writer.WriteEndElement()

                End If

                If p_ValidaNuloVacio_Cadena(.Operacion) Then
                    p_WriteElementString(writer, .Operacion, "cbc:Operation", "Operacion", "C")
                End If

                ' The element is omitted when the date part is the default DateTime (0001-01-01).
                ' Since the format has no time part, only the first comparison can match. The
                ' value is written with its time, as "yyyy-MM-dd HH:mm:ss".
                If Not .Partida.ToString("yyyy-MM-dd") = "0001-01-01" And Not .Partida.ToString("yyyy-MM-dd") = "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, .Partida.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartingDate", "Partida", "C")
                End If

                If Not .Llegada.ToString("yyyy-MM-dd") = "0001-01-01" And Not .Llegada.ToString("yyyy-MM-dd") = "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, .Llegada.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:ArrivalDate", "Llegada", "C")
                End If

                If .Eslora > 0 Then
                    p_WriteElementString(writer, .Eslora, "cbc:ShipLength", "Eslora", "C")
                End If

                If Not .InicioEmbarque.ToString("yyyy-MM-dd") = "0001-01-01" And Not .InicioEmbarque.ToString("yyyy-MM-dd") = "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, .InicioEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartBoardingShip", "InicioEmbarque", "C")
                End If

                If Not .TerminoDesembarqueNave.ToString("yyyy-MM-dd") = "0001-01-01" And Not .TerminoDesembarqueNave.ToString("yyyy-MM-dd") = "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, .TerminoDesembarqueNave.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EndLandingShip", "TerminoDesembarqueNave", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.ToneladaRegistroBruto) Then
                    p_WriteElementString(writer, .ToneladaRegistroBruto, "cbc:Trb", "ToneladaRegistroBruto", "C")
                End If

                If Not .EstimadoTiempoArribo.ToString("yyyy-MM-dd") = "0001-01-01" And Not .EstimadoTiempoArribo.ToString("yyyy-MM-dd") = "0001-01-01 00:00:00" Then
                    p_WriteElementString(writer, .EstimadoTiempoArribo.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EstimatedTimeArrival", "EstimadoTiempoArribo", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.CodigoViaje) Then
                    p_WriteElementString(writer, .CodigoViaje, "cbc:Travel", "CodigoViaje", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.BKNG) Then
                    p_WriteElementString(writer, .BKNG, "cbc:Booking", "BKNG", "C")
                End If

                If Not .Concepto Is Nothing Then
                    For inti As Integer = 0 To .Concepto.Count - 1
                        ' A concept is written only when both its text and a positive amount are
                        ' present. Entries that fail either test are skipped silently. And does
                        ' not short-circuit, so both sides are evaluated.
                        If p_ValidaNuloVacio_Cadena(.Concepto.Item(inti).Concepto) And (.Concepto.Item(inti).Monto > 0) Then
                            writer.WriteStartElement("cac:Concept")
                            p_WriteElementString(writer, .Concepto.Item(inti).Concepto, "cbc:Concept", "comercioExterior.Concepto", "C")
                            p_WriteElementString(writer, .Concepto.Item(inti).Monto, "cbc:Amount", "comercioExterior.Monto", "C")
                            writer.WriteEndElement()
                        End If
                    Next
                End If

                If p_ValidaNuloVacio_Cadena(.NumeroOrdenAduana) Then
                    p_WriteElementString(writer, .NumeroOrdenAduana, "cbc:AduanaOrdenNumber", "NumeroOrdenAduana", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.MawbMbl) Then
                    p_WriteElementString(writer, .MawbMbl, "cbc:MawbMbl", "MawbMbl", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.HawbHbl) Then
                    p_WriteElementString(writer, .HawbHbl, "cbc:HawbHbl", "HawbHbl", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.LineaAerolinea) Then
                    p_WriteElementString(writer, .LineaAerolinea, "cbc:LineOrAirline", "LineaAerolinea", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.NumeroBooking) Then
                    p_WriteElementString(writer, .NumeroBooking, "cbc:BookingNumber", "NumeroBooking", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Contenedor) Then
                    p_WriteElementString(writer, .Contenedor, "cbc:Container", "Contenedor", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.ValorReferencial) Then
                    p_WriteElementString(writer, .ValorReferencial, "cbc:ReferenceValue", "ValorReferencial", "C")
                End If

                If Not .FechaServicio.ToString("yyyy-MM-dd") = "0001-01-01" Then
                    p_WriteElementString(writer, .FechaServicio.ToString("yyyy-MM-dd"), "cbc:DateService", "FechaServicio", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.DUA) Then
                    p_WriteElementString(writer, .DUA, "cbc:DUA", "DUA", "C")
                End If

                If p_ValidaNuloVacio_Cadena(.Bultos) Then
                    p_WriteElementString(writer, .Bultos, "cbc:Package", "Bultos", "C")
                End If
                If p_ValidaNuloVacio_Cadena(.Regimen) Then
                    p_WriteElementString(writer, .Regimen, "cbc:Regimen", "Regimen", "C")
                End If

            End With


        Catch ex As Exception
            ' Only the message of the caught exception is carried into the new one, in the form
            ' "|Proc;p_Genera_DatosComercioExteriorCabecera_UBLExtensions Motivo;<message>". The
            ' original exception is not attached as inner, so its type and stack trace are lost
            ' here.
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

End Class

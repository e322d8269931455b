' Writes the foreign-trade block of a document as XML, taking the first ComercioExterior entry of
' an ENComprobante and emitting its fields onto an XmlTextWriter the caller supplies. The method
' opens no element of its own: its output lands inside whatever element the caller has open. It
' skips fields that are null, blank, zero or left at the DateTime default. Some fields are grouped
' into container elements such as cac:Shipment or cac:NetWT. Numeric amounts pass through
' ProcesaFactura.f_transformar_decimales before writing. Any failure is rethrown as a new
' Exception whose message names this procedure.
Imports Libreria.ClnFirmadoXMLv2
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.pkcs
Imports System.Security.Cryptography.X509Certificates
Partial Public Class GeneraBXML

#Region "Comercio Exterior"

    ''' <summary>
    ''' The caller must already have an element open on writer, because every element here becomes
    ''' its child. Elements appear in the order of the statements below, so moving a block also
    ''' moves its element in the output. The writer is passed ByRef but is never reassigned here.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorCabecera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' The catch block puts this shared field into its error text. Setting it first makes a
        ' failure below report this procedure, not the one that last set the field.
        _strGrupo = "p_Genera_DatosComercioExteriorCabecera_UBLExtensions"

        Try
            ' A single ProcesaFactura instance formats every decimal value this method writes,
            ' including Volumen, cantidad, PesoNeto, FOB, Seguro and Flete.
            Dim objProcFact As New ProcesaFactura

            ' OrElse short-circuits, so Count is never read on a Nothing list. A null or empty
            ' list writes nothing and returns without error.
            If comprobante.ComercioExterior Is Nothing OrElse comprobante.ComercioExterior.Count = 0 Then
                Exit Sub
            End If

            ' Only the first entry is written. Any further ComercioExterior entries in the list
            ' are ignored.
            Dim ce As ENComercioExterior = comprobante.ComercioExterior.Item(0)

            ' Inside this block, calls that start with a dot go straight to the writer. Calls to
            ' ModUtil receive the writer as an argument instead.
            With writer

                ' Reference, Marks and ComexIndicator have no guard. What happens with a null or
                ' empty value depends entirely on p_WriteElementString.
                ModUtil.p_WriteElementString(writer, ce.ReferenciaExportacion, "cbc:Reference", "ReferenciaExportacion", "C")

                ModUtil.p_WriteElementString(writer, ce.Marcas, "cbc:Marks", "Marcas", "C")

                ModUtil.p_WriteElementString(writer, ce.Indicador, "cbc:ComexIndicator", "Indicador", "C")

                ' These guards test only for Nothing. An empty string still reaches the helper,
                ' unlike the later fields, which are filtered by p_ValidaNuloVacio_Cadena.
                If (ce.Embarcacion IsNot Nothing) Then
                    ModUtil.p_WriteElementString(writer, ce.Embarcacion, "cbc:Vessel", "Embarcacion", "C")
                End If

                If (ce.PuertoEmbarque IsNot Nothing) Then
                    ModUtil.p_WriteElementString(writer, ce.PuertoEmbarque, "cbc:PortLoading", "PuertoEmbarque", "C")
                End If

                If (ce.PuertoDesembarque IsNot Nothing) Then
                    ModUtil.p_WriteElementString(writer, ce.PuertoDesembarque, "cbc:Portlanding", "PuertoDesembarque", "C")
                End If

                ' The insurer text is written as CDATA inside cbc:Insurer, so characters such as &
                ' or < appear as written rather than escaped.
                If (p_ValidaNuloVacio_Cadena(ce.Asegurador)) Then
                    .WriteStartElement("cbc:Insurer")
                    ModUtil.p_WriteCData(writer, ce.Asegurador, "Asegurador", "C")
                    .WriteEndElement()
                End If
                If (ce.CondicionVenta IsNot Nothing) Then
                    ModUtil.p_WriteElementString(writer, ce.CondicionVenta, "cbc:ConditionSale", "CondicionVenta", "C")
                End If

                If (ce.BancoIntermediador IsNot Nothing) Then
                    ModUtil.p_WriteElementString(writer, ce.BancoIntermediador, "cbc:IntermediaryBank", "BancoIntermediador", "C")
                End If

                If (ce.Incoterm IsNot Nothing) Then
                    ModUtil.p_WriteElementString(writer, ce.Incoterm, "cbc:Incoterm", "Incoterm", "C")
                End If

                If (ce.Operador IsNot Nothing) Then
                    ModUtil.p_WriteElementString(writer, ce.Operador, "cbc:Operator", "Operador", "C")
                End If

                If (ce.Proforma IsNot Nothing) Then
                    ' The proforma value is written under the element name cbc:Order. The label
                    ' argument "Nro_Proforma" differs from both the property name and the element
                    ' name.
                    ModUtil.p_WriteElementString(writer, ce.Proforma, "cbc:Order", "Nro_Proforma", "C")
                End If

                ' A DateTime that was never set holds 0001-01-01, so comparing the formatted date
                ' skips unset values. Only the date part is written, and any time of day is
                ' dropped.
                If (ce.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01") Then
                    ModUtil.p_WriteElementString(writer, ce.Fecha.ToString("yyyy-MM-dd"), "cbc:Date", "Fecha", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.AgenciaAduana)) Then
                    ModUtil.p_WriteElementString(writer, ce.AgenciaAduana, "cbc:CustomerBroker", "AgenciaAduana", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.RepresentanteAgente)) Then
                    ModUtil.p_WriteElementString(writer, ce.RepresentanteAgente, "cbc:RepresentativeAgent", "RepresentanteAgente", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Linea)) Then
                    ModUtil.p_WriteElementString(writer, ce.Linea, "cbc:Line", "Linea", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Viaje)) Then
                    ModUtil.p_WriteElementString(writer, ce.Viaje, "cbc:Trip", "Viaje", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Aerolinea)) Then
                    ModUtil.p_WriteElementString(writer, ce.Aerolinea, "cbc:AirLine", "Aerolinea", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Lote)) Then
                    ModUtil.p_WriteElementString(writer, ce.Lote, "cbc:Lot", "Lote", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.CodigoGuia)) Then
                    ModUtil.p_WriteElementString(writer, ce.CodigoGuia, "cbc:GuideCode", "CodigoGuia", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Poliza)) Then
                    ModUtil.p_WriteElementString(writer, ce.Poliza, "cbc:Policy", "Poliza", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Sunad)) Then
                    ModUtil.p_WriteElementString(writer, ce.Sunad, "cbc:Sunad", "Sunad", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Dias)) Then
                    ModUtil.p_WriteElementString(writer, ce.Dias, "cbc:Day", "Dias", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.TipoCarga)) Then
                    ModUtil.p_WriteElementString(writer, ce.TipoCarga, "cbc:TypeFreight", "TipoCarga", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.NumeroConfirmacion)) Then
                    ModUtil.p_WriteElementString(writer, ce.NumeroConfirmacion, "cbc:ConfirmationNumber", "NumeroConfirmacion", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.AgAduana)) Then
                    ModUtil.p_WriteElementString(writer, ce.AgAduana, "cbc:Aduana", "AgAduana", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Manifiesto)) Then
                    ModUtil.p_WriteElementString(writer, ce.Manifiesto, "cbc:Manifest", "Manifiesto", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.IncotermBase)) Then
                    ' IncotermBase, and the letter-of-guarantee, boarding-type, incoterm-detail
                    ' and packing-list fields further down, go through p_WriteElementStringNulo
                    ' rather than ModUtil.p_WriteElementString.
                    p_WriteElementStringNulo(writer, ce.IncotermBase, "cbc:BasedIncoterm", "IncotermBase", "C")
                End If
                If (ce.FechaExportacion.ToString("yyyy-MM-dd") <> "0001-01-01") Then
                    ModUtil.p_WriteElementString(writer, ce.FechaExportacion.ToString("yyyy-MM-dd"), "cbc:ExportDate", "fechaExportacion", "C")
                End If

                ' Each description string becomes its own cbc:detail inside one
                ' cac:DescriptionMerchandise wrapper. A null or empty list omits the wrapper, so
                ' no empty container is written.
                If (ce.DescripcionMercaderia IsNot Nothing AndAlso ce.DescripcionMercaderia.Count > 0) Then
                    .WriteStartElement("cac:DescriptionMerchandise")
                    For Each detalle As String In ce.DescripcionMercaderia
                        ModUtil.p_WriteElementStringNulo(writer, detalle, "cbc:detail", "DescriptionMerchandise", "C")
                    Next
                    .WriteEndElement()
                End If

                ' A volume of zero or less is omitted. With a unit, the element gets a UnitCode
                ' attribute followed by the formatted value as text. The attribute has to come
                ' before the text, because XmlWriter cannot add attributes once content has
                ' started. Without a unit, a plain cac:Volume element holds the value.
                If (ce.Volumen > 0) Then
                    If (p_ValidaNuloVacio_Cadena(ce.VolumenUnidad)) Then
                        .WriteStartElement("cac:Volume")
                        ModUtil.p_WriteAtributotString(writer, ce.VolumenUnidad, "UnitCode", "VolumenUnidad", "M")
                        ModUtil.p_WriteValues(writer, objProcFact.f_transformar_decimales(ce.Volumen), "Volumen", "M")
                        .WriteEndElement()
                    Else
                        ModUtil.p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.Volumen), "cac:Volume", "Volumen", "C")
                    End If
                End If

                ' Follows the same pattern as Volume. A positive cantidad with CantidadUnidad set
                ' gives cbc:Quantity with a UnitCode attribute, and without a unit it gives a
                ' plain element. A cantidad of 0 writes nothing.
                If (ce.cantidad > 0) Then
                    If (p_ValidaNuloVacio_Cadena(ce.CantidadUnidad)) Then
                        .WriteStartElement("cbc:Quantity")
                        ModUtil.p_WriteAtributotString(writer, ce.CantidadUnidad, "UnitCode", "CantidadUnidad", "M")
                        ModUtil.p_WriteValues(writer, objProcFact.f_transformar_decimales(ce.cantidad), "cantidad", "M")
                        .WriteEndElement()
                    Else
                        ModUtil.p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.cantidad), "cbc:Quantity", "cantidad", "C")
                    End If
                End If

                If (ce.bobina > 0) Then
                    ' bobina and paleta are passed without f_transformar_decimales, so they reach
                    ' the helper in their raw form.
                    ModUtil.p_WriteElementString(writer, ce.bobina, "cbc:Coil", "bobina", "C")
                End If

                If (ce.paleta > 0) Then
                    ModUtil.p_WriteElementString(writer, ce.paleta, "cbc:pallets", "paleta", "C")
                End If

                If (p_ValidaNuloVacio_Cadena(ce.CondicionCartaFianza)) Then
                    p_WriteElementStringNulo(writer, ce.CondicionCartaFianza, "cbc:ConditionLetterGuarantee", "CondicionCartaFianza", "C")
                End If

                If (p_ValidaNuloVacio_Cadena(ce.NumeroCartaFianza)) Then
                    p_WriteElementStringNulo(writer, ce.NumeroCartaFianza, "cbc:NumberLetterGuarantee", "NumeroCartaFianza", "C")
                End If

                If (p_ValidaNuloVacio_Cadena(ce.TipoEmbarque)) Then
                    p_WriteElementStringNulo(writer, ce.TipoEmbarque, "cbc:BoardingType", "TipoEmbarque", "C")
                End If

                If (p_ValidaNuloVacio_Cadena(ce.IncotermDetalle)) Then
                    p_WriteElementStringNulo(writer, ce.IncotermDetalle, "cbc:IncotermDetail", "IncotermDetalle", "C")
                End If

                ' Goods size uses the same unit-attribute-or-plain-element choice as Volume and
                ' Quantity, under cbc:merchandiseSize.
                If (ce.TamanhoMercaderia > 0) Then
                    If (p_ValidaNuloVacio_Cadena(ce.TamanhoMercaderiaUnidad)) Then
                        .WriteStartElement("cbc:merchandiseSize")
                        ModUtil.p_WriteAtributotString(writer, ce.TamanhoMercaderiaUnidad, "UnitCode", "TamanhoMercaderiaUnidad", "M")
                        ModUtil.p_WriteValues(writer, objProcFact.f_transformar_decimales(ce.TamanhoMercaderia), "TamanhoMercaderia", "M")
                        .WriteEndElement()
                    Else
                        ModUtil.p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.TamanhoMercaderia), "cbc:merchandiseSize", "TamanhoMercaderia", "C")
                    End If
                End If

                If (p_ValidaNuloVacio_Cadena(ce.PackingList)) Then
                    p_WriteElementStringNulo(writer, ce.PackingList, "cbc:PackingList", "PackingList", "C")
                End If

                ' In VB, comparing Nothing with "" counts as equal, so a null Carrier is skipped
                ' here in the same way as an empty one. The same holds for NumeroBL below.
                If (ce.Carrier <> "") Then
                    .WriteStartElement("cac:ExportingCarrier")
                    ModUtil.p_WriteElementString(writer, ce.Carrier, "cbc:Name", "Carrier", "C")
                    .WriteEndElement()
                End If
                If (ce.NumeroBL <> "") Then
                    .WriteStartElement("cac:TransportContract")
                    ModUtil.p_WriteElementString(writer, ce.NumeroBL, "cbc:ID", "NumeroBL", "C")
                    .WriteEndElement()
                End If

                ' Any boarding date with a year before 2011 counts as unset, which includes the
                ' 0001 default. A date that passes is written with its time of day in yyyy-MM-dd
                ' HH:mm:ss form.
                If (Not ce.FechaEmbarque.Year < 2011) Then
                    .WriteStartElement("cac:EstimatedDeliveryPeriod")
                    ModUtil.p_WriteElementString(writer, ce.FechaEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartDate", "FechaEmbarque", "C")
                    .WriteEndElement()
                End If

                ' NetWT opens when either the unit or the weight is present, and its UnitCode
                ' child is always written. For example, a unit with PesoNeto 0 gives NetWT
                ' containing only UnitCode, while a weight of 5 with no unit gives NetWT with the
                ' unit value passed as is and a Value child.
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.PesoNetoUnidad) OrElse ce.PesoNeto > 0) Then
                    .WriteStartElement("cac:NetWT")
                    ModUtil.p_WriteElementString(writer, ce.PesoNetoUnidad, "cbc:UnitCode", "NetWT - UnitCode", "C")
                    If (ce.PesoNeto > 0) Then
                        p_WriteElementStringNulo(writer, objProcFact.f_transformar_decimales(ce.PesoNeto), "cbc:Value", "NetWT - Value", "M")
                    End If
                    .WriteEndElement()
                End If
                ' GrossWT depends only on its unit being non-empty. Value is then written even
                ' when PesoBruto is 0, as the formatted zero.
                If (ce.PesoBrutoUnidad <> "") Then
                    .WriteStartElement("cac:GrossWT")
                    ModUtil.p_WriteElementString(writer, ce.PesoBrutoUnidad, "cbc:UnitCode", "GrossWT - UnitCode", "M")
                    ModUtil.p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.PesoBruto), "cbc:Value", "GrossWT - Value", "M")
                    .WriteEndElement()
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.GuiaMAWB)) Then
                    ModUtil.p_WriteElementString(writer, ce.GuiaMAWB, "cbc:WaybillFather", "GuiaMAWB", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.GuiaHAWB)) Then
                    ModUtil.p_WriteElementString(writer, ce.GuiaHAWB, "cbc:WaybillSon", "GuiaHAWB", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.FacturaComercial)) Then
                    ModUtil.p_WriteElementString(writer, ce.FacturaComercial, "cbc:InvoiceCommercial", "FacturaComercial", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Nave)) Then
                    ModUtil.p_WriteElementString(writer, ce.Nave, "cbc:Ship", "Nave", "C")
                End If

                ' FOB and CIF are each written only when positive, through the
                ' p_WriteElementString that is called without the ModUtil qualifier.
                If (ce.FOB > 0) Then
                    p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.FOB), "cbc:FOBValue", "FOB", "C")
                End If
                If (ce.CIF > 0) Then
                    p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.CIF), "cbc:CIFValue", "CIF", "C")
                End If
                ' cac:Shipment opens when at least one of its children will be considered. The VB
                ' Or operator does not short-circuit, so every clause of the condition is
                ' evaluated.
                If (ce.ManejoCarga > 0 Or ce.GastosDespacho > 0 Or ce.GastosDestino > 0 Or ce.Seguro > 0 Or ce.Flete > 0 Or
                    ModUtil.p_ValidaNuloVacio_Cadena(ce.CodigoPuertoDesembarque) Or ModUtil.p_ValidaNuloVacio_Cadena(ce.CodigoPuertoEmbarque)) Then
                    .WriteStartElement("cac:Shipment")
                    If (ce.ManejoCarga > 0) Then
                        ' ManejoCarga, GastosDespacho and GastosDestino are passed unformatted,
                        ' while Seguro and Flete go through f_transformar_decimales.
                        p_WriteElementString(writer, ce.ManejoCarga, "cbc:HandlingTotalAmount", "ManejoCarga", "C")
                    End If
                    If (ce.GastosDespacho > 0) Then
                        p_WriteElementString(writer, ce.GastosDespacho, "cbc:OfficeExpenses", "GastosDespacho", "C")
                    End If
                    If (ce.GastosDestino > 0) Then
                        p_WriteElementString(writer, ce.GastosDestino, "cbc:ExpensesDestination", "GastosDestino", "C")
                    End If
                    If (ce.Seguro > 0) Then
                        p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.Seguro), "cbc:InsuranceValueAmount", "Seguro", "C")
                    End If
                    If (ce.Flete > 0) Then
                        ' Freight is nested one level deeper than the other amounts, as an Amount
                        ' inside cac:FreightAllowanceCharge.
                        .WriteStartElement("cac:FreightAllowanceCharge")
                        p_WriteElementString(writer, objProcFact.f_transformar_decimales(ce.Flete), "cbc:Amount", "Flete", "C")
                        .WriteEndElement()
                    End If
                    ' Each port code becomes the ID of its own location element. The arrival port
                    ' is written before the exit port.
                    If (ce.CodigoPuertoDesembarque <> "") Then
                        .WriteStartElement("cac:FirstArrivalPortLocation")
                        ModUtil.p_WriteElementString(writer, ce.CodigoPuertoDesembarque, "cbc:ID", "CodigoPuertoDesembarque", "C")
                        .WriteEndElement()
                    End If
                    If (ce.CodigoPuertoEmbarque <> "") Then
                        .WriteStartElement("cac:LastExitPortLocation")
                        ModUtil.p_WriteElementString(writer, ce.CodigoPuertoEmbarque, "cbc:ID", "CodigoPuertoEmbarque", "C")
                        .WriteEndElement()
                    End If
                    ' Closes cac:Shipment. It must stay paired with the WriteStartElement above,
                    ' or every later element would nest inside Shipment.
                    .WriteEndElement()
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Operacion)) Then
                    ModUtil.p_WriteElementString(writer, ce.Operacion, "cbc:Operation", "Operacion", "C")
                End If
                ' The date part decides: the 0001-01-01 default is skipped, and any other value is
                ' written with its time of day as yyyy-MM-dd HH:mm:ss. The same test guards
                ' Llegada, InicioEmbarque, TerminoDesembarqueNave and EstimadoTiempoArribo.
                If (ce.Partida.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.Partida.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00") Then
                    ModUtil.p_WriteElementString(writer, ce.Partida.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartingDate", "Partida", "C")
                End If

                If (ce.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.Llegada.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00") Then
                    ModUtil.p_WriteElementString(writer, ce.Llegada.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:ArrivalDate", "Llegada", "C")
                End If
                If (ce.Eslora > 0) Then
                    ' Eslora is written only when positive and is passed without decimal
                    ' formatting.
                    ModUtil.p_WriteElementString(writer, ce.Eslora, "cbc:ShipLength", "Eslora", "C")
                End If
                If (ce.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.InicioEmbarque.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00") Then
                    ModUtil.p_WriteElementString(writer, ce.InicioEmbarque.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:StartBoardingShip", "InicioEmbarque", "C")
                End If
                If (ce.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.TerminoDesembarqueNave.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00") Then
                    ModUtil.p_WriteElementString(writer, ce.TerminoDesembarqueNave.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EndLandingShip", "TerminoDesembarqueNave", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.ToneladaRegistroBruto)) Then
                    ModUtil.p_WriteElementString(writer, ce.ToneladaRegistroBruto, "cbc:Trb", "ToneladaRegistroBruto", "C")
                End If
                If (ce.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01" And ce.EstimadoTiempoArribo.ToString("yyyy-MM-dd") <> "0001-01-01 00:00:00") Then
                    ModUtil.p_WriteElementString(writer, ce.EstimadoTiempoArribo.ToString("yyyy-MM-dd HH:mm:ss"), "cbc:EstimatedTimeArrival", "EstimadoTiempoArribo", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.CodigoViaje)) Then
                    ModUtil.p_WriteElementString(writer, ce.CodigoViaje, "cbc:Travel", "CodigoViaje", "C")
                End If

                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.BKNG)) Then
                    ModUtil.p_WriteElementString(writer, ce.BKNG, "cbc:Booking", "BKNG", "C")
                End If

                ' Each concept needs both non-blank text and a positive amount, and each one that
                ' qualifies gets its own cac:Concept. For example, an entry with text and amount 0
                ' is dropped, while one with text and amount 12.5 is written, the amount passed
                ' without formatting.
                If (ce.Concepto IsNot Nothing) Then
                    For i As Integer = 0 To ce.Concepto.Count - 1
                        If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Concepto.Item(i).Concepto) And ce.Concepto.Item(i).Monto > 0) Then
                            .WriteStartElement("cac:Concept")
                            ModUtil.p_WriteElementString(writer, ce.Concepto.Item(i).Concepto, "cbc:Concept", "comercioExterior.Concepto", "C")
                            ModUtil.p_WriteElementString(writer, ce.Concepto.Item(i).Monto, "cbc:Amount", "comercioExterior.Monto", "C")
                            .WriteEndElement()
                        End If
                    Next
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.NumeroOrdenAduana)) Then
                    ModUtil.p_WriteElementString(writer, ce.NumeroOrdenAduana, "cbc:AduanaOrdenNumber", "NumeroOrdenAduana", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.MawbMbl)) Then
                    ModUtil.p_WriteElementString(writer, ce.MawbMbl, "cbc:MawbMbl", "MawbMbl", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.HawbHbl)) Then
                    ModUtil.p_WriteElementString(writer, ce.HawbHbl, "cbc:HawbHbl", "HawbHbl", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.LineaAerolinea)) Then
                    ModUtil.p_WriteElementString(writer, ce.LineaAerolinea, "cbc:LineOrAirline", "LineaAerolinea", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.NumeroBooking)) Then
                    ModUtil.p_WriteElementString(writer, ce.NumeroBooking, "cbc:BookingNumber", "NumeroBooking", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Contenedor)) Then
                    ModUtil.p_WriteElementString(writer, ce.Contenedor, "cbc:Container", "Contenedor", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.ValorReferencial)) Then
                    ModUtil.p_WriteElementString(writer, ce.ValorReferencial, "cbc:ReferenceValue", "ValorReferencial", "C")
                End If
                ' The service date follows the same default-date test as Fecha, and only its date
                ' part is written.
                If (ce.FechaServicio.ToString("yyyy-MM-dd") <> "0001-01-01") Then
                    ModUtil.p_WriteElementString(writer, ce.FechaServicio.ToString("yyyy-MM-dd"), "cbc:DateService", "FechaServicio", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.DUA)) Then
                    ModUtil.p_WriteElementString(writer, ce.DUA, "cbc:DUA", "DUA", "C")
                End If
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Bultos)) Then
                    ModUtil.p_WriteElementString(writer, ce.Bultos, "cbc:Package", "Bultos", "C")
                End If
                ' Regimen is the last element written, so it closes the foreign-trade block before
                ' control returns to the caller.
                If (ModUtil.p_ValidaNuloVacio_Cadena(ce.Regimen)) Then
                    ModUtil.p_WriteElementString(writer, ce.Regimen, "cbc:Regimen", "Regimen", "C")
                End If
            End With

        Catch ex As Exception
            ' The original message is embedded as "|Proc;" plus the procedure name plus " Motivo;"
            ' plus the message. Elements already written before the failure stay in the writer's
            ' output, and any elements this method opened stay unclosed.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

End Class

' Writes sections of a debit note's XML through a shared XmlTextWriter, using the class's p_Write*
' helpers to emit values and its p_ValidaNuloVacio checks to decide what is written.
' p_Genera_DatosComprobante writes the header fields. p_Genera_DatosComprobante_MontosAdicionales
' writes one sac:AdditionalMonetaryTotal per extra amount. p_Genera_DatosComprobante_Detraccion
' writes detraction totals, then sac:AdditionalProperty entries for detraction, supplier and
' trading data. On a normal run each method closes every element it opens, so the writer stays
' inside the element its caller opened. Each method first stores its own name in _strGrupo and
' rethrows any failure as a new Exception carrying that name.
Imports System.Xml

Partial Public Class GeneraNDXML

#Region "XML NOTA DE DEBITO"

#Region "Niveles"

    ''' <summary>
    ''' Handles each ENDetraccion in list order. For each one it writes at most one
    ''' sac:AdditionalMonetaryTotal, then one sac:AdditionalProperty per goods/service code, account
    ''' number, hydrobiological record and transport field. After the loop it writes supplier and
    ''' trading properties from comprobante. Those last two blocks run even when detracciones is
    ''' Nothing or empty, so comprobante must not be Nothing. It supplies the currency for every
    ''' amount.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As XmlTextWriter, _
                                                     ByVal detracciones As List(Of ENDetraccion), _
                                                     ByVal comprobante As ENComprobante)
        ' Set before any writing so the message built in the Catch names this method.
        _strGrupo = "p_Genera_DatosComprobante_Detraccion"
        Try
            If detracciones IsNot Nothing Then
                If detracciones.Count > 0 Then
                    For Each iDetraccion As ENDetraccion In detracciones
                        With writer
                            Dim bDetraccion As Boolean = True
                            ' The total is skipped only when all three lists are Nothing. Lists
                            ' that exist but hold no accepted entry are caught later by the count
                            ' test before sac:AdditionalMonetaryTotal.
                            If iDetraccion.Monto Is Nothing And iDetraccion.Porcentaje Is Nothing And iDetraccion.ValorReferencial Is Nothing Then
                                bDetraccion = False
                            End If
                            If bDetraccion = True Then
                                Dim lMonto As New List(Of ENMonto)
                                If iDetraccion.Monto IsNot Nothing Then
                                    ' The filtered lists decide whether the total below is opened
                                    ' and supply its entries. An entry passes when p_ValidaNuloVacio accepts its
                                    ' code and its value is above zero.
                                    lMonto = iDetraccion.Monto.Where(Function(eMonto As ENMonto) p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0).ToList
                                End If

                                Dim lPorcentaje As New List(Of ENPorcentaje)
                                If iDetraccion.Porcentaje IsNot Nothing Then
                                    lPorcentaje = iDetraccion.Porcentaje.Where(Function(ePor As ENPorcentaje) p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0).ToList
                                End If

                                Dim lValorRef As New List(Of ENValorReferencial)
                                If iDetraccion.ValorReferencial IsNot Nothing Then
                                    lValorRef = iDetraccion.ValorReferencial.Where(Function(eValor As ENValorReferencial) p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0).ToList
                                End If

                                ' Opens the total only if at least one list kept an entry. This
                                ' stops an empty sac:AdditionalMonetaryTotal from being written.
                                If lMonto.Count > 0 Or lPorcentaje.Count > 0 Or lValorRef.Count > 0 Then

                                    Dim bMonto As Boolean = False ' para saber si ya ingresó el monto como elemento - en la primera vuelta

                                    ' Inside this element the order is fixed: one cbc:ID, then
                                    ' sac:ReferenceAmount, cbc:PayableAmount and cbc:Percent, each
                                    ' only if its list has an entry.
                                    .WriteStartElement("sac:AdditionalMonetaryTotal")
                                    If iDetraccion.ValorReferencial IsNot Nothing Then
                                        If lValorRef.Count >= 1 Then
                                            ' Only the first accepted item of each list is written;
                                            ' further items are ignored.
                                            Dim eSubTotalValorReferencial As ENValorReferencial = lValorRef.Item(0)
                                            'codigo de monto de detraccion
                                            If bMonto = False Then
                                                ' bMonto makes sure cbc:ID is written exactly once.
                                                ' It takes its code from the first non-empty list in
                                                ' the order referential value, amount, percentage.
                                                ' For example, with no accepted referential value
                                                ' but an accepted amount, the ID comes from the
                                                ' amount entry.
                                                p_WriteElementString(writer, eSubTotalValorReferencial.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                                bMonto = True
                                            End If
                                            .WriteStartElement("sac:ReferenceAmount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            ' Amounts are rounded to two places and printed with
                                            ' at least one integer digit and two decimals. So 7
                                            ' becomes "7.00" and 1234.567 becomes "1234.57".
                                            ' Math.Round without a MidpointRounding argument
                                            ' rounds halves to even, so 0.125 becomes "0.12".
                                            p_WriteValues(writer, Math.Round(eSubTotalValorReferencial.Valor, 2).ToString("#0.00"), "ValorReferenciaDetraccion", "M")
                                            .WriteEndElement()
                                        End If
                                    End If
                                    If iDetraccion.Monto IsNot Nothing Then
                                        If lMonto.Count >= 1 Then
                                            Dim eSubTotalMonto As ENMonto = lMonto.Item(0)
                                            If bMonto = False Then
                                                p_WriteElementString(writer, eSubTotalMonto.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                                bMonto = True
                                            End If
                                            ' The currencyID attribute has to be written right
                                            ' after the start element and before any content.
                                            ' Otherwise the writer could no longer add it to this
                                            ' element.
                                            .WriteStartElement("cbc:PayableAmount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            p_WriteValues(writer, Math.Round(eSubTotalMonto.Valor, 2).ToString("#0.00"), "ValorMontoDetraccion", "M")
                                            .WriteEndElement()

                                            bMonto = True
                                        End If
                                    End If
                                    If iDetraccion.Porcentaje IsNot Nothing Then
                                        If lPorcentaje.Count >= 1 Then
                                            Dim eSubTotalPorcentaje As ENPorcentaje = lPorcentaje.Item(0)
                                            If bMonto = False Then
                                                p_WriteElementString(writer, eSubTotalPorcentaje.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                                bMonto = True
                                            End If
                                            ' Unlike the amounts, the percentage has no format
                                            ' string. So 12.5 is written as "12.5" and 10 as "10",
                                            ' not with two fixed decimals.
                                            p_WriteElementString(writer, Math.Round(eSubTotalPorcentaje.Valor, 2).ToString, "cbc:Percent", "ValorPorcentajeDetraccion", "M")
                                        End If
                                    End If
                                    ' Closes sac:AdditionalMonetaryTotal. The property blocks
                                    ' below are written as its siblings, not inside it.
                                    .WriteEndElement()
                                End If
                            End If

                            ' The property blocks run whether or not a total was written, so a
                            ' detraction with only properties still adds them.
                            If iDetraccion.BienesServicios IsNot Nothing Then
                                If iDetraccion.BienesServicios.Count >= 1 Then
                                    For Each iBienesServicios As ENBienesServicios In iDetraccion.BienesServicios
                                        'bienes y servicios
                                        .WriteStartElement("sac:AdditionalProperty")
                                        ' Each entry becomes an ID/Value pair inside its own
                                        ' sac:AdditionalProperty. Entries are not filtered here,
                                        ' unlike the amounts above, so every item in the list is
                                        ' written.
                                        p_WriteElementString(writer, iBienesServicios.Codigo, "cbc:ID", "CodigoBienesServiciosDetraccion", "M")
                                        p_WriteElementString(writer, iBienesServicios.Valor, "cbc:Value", "ValorBienesServiciosDetraccion", "M")
                                        .WriteEndElement()
                                    Next
                                End If
                            End If

                            ' Account numbers use the same ID/Value pattern, one property per
                            ' entry, with no filtering.
                            If iDetraccion.NumeroCuenta IsNot Nothing Then
                                If iDetraccion.NumeroCuenta.Count >= 1 Then
                                    For Each iNumeroCuenta As ENNumeroCuenta In iDetraccion.NumeroCuenta
                                        .WriteStartElement("sac:AdditionalProperty")
                                        p_WriteElementString(writer, iNumeroCuenta.Codigo, "cbc:ID", "CodigoNumeroCuentaDetraccion", "M")
                                        p_WriteElementString(writer, iNumeroCuenta.Valor, "cbc:Value", "ValorNumeroCuentaDetraccion", "M")
                                        .WriteEndElement()
                                    Next
                                End If
                            End If

                            If iDetraccion.RecursosHidrobiologicos IsNot Nothing Then
                                If iDetraccion.RecursosHidrobiologicos.Count >= 1 Then
                                    ' Each hydrobiological record writes its names, then
                                    ' descriptions, then unloading places, then unloading dates.
                                    ' Each sub-list adds one property per entry and is skipped
                                    ' when it is Nothing or empty.
                                    For Each iRHidro As ENRecursosHidrobiologicos In iDetraccion.RecursosHidrobiologicos
                                        If iRHidro.RecursosHidrobiologicos_Nombre IsNot Nothing Then
                                            If iRHidro.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                                For Each iRHidroNombre As ENRecursosHidrobiologicos_Nombre In iRHidro.RecursosHidrobiologicos_Nombre
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    p_WriteElementString(writer, iRHidroNombre.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                                                    p_WriteElementString(writer, iRHidroNombre.Nombre, "cbc:Value", "NombreRecursosHidrobiologicos_Nombre", "M")
                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If

                                        If iRHidro.RecursosHidrobiologicos_Descripcion IsNot Nothing Then
                                            If iRHidro.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                                For Each iRHidroDescripcion As ENRecursosHidrobiologicos_Descripcion In iRHidro.RecursosHidrobiologicos_Descripcion
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    p_WriteElementString(writer, iRHidroDescripcion.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Descripcion", "M")
                                                    p_WriteElementString(writer, iRHidroDescripcion.Descripcion, "cbc:Value", "DescripcionRecursosHidrobiologicos_Descripcion", "M")
                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If

                                        If iRHidro.RecursosHidrobiologicos_LugarDescarga IsNot Nothing Then
                                            If iRHidro.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                                For Each iRHidroLugarDescarga As ENRecursosHidrobiologicos_LugarDescarga In iRHidro.RecursosHidrobiologicos_LugarDescarga
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    p_WriteElementString(writer, iRHidroLugarDescarga.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_LugarDescarga", "M")
                                                    p_WriteElementString(writer, iRHidroLugarDescarga.LugarDescarga, "cbc:Value", "LugarRecursosHidrobiologicos_LugarDescarga", "M")
                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If

                                        If iRHidro.RecursosHidrobiologicos_FechaDescarga IsNot Nothing Then
                                            If iRHidro.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                                For Each iRHidroFechaDescarga As ENRecursosHidrobiologicos_FechaDescarga In iRHidro.RecursosHidrobiologicos_FechaDescarga
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    p_WriteElementString(writer, iRHidroFechaDescarga.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_FechaDescarga", "M")
                                                    ' Dates are written as year-month-day. For example,
                                                    ' the 5th of March of year 2021 becomes
                                                    ' "2021-03-05". The time of day is dropped.
                                                    p_WriteElementString(writer, iRHidroFechaDescarga.FechaDescarga.ToString("yyyy-MM-dd"), "cbc:Value", "LugarRecursosHidrobiologicos_FechaDescarga", "M")
                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            If iDetraccion.TransporteBienes IsNot Nothing Then
                                If iDetraccion.TransporteBienes.Count > 0 Then
                                    For Each iDetraccionTransporteBienes As ENTransporteBienes In iDetraccion.TransporteBienes

                                        ' In Visual Basic a Nothing string compares equal to "",
                                        ' so both a missing and an empty value skip the property.
                                        If iDetraccionTransporteBienes.NumeroMTC <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            ' Transport properties use fixed IDs 3006 to 3010, one
                                            ' per field, rather than codes from the data. Each is
                                            ' written only for a field that has a value.
                                            p_WriteElementString(writer, "3006", "cbc:ID", "NumeroMTC", "M")
                                            p_WriteElementString(writer, iDetraccionTransporteBienes.NumeroMTC, "cbc:Value", "NumeroMTC", "M")
                                            .WriteEndElement()
                                        End If
                                        If iDetraccionTransporteBienes.ConfiguracionVehicular <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            p_WriteElementString(writer, "3007", "cbc:ID", "ConfiguracionVehicular", "M")
                                            p_WriteElementString(writer, iDetraccionTransporteBienes.ConfiguracionVehicular, "cbc:Value", "ConfiguracionVehicular", "M")
                                            .WriteEndElement()
                                        End If
                                        If iDetraccionTransporteBienes.PuntoOrigen <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            p_WriteElementString(writer, "3008", "cbc:ID", "PuntoOrigen", "M")
                                            p_WriteElementString(writer, iDetraccionTransporteBienes.PuntoOrigen, "cbc:Value", "PuntoOrigen", "M")
                                            .WriteEndElement()
                                        End If
                                        If iDetraccionTransporteBienes.PuntoDestino <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            p_WriteElementString(writer, "3009", "cbc:ID", "PuntoDestino", "M")
                                            p_WriteElementString(writer, iDetraccionTransporteBienes.PuntoDestino, "cbc:Value", "PuntoDestino", "M")
                                            .WriteEndElement()
                                        End If
                                        ' The referential value is written only when positive. Its
                                        ' text comes from ProcesaFactura.f_transformar_decimales
                                        ' applied to the value converted to Decimal. A new
                                        ' ProcesaFactura is created for each item that reaches
                                        ' this branch.
                                        If iDetraccionTransporteBienes.ValorReferencial > 0 Then
                                            Dim objProcesaFactura As New ProcesaFactura
                                            .WriteStartElement("sac:AdditionalProperty")
                                            p_WriteElementString(writer, "3010", "cbc:ID", "ValorReferencial", "M")
                                            p_WriteElementString(writer, objProcesaFactura.f_transformar_decimales(CDec(iDetraccionTransporteBienes.ValorReferencial)), "cbc:Value", "ValorReferencial", "M")
                                            .WriteEndElement()
                                        End If
                                    Next
                                End If
                            End If

                        End With
                    Next
                End If
            End If

            ' Supplier properties use fixed IDs 5000 to 5003. They are added after all detraction
            ' output, in the order expediente, executing unit, selection process, contract. Empty
            ' or Nothing fields are skipped.
            If comprobante.Proveedor IsNot Nothing Then
                If comprobante.Proveedor.Count > 0 Then
                    For Each iProveedor As ENProveedor In comprobante.Proveedor
                        If iProveedor.NumeroExpediente <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5000", "cbc:ID", "NumeroExpediente", "M")
                            p_WriteElementString(writer, iProveedor.NumeroExpediente, "cbc:Value", "NumeroExpediente", "M")
                            writer.WriteEndElement()
                        End If
                        If iProveedor.CodigoUnidadEjecutora <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5001", "cbc:ID", "CodigoUnidadEjecutora", "M")
                            p_WriteElementString(writer, iProveedor.CodigoUnidadEjecutora, "cbc:Value", "CodigoUnidadEjecutora", "M")
                            writer.WriteEndElement()
                        End If
                        If iProveedor.NumeroProcesoSeleccion <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5002", "cbc:ID", "NumeroProcesoSeleccion", "M")
                            p_WriteElementString(writer, iProveedor.NumeroProcesoSeleccion, "cbc:Value", "NumeroProcesoSeleccion", "M")
                            writer.WriteEndElement()
                        End If
                        If iProveedor.NumeroContrato <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5003", "cbc:ID", "NumeroContrato", "M")
                            p_WriteElementString(writer, iProveedor.NumeroContrato, "cbc:Value", "NumeroContrato", "M")
                            writer.WriteEndElement()
                        End If
                    Next
                End If
            End If

            ' Trading properties use fixed IDs 6000 to 6004, written in that order for each entry.
            ' The same empty-or-Nothing test skips a field.
            If comprobante.Comercializacion IsNot Nothing Then
                If comprobante.Comercializacion.Count > 0 Then
                    For Each iComercializacion As ENComercializacion In comprobante.Comercializacion
                        If iComercializacion.CodigoConcesionMinera <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6000", "cbc:ID", "CodigoConcesionMinera", "M")
                            p_WriteElementString(writer, iComercializacion.CodigoConcesionMinera, "cbc:Value", "CodigoConcesionMinera", "M")
                            writer.WriteEndElement()
                        End If
                        If iComercializacion.NroDeclaracionCompromiso <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6001", "cbc:ID", "NroDeclaracionCompromiso", "M")
                            p_WriteElementString(writer, iComercializacion.NroDeclaracionCompromiso, "cbc:Value", "NroDeclaracionCompromiso", "M")
                            writer.WriteEndElement()
                        End If
                        If iComercializacion.NroRegistroEspecial <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6002", "cbc:ID", "NroRegistroEspecial", "M")
                            p_WriteElementString(writer, iComercializacion.NroRegistroEspecial, "cbc:Value", "NroRegistroEspecial", "M")
                            writer.WriteEndElement()
                        End If
                        If iComercializacion.NroResolucionAutoriza <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6003", "cbc:ID", "NroResolucionAutoriza", "M")
                            p_WriteElementString(writer, iComercializacion.NroResolucionAutoriza, "cbc:Value", "NroResolucionAutoriza", "M")
                            writer.WriteEndElement()
                        End If
                        If iComercializacion.LeyMineral <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6004", "cbc:ID", "LeyMineral", "M")
                            p_WriteElementString(writer, iComercializacion.LeyMineral, "cbc:Value", "LeyMineral", "M")
                            writer.WriteEndElement()
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' The message has the form "|Proc;<_strGrupo> Motivo;<original message>". The other
            ' two methods use "|Grupo;" instead. Code that parses these messages must accept both
            ' prefixes.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one sac:AdditionalMonetaryTotal per list entry, in list order, except entries coded
    ''' 3001 or 1004, which add nothing here. A Nothing list writes nothing. comprobante supplies
    ''' the currency for both amounts.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_MontosAdicionales(ByRef writer As XmlTextWriter, _
                                                   ByVal listaMontosAdicionales As List(Of ENComprobanteMontosAdicionales), _
                                                   ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante_MontosAdicionales"
        Try
            If listaMontosAdicionales IsNot Nothing Then
                For Each iMontosAdicionales As ENComprobanteMontosAdicionales In listaMontosAdicionales
                    With writer
                        ' The code test is exact string comparison. A code with padding, such as "
                        ' 3001", is not excluded.
                        If iMontosAdicionales.Codigo <> "3001" And iMontosAdicionales.Codigo <> "1004" Then
                            .WriteStartElement("sac:AdditionalMonetaryTotal")
                            ' Unlike the other ID writes in this file, this one passes "C" instead
                            ' of "M" to p_WriteElementString.
                            p_WriteElementString(writer, iMontosAdicionales.Codigo, "cbc:ID", "Codigo", "C")

                            'MontoTotal
                            .WriteStartElement("cbc:PayableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            ' MontoTotal is always written, even when it is zero. It is rounded to
                            ' two places and formatted like the detraction amounts, so 15 becomes
                            ' "15.00".
                            p_WriteValues(writer, Math.Round(iMontosAdicionales.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "M")
                            .WriteEndElement()

                            'MontoPercepcion
                            If Val(iMontosAdicionales.MontoPercepcion) > 0 Then
                                ' Reached only when Val(MontoPercepcion) is above zero. Val reads
                                ' the leading number of the value's text, so a zero or negative
                                ' amount adds no sac:TotalAmount.
                                .WriteStartElement("sac:TotalAmount")
                                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, Math.Round(iMontosAdicionales.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")
                                .WriteEndElement()
                            End If

                            ' Closes the sac:AdditionalMonetaryTotal for this entry, so each
                            ' entry's amounts stay in their own element.
                            .WriteEndElement()
                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            ' Failures are rethrown with the "|Grupo;" prefix, the method name and the original
            ' message.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the header in a fixed order: UBL version, customization, series-number ID, issue
    ''' date, optional issue time, any notes, then the currency code. Only the time and the notes
    ''' can be left out.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer
                ' Both version values are fixed literals written straight to the writer, not
                ' through p_WriteElementString.
                .WriteElementString("cbc:UBLVersionID", "2.0")
                .WriteElementString("cbc:CustomizationID", "1.0")
                ' The ID joins series and number with a hyphen. For example, series "F001" and
                ' number "123" give "F001-123".
                p_WriteElementString(writer, comprobante.Serie & "-" & comprobante.Numero, "cbc:ID", "SerieNumero", "M")
                p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")

                ' The time is written only when p_ValidaNuloVacio accepts HoraEmision. CDate then
                ' parses it, so the value must be convertible to a date. A value such as 3:05:09
                ' PM is written in 24-hour form as "15:05:09".
                If p_ValidaNuloVacio(comprobante.HoraEmision) Then
                    p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
                End If

                ' A Nothing Glosa is skipped before p_ValidaNuloVacio_Cadena is called. An
                ' accepted text becomes one cbc:Note whose content is written through
                ' p_WriteCData.
                If comprobante.Glosa IsNot Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
                        .WriteStartElement("cbc:Note")
                        p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
                        .WriteEndElement()
                    End If
                End If
                ' Each accepted entry of Multiglosa adds its own cbc:Note after the single Glosa
                ' note. Rejected entries are skipped without affecting the rest.
                If comprobante.Multiglosa IsNot Nothing Then
                    If comprobante.Multiglosa.Count > 0 Then
                        For Each iMultiglosa As String In comprobante.Multiglosa
                            If p_ValidaNuloVacio_Cadena(iMultiglosa) Then
                                .WriteStartElement("cbc:Note")
                                p_WriteCData(writer, iMultiglosa, "Glosa", "C")
                                .WriteEndElement()
                            End If
                        Next
                    End If
                End If
                ' The currency code is written last in the header. The same comprobante.Moneda
                ' value is later used as the currencyID attribute on the amounts.
                p_WriteElementString(writer, comprobante.Moneda, "cbc:DocumentCurrencyCode", "CodigoMoneda", "M")
            End With
        Catch ex As Exception
            ' Uses the same "|Grupo;" message format as
            ' p_Genera_DatosComprobante_MontosAdicionales.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

#End Region

#End Region

End Class

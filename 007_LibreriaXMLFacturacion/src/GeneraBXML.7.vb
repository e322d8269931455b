' Writes detraction data and other additional properties of an invoice-type document into an
' XmlTextWriter that the caller has already positioned. For each detraction, it may first emit one
' sac:AdditionalMonetaryTotal holding a shared cbc:ID, a reference amount, a payable amount and a
' percent. It then emits flat sac:AdditionalProperty elements for goods and services, account
' numbers, hydrobiological resources and transport. After that, it writes provider and
' commercialization properties taken from the comprobante itself, whether or not any detraction
' exists. The field _strGrupo is set on entry so that any failure is rethrown with this
' procedure's name attached.
Imports System.Xml

Partial Public Class GeneraBXML

#Region "Declaracion de variables"
#End Region

    ''' <summary>
    ''' Every element this method opens is closed before the next one starts, so the output is a
    ''' flat run of sibling elements at the writer's current depth. The order is monetary total,
    ''' then goods and services, accounts, hydrobiological resources and transport for each
    ''' detraction, then provider and commercialization properties. comprobante must not be Nothing,
    ''' because its Moneda, Proveedor and Comercializacion members are read without a check.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As XmlTextWriter, ByVal detracciones As List(Of ENDetraccion), ByVal comprobante As ENComprobante)
        ' This is stored in the shared field before any work so the catch block can name the
        ' failing procedure. Another method that reuses _strGrupo overwrites it, so the value only
        ' holds while this method runs.
        _strGrupo = "p_Genera_DatosComprobante_Detraccion"
        Try

            ' When detracciones is Nothing or empty, all per-detraction output is skipped, but the
            ' provider and commercialization sections further down still run.
            If Not detracciones Is Nothing Then
                If detracciones.Count > 0 Then
                    ' Each detraction is handled on its own. A list with two entries can therefore
                    ' produce two sac:AdditionalMonetaryTotal elements and two runs of properties,
                    ' one after the other.
                    For Each detraccion As ENDetraccion In detracciones
                        Dim existeDetraccion As Boolean = True
                        ' A detraction is only skipped for the monetary total when all three lists
                        ' are Nothing. A non-null but empty list still passes, and the filtering
                        ' below then decides whether anything is written. VB's And evaluates all
                        ' three tests, which is harmless here because each is only a null check.
                        If detraccion.Monto Is Nothing And detraccion.Porcentaje Is Nothing And detraccion.ValorReferencial Is Nothing Then
                            existeDetraccion = False
                        End If
                        If existeDetraccion Then

                            ' These filtered lists decide whether sac:AdditionalMonetaryTotal
                            ' is opened. They keep items with a non-empty code and a value above
                            ' zero. The values actually written below come from the first item of
                            ' each filtered list.
                            Dim montos As New List(Of ENMonto)
                            If Not detraccion.Monto Is Nothing Then
                                ' And is not short-circuiting, so Valor is compared even when the
                                ' code check fails. Example: items (Codigo "", Valor 5) and
                                ' (Codigo "X", Valor 0) both drop out, which leaves montos empty.
                                montos = detraccion.Monto.Where(Function(eMonto) p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0).ToList
                            End If

                            Dim porcentajes As New List(Of ENPorcentaje)
                            If Not detraccion.Porcentaje Is Nothing Then
                                porcentajes = detraccion.Porcentaje.Where(Function(ePor) p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0).ToList
                            End If

                            Dim valoresRef As New List(Of ENValorReferencial)
                            If Not detraccion.ValorReferencial Is Nothing Then
                                valoresRef = detraccion.ValorReferencial.Where(Function(eValor) p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0).ToList
                            End If

                            ' The element is opened only if at least one filtered list has an
                            ' entry. In that case the first written branch always writes cbc:ID,
                            ' so the element never closes empty.
                            If montos.Count > 0 Or porcentajes.Count > 0 Or valoresRef.Count > 0 Then

                                'INICIAR CON VALOR REFERENCIAL
                                Dim existeEtiqueta As Boolean = False
                                ' This opening tag is balanced by the WriteEndElement after the
                                ' percent branch, so every branch between them writes only
                                ' complete child elements.
                                writer.WriteStartElement("sac:AdditionalMonetaryTotal")
                                If Not detraccion.ValorReferencial Is Nothing Then
                                    If valoresRef.Count >= 1 Then
                                        ' Only the first filtered item is used. Any further items
                                        ' in the list are ignored.
                                        Dim valorReferencial As ENValorReferencial = valoresRef(0)

                                        If Not existeEtiqueta Then
                                            ' The ID is written before ReferenceAmount because the
                                            ' element order inside the monetary total follows the
                                            ' order of these writes.
                                            p_WriteElementString(writer, valorReferencial.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                            existeEtiqueta = True
                                        End If

                                        ' The element is opened by hand instead of through
                                        ' p_WriteElementString because it needs the currencyID
                                        ' attribute written before its text content.
                                        writer.WriteStartElement("sac:ReferenceAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        ' The amount is rounded to two places and then forced to
                                        ' two decimals. Example: 1234.567 becomes "1234.57", and 5
                                        ' becomes "5.00". Math.Round rounds midpoints to even by
                                        ' default, so a Decimal 2.345 becomes 2.34.
                                        p_WriteValues(writer, Math.Round(valorReferencial.Valor, 2).ToString("#0.00"), "ValorReferenciaDetraccion", "M")
                                        writer.WriteEndElement()
                                    End If
                                End If

                                'CONTINUAR CON MONTO DE DETRACCION
                                If Not detraccion.Monto Is Nothing Then
                                    ' Only montos(0) is used. Further valid amounts in the same
                                    ' detraction are ignored, just as with the reference values.
                                    If montos.Count >= 1 Then
                                        Dim monto As ENMonto = montos(0)

                                        If Not existeEtiqueta Then
                                            p_WriteElementString(writer, monto.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                            existeEtiqueta = True
                                        End If

                                        ' This is structured like ReferenceAmount: the currency
                                        ' comes from the comprobante, not from the item, so every
                                        ' amount in the document carries the same currency.
                                        writer.WriteStartElement("cbc:PayableAmount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                        p_WriteValues(writer, Math.Round(monto.Valor, 2).ToString("#0.00"), "ValorMontoDetraccion", "M")
                                        writer.WriteEndElement()

                                        existeEtiqueta = True
                                    End If
                                End If

                                'FINALIZAR CON PORCENTAJE DE DETRACCION
                                If Not detraccion.Porcentaje Is Nothing Then
                                    ' Only porcentajes(0) is used, and the percent is written as
                                    ' the last child of the monetary total.
                                    If porcentajes.Count >= 1 Then
                                        Dim porcentaje As ENPorcentaje = porcentajes(0)

                                        If Not existeEtiqueta Then
                                            p_WriteElementString(writer, porcentaje.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                            existeEtiqueta = True
                                        End If
                                        ' Unlike the amounts, no format string is applied. The
                                        ' text is whatever the rounded value's default ToString
                                        ' gives, so 10 may print as "10" rather than "10.00".
                                        p_WriteElementString(writer,
                                                             Math.Round(porcentaje.Valor, 2).ToString(),
                                                             "cbc:Percent",
                                                             "ValorPorcentajeDetraccion",
                                                             "M")
                                    End If
                                End If

                                'PROCESANDO AHORA SI, DE FORMA CORRECTA LOS BIENES Y SERVICIOS ANTES ESTABA DENTRO DE LOS MONTOS
                                writer.WriteEndElement()
                            End If
                        End If

                        ' Goods and services are written whether or not the monetary total was
                        ' emitted, because this block sits outside the existeDetraccion test.
                        ' Items are not filtered, so an empty code or value is still passed on to
                        ' p_WriteElementString.
                        If Not detraccion.BienesServicios Is Nothing Then
                            If detraccion.BienesServicios.Count >= 1 Then
                                ' Each item becomes its own sac:AdditionalProperty, with the
                                ' item's own code as cbc:ID and its value as cbc:Value.
                                For Each BienServicio As ENBienesServicios In detraccion.BienesServicios
                                    writer.WriteStartElement("sac:AdditionalProperty")
                                    p_WriteElementString(writer, BienServicio.Codigo, "cbc:ID", "CodigoBienesServiciosDetraccion", "M")
                                    p_WriteElementString(writer, BienServicio.Valor, "cbc:Value", "ValorBienesServiciosDetraccion", "M")
                                    writer.WriteEndElement()
                                Next
                            End If
                        End If

                        ' Account numbers follow the same pattern as goods and services: no
                        ' filtering, one property per entry, written after them.
                        If Not detraccion.NumeroCuenta Is Nothing Then
                            If detraccion.NumeroCuenta.Count >= 1 Then
                                For Each NumeroCuenta As ENNumeroCuenta In detraccion.NumeroCuenta
                                    writer.WriteStartElement("sac:AdditionalProperty")
                                    p_WriteElementString(writer, NumeroCuenta.Codigo, "cbc:ID", "CodigoNumeroCuentaDetraccion", "M")
                                    p_WriteElementString(writer, NumeroCuenta.Valor, "cbc:Value", "ValorNumeroCuentaDetraccion", "M")
                                    writer.WriteEndElement()
                                Next
                            End If
                        End If

                        ' For each resource, the four sub-lists are written in a fixed order:
                        ' names, descriptions, discharge places, discharge dates. Each sub-list is
                        ' skipped when it is Nothing or empty.
                        If Not detraccion.RecursosHidrobiologicos Is Nothing Then
                            If detraccion.RecursosHidrobiologicos.Count >= 1 Then
                                ' With two resources, all properties of the first resource come
                                ' before any of the second, because the four sub-lists are written
                                ' inside this loop.
                                For Each recursoHidro As ENRecursosHidrobiologicos In detraccion.RecursosHidrobiologicos

                                    If Not recursoHidro.RecursosHidrobiologicos_Nombre Is Nothing Then
                                        If recursoHidro.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                            For Each recursoHidro_Nombre As ENRecursosHidrobiologicos_Nombre In recursoHidro.RecursosHidrobiologicos_Nombre
                                                writer.WriteStartElement("sac:AdditionalProperty")
                                                p_WriteElementString(writer, recursoHidro_Nombre.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                                                p_WriteElementString(writer, recursoHidro_Nombre.Nombre, "cbc:Value", "NombreRecursosHidrobiologicos_Nombre", "M")
                                                writer.WriteEndElement()
                                            Next
                                        End If
                                    End If

                                    If Not recursoHidro.RecursosHidrobiologicos_Descripcion Is Nothing Then
                                        If recursoHidro.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                            ' Descriptions use the same ID/Value shape as names;
                                            ' only the field written as cbc:Value differs.
                                            For Each recursoHidro_Descripcion As ENRecursosHidrobiologicos_Descripcion In recursoHidro.RecursosHidrobiologicos_Descripcion
                                                writer.WriteStartElement("sac:AdditionalProperty")
                                                p_WriteElementString(writer, recursoHidro_Descripcion.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Descripcion", "M")
                                                p_WriteElementString(writer, recursoHidro_Descripcion.Descripcion, "cbc:Value", "DescripcionRecursosHidrobiologicos_Descripcion", "M")
                                                writer.WriteEndElement()
                                            Next
                                        End If
                                    End If

                                    If Not recursoHidro.RecursosHidrobiologicos_LugarDescarga Is Nothing Then
                                        If recursoHidro.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                            ' Each discharge place is written with its own code as
                                            ' cbc:ID and LugarDescarga as cbc:Value.
                                            For Each recursoHidro_LugarDescarga As ENRecursosHidrobiologicos_LugarDescarga In recursoHidro.RecursosHidrobiologicos_LugarDescarga
                                                writer.WriteStartElement("sac:AdditionalProperty")
                                                p_WriteElementString(writer, recursoHidro_LugarDescarga.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_LugarDescarga", "M")
                                                p_WriteElementString(writer, recursoHidro_LugarDescarga.LugarDescarga, "cbc:Value", "LugarRecursosHidrobiologicos_LugarDescarga", "M")
                                                writer.WriteEndElement()
                                            Next
                                        End If
                                    End If

                                    If Not recursoHidro.RecursosHidrobiologicos_FechaDescarga Is Nothing Then
                                        If recursoHidro.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                            ' FechaDescarga is formatted below with a fixed
                                            ' pattern, not with a culture's date format.
                                            For Each recursoHidro_FechaDescarga As ENRecursosHidrobiologicos_FechaDescarga In recursoHidro.RecursosHidrobiologicos_FechaDescarga
                                                writer.WriteStartElement("sac:AdditionalProperty")
                                                p_WriteElementString(writer, recursoHidro_FechaDescarga.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_FechaDescarga", "M")
                                                ' The pattern gives a four-digit year, a two-digit
                                                ' month and a two-digit day separated by dashes,
                                                ' whatever the value's time part.
                                                p_WriteElementString(writer, recursoHidro_FechaDescarga.FechaDescarga.ToString("yyyy-MM-dd"), "cbc:Value", "LugarRecursosHidrobiologicos_FechaDescarga", "M")
                                                writer.WriteEndElement()
                                            Next
                                        End If
                                    End If

                                Next
                            End If
                        End If

                        ' For transport entries, the IDs 3006 to 3010 are fixed in code instead of
                        ' coming from the data, and each field is written only when it has
                        ' content.
                        If Not detraccion.TransporteBienes Is Nothing Then

                            If detraccion.TransporteBienes.Count > 0 Then

                                For Each transporteBienes As ENTransporteBienes In detraccion.TransporteBienes

                                    ' In VB, comparing a String with "" using <> treats Nothing as
                                    ' empty. A NumeroMTC of Nothing is therefore skipped in the
                                    ' same way as an empty string, with no exception.
                                    If transporteBienes.NumeroMTC <> "" Then
                                        writer.WriteStartElement("sac:AdditionalProperty")
                                        p_WriteElementString(writer, "3006", "cbc:ID", "NumeroMTC", "M")
                                        p_WriteElementString(writer, transporteBienes.NumeroMTC, "cbc:Value", "NumeroMTC", "M")
                                        writer.WriteEndElement()
                                    End If

                                    ' This uses the same rule as NumeroMTC: a Nothing or empty
                                    ' ConfiguracionVehicular writes no property.
                                    If transporteBienes.ConfiguracionVehicular <> "" Then
                                        writer.WriteStartElement("sac:AdditionalProperty")
                                        p_WriteElementString(writer, "3007", "cbc:ID", "ConfiguracionVehicular", "M")
                                        p_WriteElementString(writer, transporteBienes.ConfiguracionVehicular, "cbc:Value", "ConfiguracionVehicular", "M")
                                        writer.WriteEndElement()
                                    End If

                                    ' PuntoOrigen follows the same skip rule, written with fixed
                                    ' ID 3008.
                                    If transporteBienes.PuntoOrigen <> "" Then
                                        writer.WriteStartElement("sac:AdditionalProperty")
                                        p_WriteElementString(writer, "3008", "cbc:ID", "PuntoOrigen", "M")
                                        p_WriteElementString(writer, transporteBienes.PuntoOrigen, "cbc:Value", "PuntoOrigen", "M")
                                        writer.WriteEndElement()
                                    End If

                                    ' PuntoDestino follows the same skip rule, written with fixed
                                    ' ID 3009.
                                    If transporteBienes.PuntoDestino <> "" Then
                                        writer.WriteStartElement("sac:AdditionalProperty")
                                        p_WriteElementString(writer, "3009", "cbc:ID", "PuntoDestino", "M")
                                        p_WriteElementString(writer, transporteBienes.PuntoDestino, "cbc:Value", "PuntoDestino", "M")
                                        writer.WriteEndElement()
                                    End If

                                    ' A zero or negative reference value writes no property, so
                                    ' only positive values produce ID 3010.
                                    If transporteBienes.ValorReferencial > 0 Then
                                        ' A new ProcesaFactura is created for each qualifying
                                        ' entry just to format the number. The text therefore
                                        ' comes from f_transformar_decimales, not from the "#0.00"
                                        ' pattern used for the monetary amounts.
                                        Dim procesaFactura_1 As New ProcesaFactura
                                        writer.WriteStartElement("sac:AdditionalProperty")
                                        p_WriteElementString(writer, "3010", "cbc:ID", "ValorReferencial", "M")
                                        p_WriteElementString(writer, procesaFactura_1.f_transformar_decimales(transporteBienes.ValorReferencial), "cbc:Value", "ValorReferencial", "M")
                                        writer.WriteEndElement()
                                    End If

                                Next
                            End If
                        End If
                    Next
                End If
            End If

            ' Provider properties come from the comprobante, not from any detraction. They are
            ' written once, after all detraction output, with fixed IDs 5000 to 5003.
            If Not comprobante.Proveedor Is Nothing Then
                If comprobante.Proveedor.Count > 0 Then
                    For Each proveedor As ENProveedor In comprobante.Proveedor
                        ' Each field is tested separately, so a provider with only a contract
                        ' number writes just the 5003 property. Nothing values are skipped through
                        ' VB's string comparison rule.
                        If proveedor.NumeroExpediente <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5000", "cbc:ID", "NumeroExpediente", "M")
                            p_WriteElementString(writer, proveedor.NumeroExpediente, "cbc:Value", "NumeroExpediente", "M")
                            writer.WriteEndElement()
                        End If

                        ' The ID 5001 is written only when CodigoUnidadEjecutora has content.
                        If proveedor.CodigoUnidadEjecutora <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5001", "cbc:ID", "CodigoUnidadEjecutora", "M")
                            p_WriteElementString(writer, proveedor.CodigoUnidadEjecutora, "cbc:Value", "CodigoUnidadEjecutora", "M")
                            writer.WriteEndElement()
                        End If

                        ' The ID 5002 is written only when NumeroProcesoSeleccion has content.
                        If proveedor.NumeroProcesoSeleccion <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5002", "cbc:ID", "NumeroProcesoSeleccion", "M")
                            p_WriteElementString(writer, proveedor.NumeroProcesoSeleccion, "cbc:Value", "NumeroProcesoSeleccion", "M")
                            writer.WriteEndElement()
                        End If

                        ' The ID 5003 is the last provider property, written only when
                        ' NumeroContrato has content.
                        If proveedor.NumeroContrato <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "5003", "cbc:ID", "NumeroContrato", "M")
                            p_WriteElementString(writer, proveedor.NumeroContrato, "cbc:Value", "NumeroContrato", "M")
                            writer.WriteEndElement()
                        End If
                    Next
                End If
            End If

            ' Commercialization properties are also read from the comprobante and come last, with
            ' fixed IDs 6000 to 6004, one property per non-empty field.
            If Not comprobante.Comercializacion Is Nothing Then
                If comprobante.Comercializacion.Count > 0 Then
                    For Each comercializacion As ENComercializacion In comprobante.Comercializacion
                        ' Every test in this loop uses <> "", so Nothing and empty fields are both
                        ' omitted.
                        If comercializacion.CodigoConcesionMinera <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6000", "cbc:ID", "CodigoConcesionMinera", "M")
                            p_WriteElementString(writer, comercializacion.CodigoConcesionMinera, "cbc:Value", "CodigoConcesionMinera", "M")
                            writer.WriteEndElement()
                        End If

                        ' The ID 6001 is written only when NroDeclaracionCompromiso has content.
                        If comercializacion.NroDeclaracionCompromiso <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6001", "cbc:ID", "NroDeclaracionCompromiso", "M")
                            p_WriteElementString(writer, comercializacion.NroDeclaracionCompromiso, "cbc:Value", "NroDeclaracionCompromiso", "M")
                            writer.WriteEndElement()
                        End If

                        ' The ID 6002 is written only when NroRegistroEspecial has content.
                        If comercializacion.NroRegistroEspecial <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6002", "cbc:ID", "NroRegistroEspecial", "M")
                            p_WriteElementString(writer, comercializacion.NroRegistroEspecial, "cbc:Value", "NroRegistroEspecial", "M")
                            writer.WriteEndElement()
                        End If

                        ' The ID 6003 is written only when NroResolucionAutoriza has content.
                        If comercializacion.NroResolucionAutoriza <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6003", "cbc:ID", "NroResolucionAutoriza", "M")
                            p_WriteElementString(writer, comercializacion.NroResolucionAutoriza, "cbc:Value", "NroResolucionAutoriza", "M")
                            writer.WriteEndElement()
                        End If

                        ' The ID 6004 is the final property this method can write, used when
                        ' LeyMineral has content.
                        If comercializacion.LeyMineral <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            p_WriteElementString(writer, "6004", "cbc:ID", "LeyMineral", "M")
                            p_WriteElementString(writer, comercializacion.LeyMineral, "cbc:Value", "LeyMineral", "M")
                            writer.WriteEndElement()
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any error is rethrown as a plain Exception whose message reads "|Proc;" plus the
            ' procedure name, " Motivo;" and the original message. The original exception is not
            ' passed as InnerException, so its type and stack trace do not reach the caller.
            ' Elements opened before the failure stay open on the writer.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

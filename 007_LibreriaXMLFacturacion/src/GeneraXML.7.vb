' Writes the detraction block and related additional properties of an electronic invoice as XML
' into an XmlTextWriter that the caller supplies, inside whatever element the caller has open.
' Each detraction entry can yield one sac:AdditionalMonetaryTotal element, then
' sac:AdditionalProperty elements for goods and services, account numbers, the first
' hydrobiological-resources entry and transport data. After the detraction loop, the provider and
' commercialisation lists on the invoice add more properties under fixed numeric codes. Every
' element is written through ModUtil helpers that take the value, the tag or attribute name, a
' field label and "M". The shared _strGrupo field is set first so that any failure is rethrown
' with this procedure's name.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Web.UI
Imports System.Security.Cryptography.X509Certificates
Imports Libreria.XML.Facturacion.PruebaFirma_v1._2.Crypto
Imports System.Linq
Imports System.Math
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography

Imports log4net
Imports log4net.Util
Imports log4net.Layout

Partial Public Class GeneraXML

    ''' <summary>
    ''' Each element this method opens is closed before the next group starts, so start and end tags
    ''' stay balanced. If detracciones is Nothing or empty, only the detraction loop is skipped. The
    ''' provider and commercialisation sections sit outside that check and still run. comprobante is
    ''' dereferenced for its currency and both lists without a null test, so a Nothing invoice ends
    ''' in the catch below.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As XmlTextWriter, _
                                            ByVal detracciones As List(Of ENDetraccion), _
                                            ByVal comprobante As ENComprobante)
        ' This is set before any work so that the message built in the catch names this procedure,
        ' whatever fails later.
        _strGrupo = "p_Genera_DatosComprobante_Detraccion"
        Try
            If (Not detracciones Is Nothing) Then
                If (detracciones.Count > 0) Then

                    For Each eDet As ENDetraccion In detracciones
                        With writer

                            ' Because it is declared with an initializer inside the loop, this
                            ' resets to False for each detraction entry. Only one cbc:ID is then
                            ' written per AdditionalMonetaryTotal, taken from the first qualifying
                            ' item of the reference, amount or percentage lists, checked in that
                            ' order.
                            Dim flagID As Boolean = False

                            Dim flagAdditionalMonetary As Boolean = True

                            ' The monetary block is skipped only when all three lists are Nothing.
                            ' An empty but non-null list still reaches the filters below, which
                            ' then produce nothing.
                            If eDet.Monto Is Nothing And eDet.Porcentaje Is Nothing And eDet.ValorReferencial Is Nothing Then flagAdditionalMonetary = False

                            If flagAdditionalMonetary Then

                                ' These filtered lists decide whether
                                ' sac:AdditionalMonetaryTotal is opened, and the values written
                                ' below come from Item(0) of each filtered list, so an entry with
                                ' no code or with Valor 0 is never written.
                                Dim listaCuentas As New List(Of ENMonto)
                                If (Not eDet.Monto Is Nothing) Then
                                    ' The filter keeps items whose Codigo passes
                                    ' ModUtil.p_ValidaNuloVacio and whose Valor is strictly
                                    ' positive. For example, an item with a code and Valor 0 is
                                    ' dropped, and so is one with Valor -3. The lists start as new
                                    ' empty lists, so a Nothing source leaves a Count of 0 rather
                                    ' than a null.
                                    listaCuentas = eDet.Monto.Where(Function(eMonto) (ModUtil.p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0)).ToList

                                End If

                                Dim listaPorcentaje As New List(Of ENPorcentaje)
                                If (Not eDet.Porcentaje Is Nothing) Then
                                    ' Percentages follow the same rule: a present code and a value
                                    ' above zero.
                                    listaPorcentaje = eDet.Porcentaje.Where(Function(ePor) (ModUtil.p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0)).ToList

                                End If

                                Dim listaValor As New List(Of ENValorReferencial)
                                If (Not eDet.ValorReferencial Is Nothing) Then
                                    ' Reference values follow the same rule. This list is checked
                                    ' first below, so its code wins the cbc:ID when it has a
                                    ' qualifying item.
                                    listaValor = eDet.ValorReferencial.Where(Function(eValor) (ModUtil.p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0)).ToList

                                End If

                                'MONTO REFERENCIAL(SI CORRESPONDE)

                                'PayableAmount

                                If listaCuentas.Count > 0 Or listaPorcentaje.Count > 0 Or listaValor.Count > 0 Then

                                    ' The wrapper is opened only when at least one filtered list
                                    ' has an item, so an empty sac:AdditionalMonetaryTotal is
                                    ' never emitted. Its closing tag is the WriteEndElement after
                                    ' the percentage branch.
                                    .WriteStartElement("sac:AdditionalMonetaryTotal")

                                    'Valores Referenciales
                                    If (Not eDet.ValorReferencial Is Nothing) Then
                                        ' Only Item(0) is used and any further qualifying
                                        ' reference values are ignored. Children always appear in
                                        ' the order reference amount, payable amount, then
                                        ' percent.
                                        If listaValor.Count >= 1 Then
                                            Dim eValor As ENValorReferencial = listaValor.Item(0)
                                            If Not flagID Then
                                                ' If the ID is written here, the amount and
                                                ' percentage branches skip their own cbc:ID because
                                                ' flagID is already True.
                                                ModUtil.p_WriteElementString(writer, eValor.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                                flagID = True
                                            End If
                                            .WriteStartElement("sac:ReferenceAmount")
                                            ' The currency attribute comes from the invoice, not
                                            ' from the detraction entry, and must be written
                                            ' before the element's text content.
                                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            ' The value is rounded to two places and then
                                            ' formatted with at least one integer digit and
                                            ' exactly two decimals. For example, 1500.456 becomes
                                            ' "1500.46" and 7 becomes "7.00".
                                            ModUtil.p_WriteValues(writer, Math.Round(eValor.Valor, 2).ToString("#0.00"), "ValorReferenciaDetraccion", "M")
                                            .WriteEndElement()
                                        End If

                                    End If

                                    'Montos
                                    If (Not eDet.Monto Is Nothing) Then
                                        ' If no reference value qualified, the first qualifying
                                        ' amount supplies the cbc:ID, and PayableAmount follows
                                        ' it.
                                        If listaCuentas.Count >= 1 Then
                                            Dim eMonto As ENMonto = listaCuentas.Item(0)
                                            If Not flagID Then
                                                ModUtil.p_WriteElementString(writer, eMonto.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                                flagID = True
                                            End If
                                            .WriteStartElement("cbc:PayableAmount")
                                            ModUtil.p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            ' This uses the same two-decimal rounding and
                                            ' formatting as the reference amount. For example,
                                            ' 250.5 is written as "250.50".
                                            ModUtil.p_WriteValues(writer, Math.Round(eMonto.Valor, 2).ToString("#0.00"), "ValorMontoDetraccion", "M")

                                            .WriteEndElement()
                                            flagID = True
                                        End If

                                    End If

                                    'Porcentaje
                                    If (Not eDet.Porcentaje Is Nothing) Then
                                        ' The percentage supplies the cbc:ID only when neither the
                                        ' reference nor the amount list had a qualifying item.
                                        If listaPorcentaje.Count >= 1 Then
                                            Dim ePor As ENPorcentaje = listaPorcentaje.Item(0)
                                            If Not flagID Then
                                                ModUtil.p_WriteElementString(writer, ePor.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                                                flagID = True
                                            End If

                                            ' Unlike the amounts, this uses plain ToString after
                                            ' rounding, with no fixed format. A value of 10 is
                                            ' written as "10" and 12.3456 as "12.35".
                                            ModUtil.p_WriteElementString(writer, Math.Round(ePor.Valor, 2).ToString, "cbc:Percent", "ValorPorcentajeDetraccion", "M")

                                        End If
                                    End If
                                    ' This closes the sac:AdditionalMonetaryTotal opened above,
                                    ' and it is reached only on the same condition that opened it.
                                    .WriteEndElement()
                                End If


                            End If

                            'Bienes y Servicios

                            If (Not eDet.BienesServicios Is Nothing) Then
                                If eDet.BienesServicios.Count >= 1 Then
                                    ' Every goods-and-services entry becomes its own
                                    ' sac:AdditionalProperty with the entry's own code as cbc:ID.
                                    ' No code or value filter is applied here, unlike the monetary
                                    ' lists.
                                    For Each bienes In eDet.BienesServicios
                                        .WriteStartElement("sac:AdditionalProperty")
                                        ModUtil.p_WriteElementString(writer, bienes.Codigo, "cbc:ID", "CodigoBienesServiciosDetraccion", "M")
                                        ModUtil.p_WriteElementString(writer, bienes.Valor, "cbc:Value", "ValorBienesServiciosDetraccion", "M")


                                        .WriteEndElement()
                                    Next
                                End If
                            End If

                            'Número de Cuenta
                            If (Not eDet.NumeroCuenta Is Nothing) Then
                                If eDet.NumeroCuenta.Count >= 1 Then
                                    ' Account numbers are written the same way: one property per
                                    ' entry, using the entry's own code and value.
                                    For Each numero In eDet.NumeroCuenta
                                        .WriteStartElement("sac:AdditionalProperty")
                                        ModUtil.p_WriteElementString(writer, numero.Codigo, "cbc:ID", "CodigoNumeroCuentaDetraccion", "M")
                                        ModUtil.p_WriteElementString(writer, numero.Valor, "cbc:Value", "ValorNumeroCuentaDetraccion", "M")


                                        .WriteEndElement()
                                    Next
                                End If
                            End If

                            'Recursos Hidrobiológicos
                            If (Not eDet.RecursosHidrobiologicos Is Nothing) Then
                                If eDet.RecursosHidrobiologicos.Count >= 1 Then
                                    ' x counts the entries visited. The check at the end of the
                                    ' loop body exits after the first entry, so only the first
                                    ' hydrobiological-resources entry is ever written.
                                    Dim x As Integer = 0
                                    For Each eRe In eDet.RecursosHidrobiologicos
                                        x = x + 1
                                        '01 Nombre
                                        If (Not eRe.RecursosHidrobiologicos_Nombre Is Nothing) Then
                                            If eRe.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                                ' Within that first entry, the four sub-lists are
                                                ' written in a fixed order: name, description,
                                                ' unloading place, unloading date. Each sub-list
                                                ' item becomes one property.
                                                For Each eNombre In eRe.RecursosHidrobiologicos_Nombre
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    ModUtil.p_WriteElementString(writer, eNombre.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                                                    ModUtil.p_WriteElementString(writer, eNombre.Nombre, "cbc:Value", "NombreRecursosHidrobiologicos_Nombre", "M")

                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If

                                        '02 Descripcion
                                        If (Not eRe.RecursosHidrobiologicos_Descripcion Is Nothing) Then
                                            If eRe.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                                For Each eDescripcion In eRe.RecursosHidrobiologicos_Descripcion
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    ModUtil.p_WriteElementString(writer, eDescripcion.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Descripcion", "M")
                                                    ModUtil.p_WriteElementString(writer, eDescripcion.Descripcion, "cbc:Value", "DescripcionRecursosHidrobiologicos_Descripcion", "M")

                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If

                                        '03 Lugar Descarga
                                        If (Not eRe.RecursosHidrobiologicos_LugarDescarga Is Nothing) Then
                                            If eRe.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                                For Each eLugarDes In eRe.RecursosHidrobiologicos_LugarDescarga
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    ModUtil.p_WriteElementString(writer, eLugarDes.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_LugarDescarga", "M")
                                                    ModUtil.p_WriteElementString(writer, eLugarDes.LugarDescarga, "cbc:Value", "LugarRecursosHidrobiologicos_LugarDescarga", "M")

                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If

                                        '04  Fecha De Descarga
                                        If (Not eRe.RecursosHidrobiologicos_FechaDescarga Is Nothing) Then
                                            If eRe.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                                For Each eFechaDes In eRe.RecursosHidrobiologicos_FechaDescarga
                                                    .WriteStartElement("sac:AdditionalProperty")
                                                    ModUtil.p_WriteElementString(writer, eFechaDes.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_FechaDescarga", "M")
                                                    ' The date is written as four-digit year, two-digit
                                                    ' month and two-digit day, separated by hyphens,
                                                    ' regardless of the time part.
                                                    ModUtil.p_WriteElementString(writer, eFechaDes.FechaDescarga.ToString("yyyy-MM-dd"), "cbc:Value", "LugarRecursosHidrobiologicos_FechaDescarga", "M")

                                                    .WriteEndElement()
                                                Next
                                            End If

                                        End If

                                        ' This is reached after the first iteration's output, so
                                        ' the loop never processes a second entry.
                                        If x = 1 Then
                                            Exit For
                                        End If
                                    Next

                                End If

                            End If

                            'Transporte de Bienes
                            If (Not eDet.TransporteBienes Is Nothing) Then
                                If eDet.TransporteBienes.Count > 0 Then
                                    For Each transporte In eDet.TransporteBienes


                                        ' VB string comparison treats Nothing as equal to "", so a
                                        ' field that is Nothing or empty is skipped. Only
                                        ' non-empty transport fields produce a property. The IDs
                                        ' 3006 to 3010 are fixed literals rather than values taken
                                        ' from the data.
                                        If transporte.NumeroMTC <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3006", "cbc:ID", "NumeroMTC", "M")
                                            ModUtil.p_WriteElementString(writer, transporte.NumeroMTC, "cbc:Value", "NumeroMTC", "M")
                                            .WriteEndElement()
                                        End If
                                        If transporte.ConfiguracionVehicular <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3007", "cbc:ID", "ConfiguracionVehicular", "M")
                                            ModUtil.p_WriteElementString(writer, transporte.ConfiguracionVehicular, "cbc:Value", "ConfiguracionVehicular", "M")
                                            .WriteEndElement()
                                        End If
                                        If transporte.PuntoOrigen <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3008", "cbc:ID", "PuntoOrigen", "M")
                                            ModUtil.p_WriteElementString(writer, transporte.PuntoOrigen, "cbc:Value", "PuntoOrigen", "M")
                                            .WriteEndElement()
                                        End If
                                        If transporte.PuntoDestino <> "" Then
                                            .WriteStartElement("sac:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3009", "cbc:ID", "PuntoDestino", "M")
                                            ModUtil.p_WriteElementString(writer, transporte.PuntoDestino, "cbc:Value", "PuntoDestino", "M")
                                            .WriteEndElement()
                                        End If
                                        ' A reference value of zero or below writes nothing.
                                        ' Otherwise a new ProcesaFactura is created for each item
                                        ' only to turn the value, converted to Decimal, into its
                                        ' text through f_transformar_decimales.
                                        If transporte.ValorReferencial > 0 Then
                                            Dim proc As New Libreria.XML.Facturacion.ProcesaFactura

                                            .WriteStartElement("sac:AdditionalProperty")
                                            ModUtil.p_WriteElementString(writer, "3010", "cbc:ID", "ValorReferencial", "M")
                                            ModUtil.p_WriteElementString(writer, proc.f_transformar_decimales(New Decimal(transporte.ValorReferencial)), "cbc:Value", "ValorReferencial", "M")
                                            .WriteEndElement()
                                        End If
                                    Next

                                End If
                            End If
                            'Transporte de Bienes

                        End With
                    Next
                End If
            End If


            'Tercerización
            If (Not comprobante.Proveedor Is Nothing) Then
                ' Each provider adds up to four properties, with fixed IDs 5000 to 5003, one for
                ' each non-empty field. Several providers repeat the same IDs in list order.
                If (comprobante.Proveedor.Count > 0) Then
                    For Each eProv As ENProveedor In comprobante.Proveedor
                        ' This uses the same string test as the transport fields, so Nothing and
                        ' "" are both skipped.
                        If eProv.NumeroExpediente <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "5000", "cbc:ID", "NumeroExpediente", "M")
                            ModUtil.p_WriteElementString(writer, eProv.NumeroExpediente, "cbc:Value", "NumeroExpediente", "M")
                            writer.WriteEndElement()
                        End If
                        If eProv.CodigoUnidadEjecutora <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "5001", "cbc:ID", "CodigoUnidadEjecutora", "M")
                            ModUtil.p_WriteElementString(writer, eProv.CodigoUnidadEjecutora, "cbc:Value", "CodigoUnidadEjecutora", "M")
                            writer.WriteEndElement()
                        End If
                        If eProv.NumeroProcesoSeleccion <> "" Then

                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "5002", "cbc:ID", "NumeroProcesoSeleccion", "M")
                            ModUtil.p_WriteElementString(writer, eProv.NumeroProcesoSeleccion, "cbc:Value", "NumeroProcesoSeleccion", "M")
                            writer.WriteEndElement()

                        End If

                        If eProv.NumeroContrato <> "" Then

                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "5003", "cbc:ID", "NumeroContrato", "M")
                            ModUtil.p_WriteElementString(writer, eProv.NumeroContrato, "cbc:Value", "NumeroContrato", "M")
                            writer.WriteEndElement()
                        End If

                    Next
                End If
            End If

            'Comercialización
            If (Not comprobante.Comercializacion Is Nothing) Then
                ' Each commercialisation entry adds up to five properties, with fixed IDs 6000 to
                ' 6004, one for each non-empty field, in the order written below.
                If (comprobante.Comercializacion.Count > 0) Then

                    For Each eComer As ENComercializacion In comprobante.Comercializacion
                        If eComer.CodigoConcesionMinera <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "6000", "cbc:ID", "CodigoConcesionMinera", "M")
                            ModUtil.p_WriteElementString(writer, eComer.CodigoConcesionMinera, "cbc:Value", "CodigoConcesionMinera", "M")
                            writer.WriteEndElement()
                        End If
                        If eComer.NroDeclaracionCompromiso <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "6001", "cbc:ID", "NroDeclaracionCompromiso", "M")
                            ModUtil.p_WriteElementString(writer, eComer.NroDeclaracionCompromiso, "cbc:Value", "NroDeclaracionCompromiso", "M")
                            writer.WriteEndElement()
                        End If
                        If eComer.NroRegistroEspecial <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "6002", "cbc:ID", "NroRegistroEspecial", "M")
                            ModUtil.p_WriteElementString(writer, eComer.NroRegistroEspecial, "cbc:Value", "NroRegistroEspecial", "M")
                            writer.WriteEndElement()
                        End If
                        If eComer.NroResolucionAutoriza <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "6003", "cbc:ID", "NroResolucionAutoriza", "M")
                            ModUtil.p_WriteElementString(writer, eComer.NroResolucionAutoriza, "cbc:Value", "NroResolucionAutoriza", "M")
                            writer.WriteEndElement()
                        End If
                        ' This is the last property of the method, so the output ends with the
                        ' commercialisation block when that list has data.
                        If eComer.LeyMineral <> "" Then
                            writer.WriteStartElement("sac:AdditionalProperty")
                            ModUtil.p_WriteElementString(writer, "6004", "cbc:ID", "LeyMineral", "M")
                            ModUtil.p_WriteElementString(writer, eComer.LeyMineral, "cbc:Value", "LeyMineral", "M")
                            writer.WriteEndElement()
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any exception, including one thrown by the writer or by a null reference, is
            ' replaced by a plain Exception whose message has the form
            ' "|Proc;p_Genera_DatosComprobante_Detraccion Motivo;" followed by the original
            ' message. The original is not attached as an inner exception, so its type and stack
            ' trace are lost. Elements already opened on the writer stay open.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub
End Class

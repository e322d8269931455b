' Writes optional sections of a UBL-style electronic invoice onto an XmlTextWriter that the caller
' has already positioned. The first section is an extension block with notes, consignees, line
' discounts and charges, payment terms, totals and invoice type. The second is an extension
' listing secondary vehicles and drivers, and the third is the buyer's identification. Each method
' reads an ENComprobante, decides from its contents whether anything needs writing, and opens and
' closes its own elements. Leaf values go through the class helpers p_WriteElementString,
' p_WriteCData, p_WriteAtributotString and p_WriteValues, and blank checks go through
' p_ValidaNuloVacio and p_ValidaNuloVacio_Cadena. Any failure is rethrown as an Exception whose
' message is "|Proc;", the method name, " Motivo;" and the original message.
Imports System.Xml
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class GeneraXML_2_1


   

#Region "Proceso para generar XML."


    ''' <summary>
    ''' Writes one ext:UBLExtension holding evdaria:AdditionalInformationDocument when the invoice
    ''' carries any of these: glosa, multiglosa note, consignee, receptor telephone, line discount
    ''' or charge, payment-term row, notification, positive global discount, positive total charge
    ''' or non-blank guide type. Otherwise nothing is written. It first scans the document into
    ''' Tiene* flags. It then writes the children in a fixed order: Notes, Consignee, DocumentLine,
    ''' PaymentMeans, LegalMonetaryTotal, InvoiceType and the notification data.
    ''' </summary>
    Private Sub p_Genera_Notas(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)           
        ' _strGrupo is a class field that p_Genera_InformacionGuiaSecundario also sets. It is
        ' assigned first so the catch block reports this method's name.
        _strGrupo = "p_Genera_Notas"
        Try
            Dim ListNotas As New List(Of String)
            Dim ValidoElementoNote As Boolean = True

            Dim writer2 As XmlTextWriter
            Dim TieneDescuento As Boolean = False
            ' Only the presence of a discount or charge matters here, so the scan stops at the
            ' first line whose DescuentoCargoDetalleIGV has at least one entry.
            If comprobante.ComprobanteDetalle IsNot Nothing Then
                Dim iCont = comprobante.ComprobanteDetalle.Count - 1
                For in_indice = 0 To iCont
                    If comprobante.ComprobanteDetalle(in_indice).DescuentoCargoDetalleIGV IsNot Nothing Then
                        If comprobante.ComprobanteDetalle(in_indice).DescuentoCargoDetalleIGV.Count > 0 Then
                            TieneDescuento = True
                            Exit For
                        End If
                    End If
                Next
            End If

            If comprobante.Multiglosa IsNot Nothing Then
                If comprobante.Multiglosa.Count > 0 Then
                    ' Blank multiglosa entries are dropped up front. A list holding only empty
                    ' strings therefore leaves ListNotas empty and does not by itself open the
                    ' extension.
                    ListNotas = comprobante.Multiglosa.Where(Function(ePar) p_ValidaNuloVacio_Cadena(ePar)).ToList
                End If
            End If

            Dim TieneConsignatario As Boolean = False

            If comprobante.Consignatario IsNot Nothing Then
                If comprobante.Consignatario.Count > 0 Then
                    TieneConsignatario = True
                End If
            End If

            ' ValidoElementoNote stays True only when there are no usable multiglosa notes. The
            ' trigger condition below tests it as the "no notes" part.
            If ListNotas.Count > 0 Then
                ValidoElementoNote = False
            End If

            Dim TieneTrasladistaTelefono As Boolean = False

            ' Only the first receptor's Telefono is examined. The flag only feeds the trigger
            ' condition; this method writes no element for it.
            If comprobante.Receptor IsNot Nothing Then
                If comprobante.Receptor.Count >= 1 Then
                    If p_ValidaNuloVacio_Cadena(comprobante.Receptor(0).Telefono) Then
                        TieneTrasladistaTelefono = True
                    End If
                End If
            End If

            Dim TieneDescuentoGlobal As Boolean = False

            ' Only strictly positive amounts count. A zero or negative DescuentoGlobal or
            ' TotalCargo is treated as absent and produces no total element.
            If comprobante.DescuentoGlobal > 0 Then
                TieneDescuentoGlobal = True
            End If

            Dim TieneTotalCargo As Boolean = False

            If comprobante.TotalCargo > 0 Then
                TieneTotalCargo = True
            End If

            Dim TieneNotificacion As Boolean = False

            ' Notificacion entries only decide whether the block opens. Their content is written
            ' afterwards by p_Genera_DatosNotificacion.
            If comprobante.Notificacion IsNot Nothing AndAlso comprobante.Notificacion.Count > 0 Then
                TieneNotificacion = True
            End If

            Dim TieneInfoAdicional As Boolean = False
            ' A null InformacionAdicional leaves the flag False. Otherwise a non-blank TipoGuia
            ' alone opens the block through the OrElse branch below.
            If comprobante.InformacionAdicional IsNot Nothing Then
                TieneInfoAdicional = p_ValidaNuloVacio_Cadena(comprobante.InformacionAdicional.TipoGuia)
            End If

            ' The inner expression is True only when every source is empty, so its negation means
            ' there is something to write. Example: with no glosa, no notes, no consignee, no
            ' discounts, zero payment-term rows and no totals, TipoGuia = "1" still writes the
            ' block through TieneInfoAdicional. Because AndAlso short-circuits, the payment-term
            ' row count is read only when all earlier checks found nothing.
            If Not (Not p_ValidaNuloVacio_Cadena(comprobante.Glosa) _
                  AndAlso ValidoElementoNote <> False _
                  AndAlso Not TieneTrasladistaTelefono _
                  AndAlso Not TieneConsignatario _
                  AndAlso Not TieneDescuento _
                   AndAlso comprobante.dtTerminosFormaPago.Rows.Count <= 0 _
                    AndAlso Not TieneNotificacion _
                    AndAlso Not TieneDescuentoGlobal _
                    AndAlso Not TieneTotalCargo) OrElse TieneInfoAdicional Then
                ' writer2 refers to the same writer object. Elements opened on writer2 and values
                ' written by helpers through writer therefore land in one stream, in call order.
                writer2 = writer

                writer2.WriteStartElement("ext:UBLExtension")
                writer2.WriteStartElement("ext:ExtensionContent")
                writer2.WriteStartElement("evdaria:AdditionalInformationDocument")

                'Multiglosa
                If p_ValidaNuloVacio_Cadena(comprobante.Glosa) OrElse ListNotas.Count > 0 Then
                    writer2.WriteStartElement("evdaria:Notes")
                    If p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
                        writer2.WriteStartElement("evdaria:Note")
                        p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
                        writer2.WriteEndElement()
                    End If
                    For Each note As String In ListNotas
                        If p_ValidaNuloVacio_Cadena(note) Then
                            writer2.WriteStartElement("evdaria:Note")
                            p_WriteCData(writer, note, "Glosa", "C")
                            writer2.WriteEndElement()
                        End If
                    Next
                    writer2.WriteEndElement()
                End If
                'consignatario
                If TieneConsignatario Then
                    Dim iCont = comprobante.Consignatario.Count - 1
                    For in_indice As Integer = 0 To iCont
                        ' Inside each evdaria:Consignee the order is Party/PostalAddress, then
                        ' PartyLegalEntity, ID, Name and Telephone.
                        Dim oENComprobanteConsignatario As ENConsignatario = comprobante.Consignatario(in_indice)

                        writer2.WriteStartElement("evdaria:Consignee")
                        ' PostalAddress is opened only if at least one address field is set, so a
                        ' consignee with just a name gets no empty Party element. Or evaluates
                        ' every operand, whereas OrElse stops at the first True.
                        If p_ValidaNuloVacio(oENComprobanteConsignatario.Ubigeo) _
                            Or p_ValidaNuloVacio(oENComprobanteConsignatario.Direccion) _
                            Or p_ValidaNuloVacio(oENComprobanteConsignatario.Urbanizacion) _
                            Or p_ValidaNuloVacio(oENComprobanteConsignatario.Provincia) _
                            Or p_ValidaNuloVacio(oENComprobanteConsignatario.Departamento) _
                            Or p_ValidaNuloVacio(oENComprobanteConsignatario.Distrito) _
                            Or p_ValidaNuloVacio(oENComprobanteConsignatario.CodigoPais) Then
                            writer2.WriteStartElement("evdaria:Party")
                            writer2.WriteStartElement("evdaria:PostalAddress")
                            If p_ValidaNuloVacio(oENComprobanteConsignatario.Ubigeo) Then
                                p_WriteElementString(writer, oENComprobanteConsignatario.Ubigeo, "cbc:ID", "Ubigeo", "C")
                            End If
                            If p_ValidaNuloVacio(oENComprobanteConsignatario.Direccion) Then
                                p_WriteElementString(writer, oENComprobanteConsignatario.Direccion, "cbc:StreetName", "MonedaOrigen", "C")
                            End If
                            'Urbanizacion
                            If p_ValidaNuloVacio_Cadena(oENComprobanteConsignatario.Urbanizacion) Then
                                writer2.WriteStartElement("cbc:CitySubdivisionName")
                                p_WriteCData(writer, oENComprobanteConsignatario.Urbanizacion, "Urbanizacion", "C")
                                writer2.WriteEndElement()
                            End If
                            If p_ValidaNuloVacio(oENComprobanteConsignatario.Provincia) Then
                                p_WriteElementString(writer, oENComprobanteConsignatario.Provincia, "cbc:CityName", "Provincia", "C")
                            End If
                            If p_ValidaNuloVacio(oENComprobanteConsignatario.Departamento) Then
                                p_WriteElementString(writer, oENComprobanteConsignatario.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                            End If
                            If p_ValidaNuloVacio(oENComprobanteConsignatario.Distrito) Then
                                p_WriteElementString(writer, oENComprobanteConsignatario.Distrito, "cbc:District", "Distrito", "C")
                            End If
                            If p_ValidaNuloVacio(oENComprobanteConsignatario.CodigoPais) Then
                                p_WriteElementString(writer, oENComprobanteConsignatario.CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                            End If
                            ' Closes PostalAddress, then Party.
                            writer2.WriteEndElement()
                            writer2.WriteEndElement()
                        End If
                        ' The legal name is passed with mode "M", while the other consignee values
                        ' use "C".
                        If p_ValidaNuloVacio(oENComprobanteConsignatario.RazonSocial) Then
                            writer2.WriteStartElement("cac:PartyLegalEntity")
                            writer2.WriteStartElement("cbc:RegistrationName")
                            p_WriteCData(writer, oENComprobanteConsignatario.RazonSocial, "RazonSocial", "M")
                            writer2.WriteEndElement()
                            writer2.WriteEndElement()
                        End If
                        If p_ValidaNuloVacio(oENComprobanteConsignatario.Codigo) Then
                            p_WriteElementString(writer, oENComprobanteConsignatario.Codigo, "cbc:ID", "Codigo", "C")
                        End If
                        If p_ValidaNuloVacio(oENComprobanteConsignatario.Nombre) Then
                            p_WriteElementString(writer, oENComprobanteConsignatario.Nombre, "cbc:Name", "Nombre", "C")
                        End If
                        If p_ValidaNuloVacio(oENComprobanteConsignatario.Telefono) Then
                            p_WriteElementString(writer, oENComprobanteConsignatario.Telefono, "cbc:Telephone", "Telefono", "C")
                        End If
                        ' Closes this evdaria:Consignee. One is written for each entry, so an
                        ' entry whose fields are all blank yields an empty Consignee element.
                        writer2.WriteEndElement()
                    Next
                End If

                'Descuento
                If comprobante.ComprobanteDetalle IsNot Nothing Then
                    ' Lines are visited in list order. The TieneDescuento scan above only decided
                    ' whether the block opens.
                    For Each ComprobanteDetalle As ENComprobanteDetalle In comprobante.ComprobanteDetalle
                        If ComprobanteDetalle.DescuentoCargoDetalleIGV IsNot Nothing Then
                            ' One evdaria:DocumentLine is written per discount or charge, each
                            ' repeating the line's Item as evdaria:ID. A line with two entries yields
                            ' two DocumentLine elements with the same ID.
                            For Each oENDescuentoCargoDetalleIGV As ENDescuentoCargoDetalleIGV In ComprobanteDetalle.DescuentoCargoDetalleIGV
                                writer2.WriteStartElement("evdaria:DocumentLine")

                                ' The line's Item is written unchanged as evdaria:ID. It is the
                                ' only link from a DocumentLine back to its invoice line.
                                p_WriteElementString(writer, ComprobanteDetalle.Item, "evdaria:ID", "Indicador", "C")

                                'Price o precio unitario del producto
                                writer2.WriteStartElement("evdaria:Price")
                                writer2.WriteStartElement("evdaria:AllowanceCharge")
                                ' Indicador 1 writes "true". Any other value, such as 0 or 2,
                                ' writes "false".
                                If oENDescuentoCargoDetalleIGV.Indicador = 1 Then
                                    p_WriteElementString(writer, "true", "evdaria:ChargeIndicator", "Indicador", "C")

                                Else
                                    p_WriteElementString(writer, "false", "evdaria:ChargeIndicator", "Indicador", "C")
                                End If
                                ' Porcentaje is optional: zero or a negative value omits
                                ' MultiplierFactorNumeric. A positive value is passed through
                                ' without rounding.
                                If oENDescuentoCargoDetalleIGV.Porcentaje > 0 Then
                                    p_WriteElementString(writer, oENDescuentoCargoDetalleIGV.Porcentaje, "evdaria:MultiplierFactorNumeric", "Porcentaje", "C")
                                End If
                                ' Zero amounts are still written as "0.00"; only negative amounts
                                ' leave out evdaria:Amount.
                                If oENDescuentoCargoDetalleIGV.Monto >= 0 Then
                                    writer2.WriteStartElement("evdaria:Amount")

                                    ' currencyID is added before the value because XmlTextWriter
                                    ' accepts attributes on an element only before its content.
                                    ' The invoice-level Moneda is used for every line.
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")


                                    ' The amount is rounded to two places, then formatted with at
                                    ' least one integer digit. For example, 7 gives "7.00", 0.5
                                    ' gives "0.50" and 12.3 gives "12.30".
                                    p_WriteValues(writer, Math.Round(oENDescuentoCargoDetalleIGV.Monto, 2).ToString("#0.00"), "Monto", "C")
                                    writer2.WriteEndElement()
                                End If
                                ' Closes AllowanceCharge, Price and DocumentLine, in that order.
                                writer2.WriteEndElement()
                                writer2.WriteEndElement()
                                writer2.WriteEndElement()
                            Next
                        End If
                    Next
                End If

                ' Each DataTable row can become one evdaria:PaymentMeans. The columns read below
                ' must exist in the table; a missing column throws, and the catch block reports
                ' it.
                If Not comprobante.dtTerminosFormaPago Is Nothing Then
                    For i = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                        ' A row is skipped only when all listed columns are blank,
                        ' FechaVencimiento is not a date, and CodigoBanco is blank too. Example:
                        ' for a row whose only value is CodigoBanco, the inner test is True and
                        ' its negation False, yet the OrElse still writes it.
                        If Not (comprobante.dtTerminosFormaPago.Rows(i).Item("DiasVencimiento").ToString() = "" AndAlso _
                                    IsDate(comprobante.dtTerminosFormaPago.Rows(i).Item("FechaVencimiento")) = False AndAlso _
                                    comprobante.dtTerminosFormaPago.Rows(i).Item("Nota").ToString() = "" AndAlso _
                                    comprobante.dtTerminosFormaPago.Rows(i).Item("NotaInstruccion").ToString() = "" AndAlso _
                                    comprobante.dtTerminosFormaPago.Rows(i).Item("NumerodeCheque").ToString() = "" AndAlso _
                                    comprobante.dtTerminosFormaPago.Rows(i).Item("Monto").ToString() = "" AndAlso _
                                    comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoFormaPago").ToString() = "" AndAlso _
                                    comprobante.dtTerminosFormaPago.Rows(i).Item("NombreBanco").ToString() = "" _
                                    ) OrElse comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoBanco").ToString() <> "" Then
                            writer2.WriteStartElement("evdaria:PaymentMeans")
                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoFormaPago").ToString()) Then
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoFormaPago").ToString(), "evdaria:PaymentMeansCode", "CodigoFormaPago", "C")
                            End If
                            ' DiasVencimiento, Nota and NumerodeCheque reach p_WriteElementString
                            ' without a blank check. That helper therefore decides whether an
                            ' empty value still produces an element.
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("DiasVencimiento").ToString(), "evdaria:PaymentDueDay", "DiasVencimiento", "C")
                            ' FechaVencimiento must parse as a date. DateTime.MinValue, which
                            ' formats as "0001-01-01", is skipped, and any other date is written
                            ' in yyyy-MM-dd form.
                            If IsDate(comprobante.dtTerminosFormaPago.Rows(i).Item("FechaVencimiento").ToString()) Then
                                If CDate(comprobante.dtTerminosFormaPago.Rows(i).Item("FechaVencimiento")).ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                    p_WriteElementString(writer, CDate(comprobante.dtTerminosFormaPago.Rows(i).Item("FechaVencimiento")).ToString("yyyy-MM-dd"), "evdaria:PaymentDueDate", "FechaVencimiento", "C")
                                End If
                            End If
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("Nota").ToString(), "evdaria:Note", "Nota", "C")
                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("NotaInstruccion").ToString()) Then
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("NotaInstruccion").ToString(), "evdaria:InstitutionNote", "NotaInstruccion", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoBanco").ToString()) Then
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("CodigoBanco").ToString(), "evdaria:FinancialInstitutionID", "CodigoBanco", "C")
                            End If
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("NumerodeCheque").ToString(), "evdaria:PaymentNote", "NumerodeCheque", "C")

                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("Monto").ToString()) Then
                                ' evdaria:Amount needs both Monto and Moneda. Monto is written as its
                                ' stored string, without the two-decimal rounding used for line
                                ' amounts.
                                If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("Monto").ToString()) And _
                                       p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("Moneda").ToString()) Then

                                    writer2.WriteStartElement("evdaria:Amount")

                                    ' Moneda here comes from the row, not from the invoice, so
                                    ' each payment term can carry its own currency. The attribute
                                    ' is written before the value, as for line amounts.
                                    p_WriteAtributotString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("Moneda").ToString(), "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("Monto").ToString(), "Monto", "C")
                                    writer2.WriteEndElement()
                                End If
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(i).Item("NombreBanco").ToString()) Then
                                p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(i).Item("NombreBanco").ToString(), "evdaria:FinancialInstitutionName", "NombreBanco", "C")
                            End If
                            ' Closes PaymentMeans.
                            writer2.WriteEndElement()
                        End If
                    Next
                End If

                ' LegalMonetaryTotal appears only when a global discount or a total charge is
                ' positive. Each child is then written only when its own flag is set.
                If HayUnVerdadero(TieneDescuentoGlobal, TieneTotalCargo) Then
                    writer2.WriteStartElement("evdaria:LegalMonetaryTotal")
                    If TieneDescuentoGlobal Then
                        writer2.WriteStartElement("evdaria:AllowanceTotalAmount")

                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ' Uses the same two-decimal rounding and "#0.00" format as line amounts,
                        ' so 150 is written as "150.00".
                        p_WriteValues(writer, Math.Round(comprobante.DescuentoGlobal, 2).ToString("#0.00"), "TotalDescuento", "C")
                        writer2.WriteEndElement()
                    End If
                    If TieneTotalCargo Then
                        writer2.WriteStartElement("evdaria:ChargeTotalAmount")

                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(comprobante.TotalCargo, 2).ToString("#0.00"), "TotalCargo", "C")
                        writer2.WriteEndElement()
                    End If
                    writer2.WriteEndElement()
                End If

                If TieneInfoAdicional Then
                    ' The ID attribute is the fixed text "001". The value is "true" only when
                    ' TipoGuia is exactly "1", so "01" or " 1" give "false".
                    writer2.WriteStartElement("evdaria:InvoiceType")

                    p_WriteAtributotString(writer, "001", "ID", "TipoGuiaID", "M")
                    p_WriteValues(writer, IIf(comprobante.InformacionAdicional.TipoGuia = "1", "true", "false"), "TipoGuia", "M")
                    writer2.WriteEndElement()
                End If

                '^GenerarDatosNotificación
                p_Genera_DatosNotificacion(writer, comprobante)

                ' Closes AdditionalInformationDocument, ExtensionContent and UBLExtension. By this
                ' point p_Genera_DatosNotificacion has written its part inside the first of these.
                writer2.WriteEndElement()
                writer2.WriteEndElement()
                writer2.WriteEndElement()
                writer2 = Nothing
            End If

        Catch ex As Exception
            ' Wraps any failure in a new Exception whose message is "|Proc;", the current
            ' _strGrupo, " Motivo;" and the original message. The original exception is not
            ' attached as InnerException.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a separate ext:UBLExtension with evdaria:AdditionalInformationInvoice, listing
    ''' secondary vehicles and drivers from InformacionGuia.Secundarios. Nothing is written when
    ''' InformacionGuia or Secundarios is Nothing, or when no entry passes the plate-or-document
    ''' filter.
    ''' </summary>
    Private Sub p_Genera_InformacionGuiaSecundario(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_InformacionGuiaSecundario"
        Try
            If comprobante.InformacionGuia IsNot Nothing Then
                If comprobante.InformacionGuia.Secundarios IsNot Nothing Then
                    Dim secundarioNotEmpty As New List(Of ENSecundarios)
                    Dim secundarioEmpty As Boolean = True
                    ' Only this filtered list's count is used, to decide whether the extension
                    ' opens. The loop below walks the full list.
                    secundarioNotEmpty = comprobante.InformacionGuia.Secundarios.Where(Function(ePar) p_ValidaNuloVacio(ePar.VehiculoPlaca) OrElse p_ValidaNuloVacio(ePar.NumeroDocumento)).ToList
                    If secundarioNotEmpty.Count > 0 Then
                        secundarioEmpty = False
                    End If

                    Dim writer2 As XmlTextWriter

                    writer2 = writer

                    If Not secundarioEmpty Then
                        writer2.WriteStartElement("ext:UBLExtension")
                        writer2.WriteStartElement("ext:ExtensionContent")
                        writer2.WriteStartElement("evdaria:AdditionalInformationInvoice")
                        Dim iCont = comprobante.InformacionGuia.Secundarios.Count - 1
                        For in_indice = 0 To iCont
                            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Secundarios(in_indice).VehiculoPlaca) OrElse _
                               p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Secundarios(in_indice).NumeroDocumento) Then
                                writer2.WriteStartElement("evdaria:InformationRelationship")
                                ' evdaria:ID is the zero-based position in the full Secundarios
                                ' list, so skipped blank entries leave gaps. If entry 0 is blank
                                ' and entry 1 has a plate, the single InformationRelationship has
                                ' ID "1".
                                p_WriteElementString(writer, in_indice.ToString, "evdaria:ID", "posicion", "C")
                                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Secundarios(in_indice).VehiculoPlaca) Then
                                    p_WriteElementString(writer, comprobante.InformacionGuia.Secundarios(in_indice).VehiculoPlaca, "evdaria:TransportEquipmentID", "VehiculoPlaca", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Secundarios(in_indice).NumeroDocumento) Then
                                    writer2.WriteStartElement("evdaria:DriverPerson")
                                    ' NumeroDocumento is written as the driver's ID inside
                                    ' evdaria:DriverPerson.
                                    p_WriteElementString(writer, comprobante.InformacionGuia.Secundarios(in_indice).NumeroDocumento, "evdaria:ID", "VehiculoPlaca", "C")
                                    writer2.WriteEndElement()
                                End If
                                ' Closes this InformationRelationship. An entry with both a plate
                                ' and a document number gets TransportEquipmentID first, then
                                ' DriverPerson.
                                writer2.WriteEndElement()
                            End If
                        Next
                        ' Closes AdditionalInformationInvoice, ExtensionContent and UBLExtension.
                        writer2.WriteEndElement()
                        writer2.WriteEndElement()
                        writer2.WriteEndElement()
                    End If

                    ' Clears only the local alias; the caller's writer is not closed.
                    writer2 = Nothing
                End If
            End If
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:BuyerCustomerParty with the buyer's identification when Comprador is set and both
    ''' CodigoTipoDocumento and NumeroDocumento pass p_ValidaNuloVacio. Otherwise nothing is
    ''' written. Its error name is held in a local variable, so _strGrupo is left unchanged.
    ''' </summary>
    Private Sub p_Genera_DatosComprador(writer As XmlTextWriter, oENComprobante As ENComprobante)
        Dim strNomMetodo = "p_Genera_DatosComprador"
        Try
            Dim writer2 As XmlTextWriter
            writer2 = writer
            If oENComprobante.Comprador IsNot Nothing Then
                With oENComprobante.Comprador
                    If p_ValidaNuloVacio(.CodigoTipoDocumento) AndAlso
                        p_ValidaNuloVacio(.NumeroDocumento) Then
                        writer2.WriteStartElement("cac:BuyerCustomerParty")
                        writer2.WriteStartElement("cac:Party")
                        writer2.WriteStartElement("cac:PartyIdentification")
                        ' All four attributes are added before NumeroDocumento is written as the
                        ' element's text, since XmlTextWriter accepts attributes only before
                        ' content. schemeID carries the document type code; schemeName,
                        ' schemeAgencyName and schemeURI are fixed texts.
                        writer2.WriteStartElement("cbc:ID")
                        p_WriteAtributotString(writer, .CodigoTipoDocumento, "schemeID", "TipoDocumento", "C")
                        p_WriteAtributotString(writer, "Documento de Identidad", "schemeName", "Documento identidad", "C")
                        p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "C")
                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06", "schemeURI", "schemeURI", "C")
                        p_WriteValues(writer, .NumeroDocumento, "NumeroDocumento", "C")
                        ' Closes cbc:ID, PartyIdentification, Party and BuyerCustomerParty, in
                        ' that order.
                        writer2.WriteEndElement()
                        writer2.WriteEndElement()
                        writer2.WriteEndElement()
                        writer2.WriteEndElement()
                    End If
                End With
            End If
            writer2 = Nothing
        Catch ex As Exception
            Throw New Exception("|Proc;" & strNomMetodo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as any argument is True. It returns False when every argument is False
    ''' or when none is passed. Here it decides from two flags whether LegalMonetaryTotal is
    ''' written.
    ''' </summary>
    Private Function HayUnVerdadero(ParamArray opciones As Boolean()) As Boolean
        For Each untBool In opciones
            If untBool Then Return True
        Next
        Return False
    End Function

#End Region


    
End Class

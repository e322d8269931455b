' Writes header-level parts of a UBL-style electronic invoice into a shared XmlTextWriter. It
' covers an extension block of notes, consignees, per-line IGV allowances or charges, payment
' terms, global discount and charge totals and invoice type, plus item properties, additional
' monetary totals and tax subtotals. Each method opens and closes its own elements in balanced
' pairs, so the caller must have the writer positioned inside the right parent element. Values are
' written through the p_WriteElementString, p_WriteCData, p_WriteAtributotString and p_WriteValues
' helpers, which each take a label and a "C" or "M" flag. Amounts are formatted either with
' Math.Round to two decimals and "#0.00" or with ProcesaFactura.f_transformar_decimales.
Imports System.Xml
Imports System.Security
Imports Libreria.XML.Facturacion.ModUtil
Imports Libreria.XML.Facturacion.ENConstantes
Imports log4net
Imports log4net.Appender
Imports log4net.Layout

Partial Public Class GeneraBXML_2_1
#Region "ELEMENTOS CABECERA"


    ''' <summary>
    ''' Works in two passes over the comprobante. The first pass only sets flags saying which
    ''' optional sections have content. The second pass writes the ext:UBLExtension wrapper, and
    ''' only when at least one flag is set. Inside it the sections go in a fixed order: Notes,
    ''' Consignee, DocumentLine, PaymentMeans, LegalMonetaryTotal and InvoiceType.
    ''' </summary>
    Private Sub p_Genera_AdditionalInformationDocument(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        With writer
            ' Each flag is set once from the comprobante, and the writing blocks below test the
            ' same flags, so the wrapper condition and the emitted content stay consistent.
            Dim bGlosa As Boolean = False
            Dim bMultiGlosa As Boolean = False
            Dim bTerminosFormaPago As Boolean = False
            Dim bConsignatario As Boolean = False
            Dim bDetalle As Boolean = False

            Dim bTipoGuia As Boolean = False
            Dim bDescuentoGlobal As Boolean = False
            Dim bCargoGlobal As Boolean = False
            Dim bCargoIGV As Boolean = False


            ' Stops at the first detail line with a non-empty DescuentoCargoDetalleIGV list. For
            ' example, with three lines where only the second has one entry, the loop sets
            ' bCargoIGV at I = 1 and exits.
            If Not comprobante.ComprobanteDetalle Is Nothing Then
                For I As Integer = 0 To comprobante.ComprobanteDetalle.Count - 1
                    If Not comprobante.ComprobanteDetalle(I).DescuentoCargoDetalleIGV Is Nothing Then
                        If comprobante.ComprobanteDetalle(I).DescuentoCargoDetalleIGV.Count > 0 Then
                            bCargoIGV = True
                            Exit For
                        End If
                    End If
                Next
            End If


            ' A True result from p_ValidaNuloVacio_Cadena is treated throughout as the value being
            ' worth writing.
            If Not comprobante.Glosa Is Nothing Then
                If p_ValidaNuloVacio_Cadena(comprobante.Glosa) = True Then
                    bGlosa = True
                End If
            End If

            ' One qualifying entry is enough to set the flag. Blank entries are filtered again one
            ' by one when the notes are written.
            If Not comprobante.Multiglosa Is Nothing Then
                If comprobante.Multiglosa.Count > 0 Then
                    For Each strGlosa As String In comprobante.Multiglosa
                        If p_ValidaNuloVacio_Cadena(strGlosa) = True Then
                            bMultiGlosa = True
                        End If
                    Next
                End If
            End If

            ' Having rows only makes the section eligible; a row whose columns are all blank is
            ' still skipped in the writing loop.
            If Not comprobante.dtTerminosFormaPago Is Nothing Then
                If comprobante.dtTerminosFormaPago.Rows.Count > 0 Then
                    bTerminosFormaPago = True
                End If
            End If

            If Not comprobante.Consignatario Is Nothing Then
                If comprobante.Consignatario.Count > 0 Then
                    bConsignatario = True
                End If
            End If

            If Not comprobante.ComprobanteDetalle Is Nothing Then
                If comprobante.ComprobanteDetalle.Count > 0 Then
                    bDetalle = True
                End If
            End If


            ' Only strictly positive totals count, so zero or negative global discounts and
            ' charges produce no LegalMonetaryTotal.
            If comprobante.DescuentoGlobal > 0 Then
                bDescuentoGlobal = True
            End If

            If comprobante.TotalCargo > 0 Then
                bCargoGlobal = True
            End If

            ' This flag only records that TipoGuia has content; whether the written value is true
            ' or false is decided later by comparing it with "1".
            If Not comprobante.InformacionAdicional Is Nothing Then
                bTipoGuia = p_ValidaNuloVacio_Cadena(comprobante.InformacionAdicional.TipoGuia)
            End If


            ' bDetalle is not among these conditions. Detail lines produce output only through
            ' their IGV entries, which bCargoIGV already covers, so lines without such entries
            ' never open the wrapper.
            If HayUnVerdadero(bGlosa, bMultiGlosa, bTerminosFormaPago, bConsignatario, bDescuentoGlobal, bCargoGlobal, bTipoGuia, bCargoIGV) Then


                ' These three elements are closed by the three WriteEndElement calls at the end of
                ' the If block; any new section must be written between them.
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("evdaria:AdditionalInformationDocument")

                ' A single Notes container holds Glosa first and then each non-blank Multiglosa
                ' entry in list order, each as its own Note with CDATA content.
                If bGlosa Or bMultiGlosa Then
                    .WriteStartElement("evdaria:Notes")
                    If bGlosa = True Then
                        If p_ValidaNuloVacio_Cadena(comprobante.Glosa) = True Then
                            .WriteStartElement("evdaria:Note")
                            p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
                            .WriteEndElement()
                        End If
                    End If

                    If bMultiGlosa = True Then
                        For Each strGlosa As String In comprobante.Multiglosa
                            If p_ValidaNuloVacio_Cadena(strGlosa) = True Then
                                .WriteStartElement("evdaria:Note")
                                p_WriteCData(writer, strGlosa, "Glosa", "C")
                                .WriteEndElement()
                            End If
                        Next
                    End If


                    .WriteEndElement()
                End If

                ' One Consignee element is written for every entry, even when all of its fields
                ' are blank.
                If bConsignatario = True Then
                    For J As Integer = 0 To comprobante.Consignatario.Count - 1
                        Dim objConsignatario As ENConsignatario = comprobante.Consignatario(J)

                        .WriteStartElement("evdaria:Consignee")
                        ' Party and PostalAddress are opened only when at least one address field
                        ' passes p_ValidaNuloVacio, and each field inside is then written only if
                        ' it has content.
                        If p_ValidaNuloVacio(objConsignatario.Ubigeo) = True Or p_ValidaNuloVacio(objConsignatario.Direccion) = True Or p_ValidaNuloVacio(objConsignatario.Urbanizacion) = True Or p_ValidaNuloVacio(objConsignatario.Provincia) = True Or p_ValidaNuloVacio(objConsignatario.Departamento) = True Or p_ValidaNuloVacio(objConsignatario.Distrito) = True Or p_ValidaNuloVacio(objConsignatario.CodigoPais) = True Then
                            .WriteStartElement("evdaria:Party")
                            .WriteStartElement("evdaria:PostalAddress")
                            If p_ValidaNuloVacio(objConsignatario.Ubigeo) = True Then p_WriteElementString(writer, objConsignatario.Ubigeo, "cbc:ID", "Ubigeo", "C")
                            If p_ValidaNuloVacio(objConsignatario.Direccion) = True Then p_WriteElementString(writer, objConsignatario.Direccion, "cbc:StreetName", "MonedaOrigen", "C")
                            ' The urbanization goes as CDATA inside CitySubdivisionName rather
                            ' than through p_WriteElementString.
                            If p_ValidaNuloVacio_Cadena(objConsignatario.Urbanizacion) = True Then
                                .WriteStartElement("cbc:CitySubdivisionName")
                                p_WriteCData(writer, objConsignatario.Urbanizacion, "Urbanizacion", "C")
                                .WriteEndElement()
                            End If
                            If p_ValidaNuloVacio(objConsignatario.Provincia) = True Then p_WriteElementString(writer, objConsignatario.Provincia, "cbc:CityName", "Provincia", "C")
                            If p_ValidaNuloVacio(objConsignatario.Departamento) = True Then p_WriteElementString(writer, objConsignatario.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                            If p_ValidaNuloVacio(objConsignatario.Distrito) = True Then p_WriteElementString(writer, objConsignatario.Distrito, "cbc:District", "Distrito", "C")
                            If p_ValidaNuloVacio(objConsignatario.CodigoPais) = True Then p_WriteElementString(writer, objConsignatario.CodigoPais, "cbc:IdentificationCode", "CodigoPais", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If


                        ' The legal name, code, name and telephone are written directly under
                        ' Consignee after the optional Party block, whether or not an address was
                        ' written.
                        If p_ValidaNuloVacio(objConsignatario.RazonSocial) = True Then
                            .WriteStartElement("cac:PartyLegalEntity")
                            .WriteStartElement("cbc:RegistrationName")
                            p_WriteCData(writer, objConsignatario.RazonSocial, "RazonSocial", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        If p_ValidaNuloVacio(objConsignatario.Codigo) = True Then p_WriteElementString(writer, objConsignatario.Codigo, "cbc:ID", "Codigo", "C")
                        If p_ValidaNuloVacio(objConsignatario.Nombre) = True Then p_WriteElementString(writer, objConsignatario.Nombre, "cbc:Name", "Nombre", "C")
                        If p_ValidaNuloVacio(objConsignatario.Telefono) = True Then p_WriteElementString(writer, objConsignatario.Telefono, "cbc:Telephone", "Telefono", "C")
                        .WriteEndElement()
                    Next
                End If


                Dim objProcesaFactura As New ProcesaFactura
                If bDetalle = True Then
                    If Not comprobante.ComprobanteDetalle Is Nothing Then
                        ' Each IGV entry of a line becomes its own DocumentLine carrying the
                        ' line's Item number, so a line with two entries yields two DocumentLine
                        ' elements with the same ID.
                        For Each detalle As ENComprobanteDetalle In comprobante.ComprobanteDetalle

                            If Not detalle.DescuentoCargoDetalleIGV Is Nothing Then
                                For Each objIGV As ENDescuentoCargoDetalleIGV In detalle.DescuentoCargoDetalleIGV
                                    .WriteStartElement("evdaria:DocumentLine")
                                    p_WriteElementString(writer, CStr(detalle.Item), "evdaria:ID", "Indicador", "C")

                                    .WriteStartElement("evdaria:Price")

                                    .WriteStartElement("evdaria:AllowanceCharge")

                                    ' An Indicador of exactly 1 writes "true"; any other value,
                                    ' including 0 or 2, writes "false".
                                    If objIGV.Indicador = 1 Then
                                        p_WriteElementString(writer, "true", "evdaria:ChargeIndicator", "Indicador", "C")
                                    Else
                                        p_WriteElementString(writer, "false", "evdaria:ChargeIndicator", "Indicador", "C")
                                    End If
                                    ' The percentage is written only when positive, while the
                                    ' amount is written for any non-negative Monto, including
                                    ' zero.
                                    If objIGV.Porcentaje > 0 Then
                                        p_WriteElementString(writer, CStr(objIGV.Porcentaje), "evdaria:MultiplierFactorNumeric", "Porcentaje", "C")
                                    End If

                                    If objIGV.Monto >= 0 Then
                                        .WriteStartElement("evdaria:Amount")
                                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                                        ' Rounded to two decimals with a fixed two-digit format,
                                        ' so 3.14159 becomes "3.14" and 10.5 becomes "10.50".
                                        p_WriteValues(writer, Math.Round(objIGV.Monto, 2).ToString("#0.00"), "Monto", "C")
                                        .WriteEndElement()

                                    End If

                                    ' Closes AllowanceCharge, then Price, then DocumentLine, in
                                    ' that order.
                                    .WriteEndElement()

                                    .WriteEndElement()

                                    .WriteEndElement()
                                Next
                            End If
                        Next

                    End If
                End If

                If bTerminosFormaPago = True Then
                    ' A row is skipped when all nine checked columns are blank and
                    ' FechaVencimiento is not a date. The Moneda column is not part of this check.
                    For index As Integer = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                        If comprobante.dtTerminosFormaPago.Rows(index)("DiasVencimiento").ToString = "" _
                            AndAlso IsDate(comprobante.dtTerminosFormaPago.Rows(index)("FechaVencimiento")) = False _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(index)("Nota").ToString() = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(index)("NotaInstruccion").ToString = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(index)("NumerodeCheque").ToString = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(index)("Monto").ToString = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(index)("CodigoFormaPago").ToString() = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(index)("NombreBanco").ToString() = "" _
                            AndAlso comprobante.dtTerminosFormaPago.Rows(index)("CodigoBanco").ToString() = "" Then
                            Continue For
                        End If

                        .WriteStartElement("evdaria:PaymentMeans")
                        If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(index)("CodigoFormaPago").ToString) = True Then
                            .WriteStartElement("evdaria:PaymentMeansCode")
                            p_WriteValues(writer, comprobante.dtTerminosFormaPago.Rows(index)("CodigoFormaPago").ToString, "CodigoFormaPago", "M")
                            .WriteEndElement()
                        End If

                        ' PaymentDueDay, Note and PaymentNote are passed to the helper even when
                        ' the column text is empty, whereas the bank code and bank name are
                        ' written only when non-empty.
                        p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(index)("DiasVencimiento").ToString, "evdaria:PaymentDueDay", "DiasVencimiento", "C")
                        Dim sFechaVencimiento = comprobante.dtTerminosFormaPago.Rows(index)("FechaVencimiento").ToString
                        ' The due date is written as yyyy-MM-dd only when it parses as a date and
                        ' is not the minimum date 0001-01-01, which is treated as having no date.
                        If IsDate(comprobante.dtTerminosFormaPago.Rows(index)("FechaVencimiento").ToString) = True Then
                            If CDate(comprobante.dtTerminosFormaPago.Rows(index)("FechaVencimiento")).ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, CDate(comprobante.dtTerminosFormaPago.Rows(index)("FechaVencimiento")).ToString("yyyy-MM-dd"), "evdaria:PaymentDueDate", "FechaVencimiento", "C")
                        End If
                        p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(index)("Nota").ToString(), "evdaria:Note", "Nota", "C")
                        If Not comprobante.dtTerminosFormaPago.Rows(index)("NotaInstruccion") Is Nothing Then
                            p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(index)("NotaInstruccion").ToString(), "evdaria:InstitutionNote", "NotaInstruccion", "C")
                        End If

                        If comprobante.dtTerminosFormaPago.Rows(index)("CodigoBanco").ToString <> "" Then p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(index)("CodigoBanco").ToString(), "evdaria:FinancialInstitutionID", "CodigoBanco", "C")
                        p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(index)("NumerodeCheque").ToString(), "evdaria:PaymentNote", "NumerodeCheque", "C")

                        ' Amount needs both Monto and Moneda to have content. Monto is written as
                        ' the raw column text, without the rounding applied to the other amounts.
                        If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(index)("Monto").ToString()) = True Then
                            If p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(index)("Monto").ToString()) And p_ValidaNuloVacio_Cadena(comprobante.dtTerminosFormaPago.Rows(index)("Moneda").ToString()) Then
                                .WriteStartElement("evdaria:Amount")
                                p_WriteAtributotString(writer, comprobante.dtTerminosFormaPago.Rows(index)("Moneda").ToString, "currencyID", "CodigoMoneda", "M")
                                p_WriteValues(writer, comprobante.dtTerminosFormaPago.Rows(index)("Monto").ToString, "Monto", "C")
                                .WriteEndElement()
                            End If
                        End If

                        If comprobante.dtTerminosFormaPago.Rows(index)("NombreBanco").ToString <> "" Then p_WriteElementString(writer, comprobante.dtTerminosFormaPago.Rows(index)("NombreBanco").ToString(), "evdaria:FinancialInstitutionName", "NombreBanco", "C")

                        .WriteEndElement()
                    Next
                End If

                'Descuento/Cargo Global
                If HayUnVerdadero(bDescuentoGlobal, bCargoGlobal) Then
                    .WriteStartElement("evdaria:LegalMonetaryTotal")
                    If bDescuentoGlobal Then
                        .WriteStartElement("evdaria:AllowanceTotalAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(comprobante.DescuentoGlobal, 2).ToString("#0.00"), "TotalDescuento", "C")
                        .WriteEndElement()
                    End If
                    If bCargoGlobal Then
                        .WriteStartElement("evdaria:ChargeTotalAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        p_WriteValues(writer, Math.Round(comprobante.TotalCargo, 2).ToString("#0.00"), "TotalCargo", "C")
                        .WriteEndElement()
                    End If
                    .WriteEndElement()
                End If

                'Tipo Guia

                If bTipoGuia Then

                    ' The ID attribute is fixed at "001". The text is "true" only when TipoGuia is
                    ' exactly "1", so values such as "01" or "2" give "false".
                    .WriteStartElement("evdaria:InvoiceType")
                    p_WriteAtributotString(writer, "001", "ID", "TipoGuiaID", "M")
                    p_WriteValues(writer, CStr(IIf(comprobante.InformacionAdicional.TipoGuia = "1", "true", "false")), "TipoGuia", "M")
                    .WriteEndElement()
                End If

                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End If

        End With
    End Sub

    ''' <summary>
    ''' Returns True at the first True argument; with no arguments, or all False, it returns False.
    ''' </summary>
    Private Function HayUnVerdadero(ParamArray opciones As Boolean()) As Boolean
        For Each opcion As Boolean In opciones
            If opcion Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes one AdditionalItemProperty containing Name, a NameCode tagged with catalog 55 list
    ''' attributes, and a plain cbc:Value. The descripcionValor argument is used only as the label
    ''' passed to the helper.
    ''' </summary>
    Private Sub p_Genera_AdditionalItemProperty(ByRef writer As XmlTextWriter, descripcion As String, nameCode As String, valor As String, descripcionValor As String)
        With writer
            .WriteStartElement("cac:AdditionalItemProperty")
            p_WriteElementString(writer, descripcion, "cbc:Name", "Descripción", "C")
            .WriteStartElement("cbc:NameCode")
            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "C")
            p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "C")
            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "C")
            p_WriteValues(writer, nameCode, "NameCode", "C")
            .WriteEndElement()

            p_WriteElementString(writer, valor, "cbc:Value", descripcionValor, "C")
            .WriteEndElement()
        End With
    End Sub

    ''' <summary>
    ''' Works like the other overload, but the value is placed inside a cac:UsabilityPeriod element
    ''' instead of cbc:Value. tagFechaHora serves both as that element's name and as its label.
    ''' </summary>
    Private Sub p_Genera_AdditionalItemProperty(ByRef writer As XmlTextWriter, descripcion As String, nameCode As String, valor As String, descripcionValor As String, tagFechaHora As String)
        With writer
            .WriteStartElement("cac:AdditionalItemProperty")
            p_WriteElementString(writer, descripcion, "cbc:Name", "Descripción", "C")
            .WriteStartElement("cbc:NameCode")
            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "C")
            p_WriteAtributotString(writer, "Propiedad del item", "listName", "listName", "C")
            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55", "listURI", "listURI", "C")
            p_WriteValues(writer, nameCode, "NameCode", "C")
            .WriteEndElement()
            .WriteStartElement("cac:UsabilityPeriod")
            p_WriteElementString(writer, valor, tagFechaHora, tagFechaHora, "C")
            .WriteEndElement()
            .WriteEndElement()
        End With
    End Sub


    ''' <summary>
    ''' Writes nothing when MontosTotales is Nothing. Otherwise it writes an AdditionalMonetaryTotal
    ''' with ID 1001 for Gravado and one with ID 1004 for Gratuito, each only when that part exists.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_MontosTotales(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        Dim objProcesaFactura As New ProcesaFactura
        With writer
            If comprobante.MontosTotales Is Nothing Then Exit Sub

            If Not comprobante.MontosTotales.Gravado Is Nothing Then
                ' The >= 0 test lets a zero total still be written, while a negative total is
                ' omitted.
                If comprobante.MontosTotales.Gravado.Total >= 0 Then
                    .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                    p_WriteElementString(writer, "1001", "evdaria:ID", "Gravado", "M")

                    .WriteStartElement("evdaria:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                    ' The total is converted with CDec and formatted by f_transformar_decimales
                    ' before being written as the PayableAmount text.
                    p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(CDec(comprobante.MontosTotales.Gravado.Total)), "Gravado", "M")
                    .WriteEndElement()

                    .WriteEndElement()
                End If
            End If
            If Not comprobante.MontosTotales.Gratuito Is Nothing Then
                If comprobante.MontosTotales.Gratuito.Total >= 0 Then
                    .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                    p_WriteElementString(writer, "1004", "evdaria:ID", "Gravado", "M")

                    .WriteStartElement("evdaria:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                    p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(CDec(comprobante.MontosTotales.Gratuito.Total)), "Gravado", "M")
                    .WriteEndElement()

                    .WriteEndElement()
                End If
            End If
        End With
    End Sub


    ''' <summary>
    ''' Writes one TaxSubtotal with TaxableAmount, TaxAmount, an optional Percent and a
    ''' TaxCategory/TaxScheme identifying the tax. The caller's cBase, cValorImpuesto and
    ''' cPorcentaje flags are passed to the helpers unchanged.
    ''' </summary>
    Private Sub p_Genera_SubTotal(ByRef writer As XmlTextWriter, id As String, name As String, typeCode As String, moneda As String, valorImpuesto As Double, cValorImpuesto As String, base As Double, cBase As String, bPorcentaje As Boolean, porcentaje As Double, cPorcentaje As String)
        Dim objProcesaFactura As New ProcesaFactura
        With writer
            .WriteStartElement("cac:TaxSubtotal")
            .WriteStartElement("cbc:TaxableAmount")
            p_WriteAtributotString(writer, moneda, "currencyID", "Moneda", "M")
            ' Both amounts carry the same currency attribute and are converted with CDec, then
            ' formatted by f_transformar_decimales.
            p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(CDec(base)), "Base", cBase)


            .WriteEndElement()
            .WriteStartElement("cbc:TaxAmount")
            p_WriteAtributotString(writer, moneda, "currencyID", "Moneda", "M")
            p_WriteValues(writer, objProcesaFactura.f_transformar_decimales(CDec(valorImpuesto)), "ValorImpuesto", cValorImpuesto)
            .WriteEndElement()

            ' Both conditions are required; for example, bPorcentaje True with porcentaje 0 omits
            ' the Percent element.
            If bPorcentaje AndAlso porcentaje > 0 Then
                p_WriteElementString(writer, objProcesaFactura.f_transformar_decimales(CDec(porcentaje)), "cbc:Percent", "Porcentaje", cPorcentaje)
            End If

            .WriteStartElement("cac:TaxCategory")
            .WriteStartElement("cac:TaxScheme")
            ' The tax ID carries catalog 05 scheme attributes, followed by the tax name and type
            ' code as siblings inside TaxScheme.
            .WriteStartElement("cbc:ID")
            p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "Codigo de tributos", "M")
            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "M")
            p_WriteValues(writer, id, "ID", "M")
            .WriteEndElement()
            p_WriteElementString(writer, name, "cbc:Name", "Name", "M")
            p_WriteElementString(writer, typeCode, "cbc:TaxTypeCode", "TaxTypeCode", "M")
            ' Closes TaxScheme, then TaxCategory, before the final call closes TaxSubtotal.
            .WriteEndElement()
            .WriteEndElement()


            .WriteEndElement()
        End With
    End Sub

#End Region

End Class

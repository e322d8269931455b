Imports System.Xml

Partial Public Class GeneraNDXML_2_1

    ''' <summary>
    ''' Writes one cac:DebitNoteLine per detail, in list order, into the writer's open element.
    ''' UBL validates child order, so the blocks run in schema sequence: ID, Note,
    ''' DebitedQuantity, LineExtensionAmount, PricingReference, TaxTotal, Item, Price. A Nothing
    ''' list makes the For Each throw, and that error comes back wrapped with this group's name.
    ''' </summary>
    Private Sub p_Genera_Detalles(ByRef writer As XmlTextWriter, comprobanteDetalles As List(Of ENComprobanteDetalle), comprobante As ENComprobante)
        ' _strGrupo is a field shared by the generators in this class. Each of these methods
        ' stores its own name there so its Catch can report which group failed. A called method
        ' overwrites it, which is why it is set again after the tax block below.
        _strGrupo = "p_Genera_Detalles"
        ' One ProcesaFactura instance serves every line of this call. Only its
        ' f_transformar_decimales is used here, for the quantity, the prices and the discount.
        Dim pf_TransformarDecimales As New ProcesaFactura
        Try
            ' An empty list writes no DebitNoteLine and returns normally. If a line fails partway
            ' through, the exception is rethrown with that line's elements still open on the
            ' writer.
            For Each x As ENComprobanteDetalle In comprobanteDetalles
                With writer
                    ' Each WriteStartElement in this loop is matched by a WriteEndElement in the
                    ' same branch. The writer always closes the innermost open element, so a start
                    ' without its end would shift every later close onto the wrong element.
                    .WriteStartElement("cac:DebitNoteLine")

                    'Item
                    p_WriteElementString(writer, x.Item, "cbc:ID", "Item", "M")
                    'Note
                    p_WriteElementString(writer, x.Nota, "cbc:Note", "Nota", "C")

                    'DebitedQuantity
                    If p_ValidaNuloVacio(x.Cantidad) And p_ValidaNuloVacio(x.UnidadComercial) Then
                        ' Opened only when both quantity and unit pass p_ValidaNuloVacio. With And
                        ' rather than AndAlso, both checks run even when the first one fails.
                        .WriteStartElement("cbc:DebitedQuantity")
                        ' Attributes must come before the value, because once content is written
                        ' XmlTextWriter has closed the start tag and rejects further attributes.
                        ' Only unitCode varies per line, and the list ID and agency name after it
                        ' are constants.
                        p_WriteAtributotString(writer, x.UnidadComercial, "unitCode", "CodigoUnidad", "C")
                        p_WriteAtributotString(writer, "UN/ECE rec 20", "unitCodeListID", "UN/ECE rec 20", "M")
                        p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "unitCodeListAgencyName", "United Nations Economic Commission for Europe", "C")
                        ' The quantity text is whatever f_transformar_decimales returns for
                        ' Cantidad. The number of decimals is decided there, not here.
                        p_WriteValues(writer, pf_TransformarDecimales.f_transformar_decimales((x.Cantidad)), "Cantidad", "C")
                        .WriteEndElement()
                    End If

                    'LineExtensionAmount
                    If p_ValidaNuloVacio(x.Total) Then
                        ' The currency comes from the voucher header, so every amount in one
                        ' document carries the same comprobante.Moneda.
                        .WriteStartElement("cbc:LineExtensionAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ' Fixed two decimals with at least one integer digit and no grouping,
                        ' e.g. 1234.567 gives "1234.57" and 0.5 gives "0.50". Quantity and
                        ' unit prices go through f_transformar_decimales instead.
                        p_WriteValues(writer, Math.Round(x.Total, 2).ToString("#0.00"), "Total", "M")
                        .WriteEndElement()
                    End If

                    'PricingReference
                    If p_ValidaNuloVacio(x.ValorVentaUnitarioIncIgv) Or p_ValidaNuloVacio(x.CodigoTipoPrecio) Then
                        ' The block opens if either the tax-inclusive unit price or the price type
                        ' code passes p_ValidaNuloVacio. The two checks are joined with Or, so
                        ' both are evaluated.
                        .WriteStartElement("cac:PricingReference")
                        .WriteStartElement("cac:AlternativeConditionPrice")
                        ' PriceAmount depends on the price alone. With only a price type code
                        ' present, AlternativeConditionPrice holds just PriceTypeCode.
                        If p_ValidaNuloVacio(x.ValorVentaUnitarioIncIgv) Then
                            .WriteStartElement("cbc:PriceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, pf_TransformarDecimales.f_transformar_decimales(x.ValorVentaUnitarioIncIgv), "PrecioIgv", "C")
                            .WriteEndElement()
                        End If
                        ' PriceTypeCode is written whenever the block is open. Its catalogue 16
                        ' attributes are constants, and its text is CodigoTipoPrecio as given.
                        .WriteStartElement("cbc:PriceTypeCode")
                        p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                        p_WriteAtributotString(writer, "Tipo de Precio", "listName", "Tipo de Precio", "M")
                        p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo16", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo16", "M")
                        p_WriteValues(writer, x.CodigoTipoPrecio, "CodigoTipoPrecio", "C")
                        ' The three closes end PriceTypeCode, AlternativeConditionPrice and
                        ' PricingReference, in that order.
                        .WriteEndElement()
                        .WriteEndElement()

                        .WriteEndElement()
                    End If


                    'imporducto
                    p_Genera_ImpuestoDetalles(writer, x.ComprobanteDetalleImpuestos, comprobante, x)
                    ' p_Genera_ImpuestoDetalles, called just above, writes the line's TaxTotal
                    ' between PricingReference and Item and leaves its own name in _strGrupo.
                    ' Restoring the name here makes a later failure in this line report
                    ' p_Genera_Detalles rather than the tax group.
                    _strGrupo = "p_Genera_Detalles"

                    'Item
                    If p_ValidaNuloVacio(x.Descripcion) Or p_ValidaNuloVacio_Cadena(x.Codigo) Then
                        ' cac:Item opens if Descripcion passes p_ValidaNuloVacio or Codigo passes
                        ' p_ValidaNuloVacio_Cadena. Each child below makes its own check, so an
                        ' open Item may hold only some of them.
                        .WriteStartElement("cac:Item")

                        'Descripcion del producto
                        If p_ValidaNuloVacio_Cadena(x.Descripcion) Then
                            .WriteStartElement("cbc:Description")
                            ' Trim drops leading and trailing white space, so "  Tornillo 3/8 " is
                            ' written as "Tornillo 3/8". The ToString after it returns the same
                            ' string.
                            p_WriteCData(writer, x.Descripcion.Trim.ToString(), "Descripcion", "M")
                            .WriteEndElement()
                        End If

                        ' Extra descriptions become further cbc:Description elements after the
                        ' main one. A Nothing or empty list adds none, and blank entries are
                        ' skipped.
                        If Not x.MultiDescripcion Is Nothing Then
                            If x.MultiDescripcion.Count > 0 Then
                                For Each multiDescripcion As String In x.MultiDescripcion
                                    If p_ValidaNuloVacio_Cadena(multiDescripcion) Then
                                        .WriteStartElement("cbc:Description")
                                        ' Extra descriptions are written in list order and trimmed
                                        ' the same way as the main one.
                                        p_WriteCData(writer, multiDescripcion.Trim.ToString(), "Descripcion", "C")
                                        .WriteEndElement()
                                    End If
                                Next
                            End If
                        End If

                        ' Unlike the descriptions, this value is written without Trim.
                        If p_ValidaNuloVacio_Cadena(x.InformacionAdicional) Then
                            .WriteStartElement("cbc:AdditionalInformation")
                            p_WriteCData(writer, x.InformacionAdicional, "InformacionAdicional", "C")
                            .WriteEndElement()
                        End If

                        'Marca
                        If p_ValidaNuloVacio_Cadena(x.Marca) Then
                            ' BrandName and ModelName follow AdditionalInformation and, like it,
                            ' are written without Trim.
                            .WriteStartElement("cbc:BrandName")
                            p_WriteCData(writer, x.Marca, "Marca", "C")
                            .WriteEndElement()
                        End If
                        'Modelo
                        If p_ValidaNuloVacio_Cadena(x.Modelo) Then
                            .WriteStartElement("cbc:ModelName")
                            p_WriteCData(writer, x.Modelo, "Modelo", "C")
                            .WriteEndElement()
                        End If


                        'SellersItemIdentification
                        If p_ValidaNuloVacio_Cadena(x.Codigo) Then
                            ' The seller's own product code is written as the single cbc:ID inside
                            ' SellersItemIdentification.
                            .WriteStartElement("cac:SellersItemIdentification")
                            p_WriteElementStringNulo(writer, x.Codigo, "cbc:ID", "Codigo", "C")
                            .WriteEndElement()
                        End If

                        'StandardItemIdentification
                        If (p_ValidaNuloVacio_Cadena(x.CodigoProductoGS1) AndAlso p_ValidaNuloVacio_Cadena(x.EstructuraGTIN)) Then
                            ' Both the product code and its GTIN structure are required, checked
                            ' with AndAlso. The structure becomes schemeID and the code becomes
                            ' the ID text. With only one of the two present, neither is written.
                            .WriteStartElement("cac:StandardItemIdentification")
                            .WriteStartElement("cbc:ID")
                            p_WriteAtributotString(writer, x.EstructuraGTIN, "schemeID", "EstructuraGTIN", "C")
                            p_WriteValues(writer, x.CodigoProductoGS1, "CodigoProductoGS1", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        'CodigoProductoSunat
                        If p_ValidaNuloVacio_Cadena(x.CodigoProductoSunat) Then
                            .WriteStartElement("cac:CommodityClassification")
                            ' The listID, listAgencyName and listName attributes are constants
                            ' naming UNSPSC. Only the classification code itself comes from the
                            ' detail.
                            .WriteStartElement("cbc:ItemClassificationCode")

                            p_WriteAtributotString(writer, "UNSPSC", "listID", "UNSPSC", "C")
                            p_WriteAtributotString(writer, "GS1 US", "listAgencyName", "GS1 US", "C")
                            p_WriteAtributotString(writer, "Item Classification", "listName", "Item Classification", "C")

                            p_WriteValues(writer, x.CodigoProductoSunat, "CodigoProductoSunat", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                        ' Each mortgage-credit field that is present becomes its own
                        ' AdditionalItemProperty with a fixed name and code. Absent fields are
                        ' skipped without leaving a gap, and the emitted order always follows
                        ' the code order 7001 to 7011.
                        If Not x.GastosHipotecario Is Nothing Then
                            ' Inside this inner With, members with a leading dot resolve to
                            ' GastosHipotecario, not to the writer. That is why the writer is
                            ' passed by name to each call below.
                            With x.GastosHipotecario
                                ' All presence flags are taken up front. The writes below only
                                ' test them.
                                Dim cod_tipoPrestamo As Boolean = p_ValidaNuloVacio(.CodigoTipoPrestamo)
                                Dim cod_indicador As Boolean = p_ValidaNuloVacio(.CodigoIndicador)
                                Dim num_partidaRegistral As Boolean = p_ValidaNuloVacio(.NumeroPartidaRegistral)
                                Dim num_contrato As Boolean = p_ValidaNuloVacio(.NumeroContrato)
                                Dim fecha_otorgaCredito As Boolean = p_ValidaNuloVacio(.FechaOtorgaCredito)
                                Dim cod_ubigeo As Boolean = p_ValidaNuloVacio(.CodigoUbigeo)
                                Dim direccion As Boolean = p_ValidaNuloVacio(.Direccion)
                                Dim urbanizacion As Boolean = p_ValidaNuloVacio(.Urbanizacion)
                                Dim provincia As Boolean = p_ValidaNuloVacio(.Provincia)
                                Dim distrito As Boolean = p_ValidaNuloVacio(.Distrito)
                                Dim departamento As Boolean = p_ValidaNuloVacio(.Departamento)

                                ' Example: with only NumeroContrato and Distrito present, two
                                ' properties are written, first 7004 and then 7010, each under its
                                ' fixed name.
                                If cod_tipoPrestamo Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Tipo de préstamo", "7001", .CodigoTipoPrestamo, "CodigoTipoPrestamo")
                                End If
                                If cod_indicador Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Indicador de Primera Vivienda", "7002", .CodigoIndicador, "CodigoIndicador")
                                End If
                                If num_partidaRegistral Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Partida Registral", "7003", .NumeroPartidaRegistral, "NumeroPartidaRegistral")
                                End If
                                If num_contrato Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Número de contrato", "7004", .NumeroContrato, "NumeroContrato")
                                End If
                                If fecha_otorgaCredito Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Fecha de otorgamiento del crédito", "7005", .FechaOtorgaCredito, "FechaOtorgaCredito")
                                End If
                                If cod_ubigeo Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Dirección del predio - Código de ubigeo", "7006", .CodigoUbigeo, "CodigoUbigeo")
                                End If
                                If direccion Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Dirección del predio - Dirección completa", "7007", .Direccion, "Direccion")
                                End If
                                If urbanizacion Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Dirección del predio - Urbanización", "7008", .Urbanizacion, "Urbanizacion")
                                End If
                                If provincia Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Dirección del predio - Provincia", "7009", .Provincia, "Provincia")
                                End If
                                If distrito Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Dirección del predio - Distrito", "7010", .Distrito, "Distrito")
                                End If
                                If departamento Then
                                    p_Genera_AdditionalItemProperty(writer, "Créditos Hipotecarios: Dirección del predio - Departamento", "7011", .Departamento, "Departamento")
                                End If
                            End With
                        End If
                        ' Closes cac:Item. Any element added to the item must go before this
                        ' line.
                        .WriteEndElement()
                    End If

                    'Price
                    If p_ValidaNuloVacio(x.ValorVentaUnitario) Then
                        ' Price uses ValorVentaUnitario, a different field from the
                        ' ValorVentaUnitarioIncIgv written under PricingReference.
                        .WriteStartElement("cac:Price")
                        .WriteStartElement("cbc:PriceAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                        p_WriteValues(writer, pf_TransformarDecimales.f_transformar_decimales(x.ValorVentaUnitario), "ValorVentaUnitario", "C")
                        .WriteEndElement()
                        ' The discount is written only when greater than zero. Zero or
                        ' negative writes no AllowanceCharge.
                        If x.DescuentoIncIgv > 0 Then
                            ' The discount sits inside cac:Price after PriceAmount, so its close
                            ' below must come before Price's own close.
                            .WriteStartElement("cac:AllowanceCharge")

                            ' In UBL, ChargeIndicator false marks the AllowanceCharge as an
                            ' allowance (a discount), not a surcharge.
                            p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", "C")

                            ' Amount follows ChargeIndicator inside AllowanceCharge. As elsewhere,
                            ' its currency attribute is written before the value.
                            .WriteStartElement("cbc:Amount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "C")
                            ' The discount amount is DescuentoIncIgv formatted by
                            ' f_transformar_decimales, in the header currency.
                            p_WriteValues(writer, pf_TransformarDecimales.f_transformar_decimales(x.DescuentoIncIgv), "Monto", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        ' Closes cac:Price. The AllowanceCharge, if one was written, was already
                        ' closed just above.
                        .WriteEndElement()
                    End If
                    ' Closes cac:DebitNoteLine, opened at the start of the loop.
                    .WriteEndElement()
                End With
            Next
        Catch ex As Exception
            ' Only the message text is carried into the new exception. A failure in the tax block
            ' arrives already wrapped, and _strGrupo was not restored before the throw. The text
            ' then reads "|Grupo;p_Genera_ImpuestoDetalles Motivo;|Proc;p_Genera_ImpuestoDetalles
            ' Motivo;" followed by the reason.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one DespatchDocumentReference per guide. A Nothing list writes nothing. Guides
    ''' missing a type, number or series are skipped.
    ''' </summary>
    Private Sub p_Genera_DatosGuiaRemision(ByRef writer As XmlTextWriter, listaGuiaRemision As List(Of ENComprobanteGuia))
        ' Stores this method's name in the shared _strGrupo so that errors from here are reported
        ' under it.
        _strGrupo = "p_Genera_DatosGuiaRemision"
        Try

            ' A Nothing list is skipped rather than iterated, unlike the detail list in
            ' p_Genera_Detalles.
            If Not listaGuiaRemision Is Nothing Then
                For Each x As ENComprobanteGuia In listaGuiaRemision
                    With writer
                        If p_ValidaNuloVacio(x.TipoDocReferencia) And p_ValidaNuloVacio(x.Numero) And p_ValidaNuloVacio(x.Serie) Then
                            ' The ID joins series and number with a hyphen, e.g. Serie "T001" and
                            ' Numero "123" give "T001-123".
                            .WriteStartElement("cac:DespatchDocumentReference")

                            'DespatchDocumentReference
                            p_WriteElementString(writer, String.Concat(x.Serie, "-", x.Numero), "cbc:ID", "NumeroGuia", "M")

                            ' A date on 0001-01-01, the DateTime default, is taken as unset
                            ' and IssueDate is left out. Any time of day on that date counts
                            ' as unset too.
                            If x.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                p_WriteElementString(writer, x.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                            End If

                            ' DocumentTypeCode is always written for a kept guide. It carries
                            ' constant catalogue 01 attributes and has TipoDocReferencia as its
                            ' text.
                            .WriteStartElement("cbc:DocumentTypeCode")
                            p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "PE:SUNAT", "M")
                            p_WriteAtributotString(writer, "Tipo de Documento", "listName", "Tipo de Documento", "M")
                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01", "M")
                            p_WriteValues(writer, x.TipoDocReferencia, "TipoDocumentoReferencia", "M")
                            .WriteEndElement()

                            ' Closes cac:DespatchDocumentReference, after the optional IssueDate
                            ' and the type code.
                            .WriteEndElement()
                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes related documents as AdditionalDocumentReference. With a series the ID is
    ''' "Serie-Numero". Without one but with type and number the ID is the number alone. If type
    ''' or number is missing the entry is skipped.
    ''' </summary>
    Private Sub p_Genera_DatosOtrosDocumentos(ByRef writer As XmlTextWriter, listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos))
        ' Stores this method's name in the shared _strGrupo for the error text.
        _strGrupo = "p_Genera_DatosOtrosDocumentos"
        Try

            ' A Nothing list writes nothing, and an empty one writes nothing as well.
            If Not listaOtrosDocumentos Is Nothing Then
                For Each x As ENComprobantesOtrosDocumentos In listaOtrosDocumentos
                    With writer
                        If p_ValidaNuloVacio(x.TipoDocReferencia) And p_ValidaNuloVacio(x.Numero) And p_ValidaNuloVacio(x.Serie) Then
                            ' With type and number present, series "T002" and number "45" take
                            ' this branch and give the ID "T002-45". The same entry with no series
                            ' falls to the ElseIf and gets the ID "45".
                            .WriteStartElement("cac:AdditionalDocumentReference")

                            .WriteStartElement("cbc:ID")
                            ' The ID's scheme attributes are constants naming catalogue 12. Unlike
                            ' in guides, the document type below is a plain element with no list
                            ' attributes.
                            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                            p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "Documentos Relacionados", "M")
                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "M")
                            p_WriteValues(writer, String.Concat(x.Serie, "-", x.Numero), "NumeroGuia", "M")
                            .WriteEndElement()

                            p_WriteElementString(writer, x.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")


                            .WriteEndElement()

                        ElseIf p_ValidaNuloVacio(x.TipoDocReferencia) And p_ValidaNuloVacio(x.Numero) Then
                            ' This branch writes the same structure as the one above, except that
                            ' the ID text is the number alone. A change to either branch must be
                            ' copied to the other to keep them alike.
                            .WriteStartElement("cac:AdditionalDocumentReference")

                            .WriteStartElement("cbc:ID")
                            p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "PE:SUNAT", "M")
                            p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "Documentos Relacionados", "M")
                            p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "M")
                            p_WriteValues(writer, x.Numero, "NumeroGuia", "M")
                            .WriteEndElement()

                            p_WriteElementString(writer, x.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")


                            .WriteEndElement()

                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            ' Wraps the failure with the group name, in the same format as the guide method.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the line's cac:TaxTotal whenever the list is not Nothing. An empty list still
    ''' yields a TaxTotal holding only TaxAmount.
    ''' </summary>
    Private Sub p_Genera_ImpuestoDetalles(ByRef writer As XmlTextWriter, listaDetalleImpuestos As List(Of ENComprobanteDetalleImpuestos),
                                  comprobante As ENComprobante, comprobanteDetalle As ENComprobanteDetalle)
        ' Stores this method's name in _strGrupo. p_Genera_Detalles restores its own name after
        ' this call returns.
        _strGrupo = "p_Genera_ImpuestoDetalles"
        ' These flags are declared once and all reassigned at the top of the loop for each tax
        ' entry, so no value carries over from the previous entry.
        Dim blnImporteTributo As Boolean
        Dim blnAfectacionIGV As Boolean
        Dim blnCodigoTributo As Boolean
        Dim blnDescripcion As Boolean
        Dim blnCodigoUN As Boolean
        Dim blnMonto As Boolean
        Dim blnSistemaISC As Boolean

        Try
            ' When the list is Nothing, the line gets no TaxTotal at all.
            If Not listaDetalleImpuestos Is Nothing Then
                With writer
                    ' TaxTotal and its TaxAmount are written before any entry is examined. They
                    ' therefore appear even when every entry is later dropped.
                    .WriteStartElement("cac:TaxTotal")
                    .WriteStartElement("cbc:TaxAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' The line's TaxAmount comes from the detail's ImpuestoTotal, not from
                    ' adding up the subtotals below. The two can differ if the data disagrees.
                    p_WriteValues(writer, Math.Round(comprobanteDetalle.ImpuestoTotal, 2).ToString("#0.00"), "Importe", "C")
                    .WriteEndElement()

                    For Each x As ENComprobanteDetalleImpuestos In listaDetalleImpuestos
                        blnImporteTributo = p_ValidaNuloVacio(x.ImporteTributo)
                        blnAfectacionIGV = p_ValidaNuloVacio(x.AfectacionIGV)
                        blnCodigoTributo = p_ValidaNuloVacio(x.CodigoTributo)
                        blnDescripcion = p_ValidaNuloVacio(x.DesTributo)
                        blnCodigoUN = p_ValidaNuloVacio(x.CodigoUN)
                        blnMonto = p_ValidaMontos(x.ImporteTributo)
                        blnSistemaISC = p_ValidaNuloVacio(x.SistemaISC)
                        ' A subtotal is written only with amount, tribute code, description,
                        ' UN code, and either an IGV affectation or an ISC system. Entries
                        ' failing any of these are dropped without an error.
                        If blnImporteTributo = True And (blnAfectacionIGV = True Or blnSistemaISC = True) And blnCodigoTributo = True And blnDescripcion = True And blnCodigoUN = True Then
                            ' In the test above, And binds tighter than Or, but the parentheses
                            ' make the Or apply only to the two affectation flags. An ISC entry
                            ' with SistemaISC but no AfectacionIGV therefore still qualifies,
                            ' provided amount, tribute code, description and UN code all pass.
                            .WriteStartElement("cac:TaxSubtotal")
                            .WriteStartElement("cbc:TaxableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            ' Math.Round with two digits rounds midpoints to the even digit by
                            ' default, so a Decimal 2.345 gives 2.34 while 2.355 gives 2.36. The
                            ' "#0.00" pattern then pads the result to two decimals.
                            p_WriteValues(writer, Math.Round(x.MontoBase, 2).ToString("#0.00"), "MontoBase", "M")
                            .WriteEndElement()
                            .WriteStartElement("cbc:TaxAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(x.ImporteTributo, 2).ToString("#0.00"), "Importe", "C")
                            .WriteEndElement()

                            ' This Percent belongs to TaxSubtotal and depends on p_ValidaMontos
                            ' for ImpuestoPorcentual. TaxCategory below writes its own Percent
                            ' from TasaAplicada.
                            If p_ValidaMontos(x.ImpuestoPorcentual) = True Then
                                p_WriteElementString(writer, x.ImpuestoPorcentual, "cbc:Percent", "ImpuestoPorcentual", "C")
                            End If

                            ' The check above already guarantees this, so each written
                            ' subtotal always carries a TaxCategory. The TaxScheme check below
                            ' always holds here as well.
                            If (blnAfectacionIGV = True Or blnSistemaISC = True) And blnCodigoTributo = True And blnDescripcion = True And blnCodigoUN = True Then
                                .WriteStartElement("cac:TaxCategory")

                                ' Zero is written too, so lines taxed at 0 percent still state
                                ' their rate. Only negative rates are left out.
                                If x.TasaAplicada >= 0 Then
                                    p_WriteElementString(writer, x.TasaAplicada, "cbc:Percent", "Name", "C")
                                End If

                                ' TierRange comes before TaxExemptionReasonCode to keep schema
                                ' order. An entry with both SistemaISC and AfectacionIGV gets both
                                ' elements.
                                If p_ValidaNuloVacio_Cadena(x.SistemaISC) Then
                                    p_WriteElementString(writer, x.SistemaISC, "cbc:TierRange", "SistemaISC", "M")
                                End If

                                If p_ValidaNuloVacio_Cadena(x.AfectacionIGV) Then
                                    .WriteStartElement("cbc:TaxExemptionReasonCode")
                                    ' The catalogue 07 attributes are constants, and only the
                                    ' affectation code varies between entries.
                                    p_WriteAtributotString(writer, "PE:SUNAT", "listAgencyName", "listAgencyName", "M")
                                    p_WriteAtributotString(writer, "Afectacion del IGV", "listName", "listName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo07", "listURI", "listURI", "M")
                                    p_WriteValues(writer, x.AfectacionIGV, "AfectacionIGV", "M")
                                    .WriteEndElement()
                                End If

                                If blnCodigoTributo = True And blnDescripcion = True And blnCodigoUN = True Then
                                    ' TaxScheme holds the tribute code with catalogue 05
                                    ' attributes, followed by its name and UN type code, in that
                                    ' order.
                                    .WriteStartElement("cac:TaxScheme")
                                    .WriteStartElement("cbc:ID")
                                    p_WriteAtributotString(writer, "Codigo de tributos", "schemeName", "schemeName", "M")
                                    p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                                    p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo05", "schemeURI", "schemeURI", "M")
                                    p_WriteValues(writer, x.CodigoTributo, "CodigoTributo", "M")
                                    .WriteEndElement()
                                    p_WriteElementString(writer, x.DesTributo, "cbc:Name", "Descripcion", "M")
                                    p_WriteElementString(writer, x.CodigoUN, "cbc:TaxTypeCode", "CodigoUN", "M")
                                    .WriteEndElement()
                                End If

                                ' Closes cac:TaxCategory, after TaxScheme.
                                .WriteEndElement()
                            End If

                            ' Closes cac:TaxSubtotal for this entry.
                            .WriteEndElement()
                        End If
                    Next
                    ' Closes cac:TaxTotal after all entries, whether or not any subtotal was
                    ' written.
                    .WriteEndElement()
                End With
            End If
        Catch ex As Exception
            ' This wrapper uses the prefix "|Proc;" where the other generators use "|Grupo;", so
            ' anything reading the error text meets both forms.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

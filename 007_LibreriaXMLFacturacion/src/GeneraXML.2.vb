' Writes optional extension and prepayment blocks of an invoice XML document through a shared
' XmlTextWriter, each method reading one part of an ENComprobante and emitting nothing when that
' part is Nothing or empty. Most methods wrap their content in ext:UBLExtension and
' ext:ExtensionContent around one inner element, so every block opens three elements and must
' close exactly three, or later output ends up nested inside it. p_Genera_Prepago is the
' exception: it writes cac:PrepaidPayment elements directly at the writer's current position. Each
' method first stores its own name in the shared _strGrupo, and its Catch rethrows a new exception
' whose message joins that name with the original message.
Imports System.Xml
Partial Public Class GeneraXML

    ''' <summary>
    ''' Writes one extension block per anticipo and then one per prepago, so a document with both
    ''' lists gets each anticipo block first, followed by every prepago block.
    ''' </summary>
    Private Sub p_Genera_Anticipo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Set first so that any failure in this method reports this name in the rethrown message.
        _strGrupo = "p_Genera_Anticipo"
        Dim fr As ProcesaFactura
      
        Try
            If comprobante.Anticipo IsNot Nothing Then
                For Each iANT As ENAnticipo In comprobante.Anticipo
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:Advance")
                        ' Each of the three summary amounts is written only when greater than
                        ' zero, so a zero or negative total leaves that element out of
                        ' sac:Advance.
                        If iANT.TotalAnticipo > 0 Then p_WriteElementString(writer, CStr(iANT.TotalAnticipo), "sac:PayableAmountSummary", "TotalAnticipo", "C")
                        If iANT.PrecioReal > 0 Then p_WriteElementString(writer, CStr(iANT.PrecioReal), "sac:PayableAmountAdvance", "PrecioReal", "C")
                        If iANT.TotalAPagar > 0 Then p_WriteElementString(writer, CStr(iANT.TotalAPagar), "sac:PayableAmount", "TotalAPagar", "C")

                        ' Every detail line is written whatever its values, and each gets its own
                        ' sac:AdvanceDetail inside the same sac:Advance.
                        For Each iANTDT As ENAnticipoDetalle In iANT.AnticipoDetalle
                            .WriteStartElement("sac:AdvanceDetail")
                            p_WriteElementString(writer, CStr(iANTDT.Item), "cbc:Item", "Item", "M")
                            p_WriteElementString(writer, iANTDT.Descripcion, "cbc:description", "Descripcion", "M")
                            p_WriteElementString(writer, CStr(iANTDT.Monto), "cbc:TotalAmount", "Monto", "M")
                            .WriteEndElement()
                        Next
                        ' Closes sac:Advance, ext:ExtensionContent and ext:UBLExtension, in that
                        ' order, matching the three start elements above.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With

                Next
            End If
            ' Created whether or not there are prepagos; it is used only to format the Monto and
            ' valor amounts below.
            fr = New ProcesaFactura
            If comprobante.Prepago IsNot Nothing Then
                ' Item numbers are produced here rather than read from the data, counting from 1
                ' in list order; with three prepagos the items are 1, 2 and 3.
                Dim Cont As Integer = 0
                For Each iPP As ENPrepago In comprobante.Prepago
                    Cont = Cont + 1
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:Advance")
                        If iPP.PrecioReal > 0 Then p_WriteElementString(writer, CStr(iPP.PrecioReal), "cbc:PayableAmountAdvance", "PrecioReal", "C")
                        .WriteStartElement("sac:AdvanceDetail")
                        p_WriteElementString(writer, CStr(Cont), "cbc:Item", "Item", "C")
                        p_WriteElementString(writer, iPP.Descripcion, "cbc:description", "Descripcion", "C")
                        ' Monto and valor go through f_transformar_decimales as Decimal, while the
                        ' anticipo amounts above are only converted with CStr.
                        p_WriteElementString(writer, fr.f_transformar_decimales(CDec(iPP.Monto)), "cbc:TotalAmount", "Monto", "C")
                        p_WriteElementString(writer, fr.f_transformar_decimales(CDec(iPP.valor)), "cbc:ValueAmount", "valor", "M")
                        ' Four closes here because the prepago block also opens sac:AdvanceDetail:
                        ' it closes that element, then sac:Advance, ext:ExtensionContent and
                        ' ext:UBLExtension.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With

                Next
            End If

        Catch ex As Exception
            ' Only the message text of the caught exception is carried into the new one.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes branch extensions only when at least one branch has a field that passes
    ''' p_ValidaNuloVacio_Cadena; once that holds, every branch in the list is written.
    ''' </summary>
    Private Sub p_Genera_Sucursal(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Sucursal"
        Dim bVal As Boolean
        Try
            With writer
                bVal = False
                If comprobante.Sucursal IsNot Nothing Then
                    If comprobante.Sucursal.Count > 0 Then
                        For Each iSuc As ENSucursal In comprobante.Sucursal
                            ' Or evaluates all seven checks for each branch; the first branch for
                            ' which any check returns True sets bVal and ends the scan.
                            If p_ValidaNuloVacio_Cadena(iSuc.Direccion) Or p_ValidaNuloVacio_Cadena(iSuc.Distrito) Or _
                                p_ValidaNuloVacio_Cadena(iSuc.Provincia) Or p_ValidaNuloVacio_Cadena(iSuc.Departamento) Or _
                                p_ValidaNuloVacio_Cadena(iSuc.Telefono) Or p_ValidaNuloVacio_Cadena(iSuc.Nombre) Or _
                                p_ValidaNuloVacio_Cadena(iSuc.Fax) Then bVal = True : Exit For
                        Next
                        If bVal Then
                            ' This second loop writes every branch, including branches that failed
                            ' all seven checks, each in its own extension block.
                            For Each iSuc As ENSucursal In comprobante.Sucursal
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:branch")
                                ' These fields are written whenever they are not Nothing, so an
                                ' empty string still produces an element.
                                If iSuc.Direccion IsNot Nothing Then p_WriteElementString(writer, iSuc.Direccion, "cbc:address", "Direccion", "C")
                                If iSuc.Distrito IsNot Nothing Then p_WriteElementString(writer, iSuc.Distrito, "cbc:district", "Distrito", "C")
                                If iSuc.Provincia IsNot Nothing Then p_WriteElementString(writer, iSuc.Provincia, "cbc:province", "Provincia", "C")
                                If iSuc.Departamento IsNot Nothing Then p_WriteElementString(writer, iSuc.Departamento, "cbc:department", "Departamento", "C")
                                If iSuc.Telefono IsNot Nothing Then p_WriteElementString(writer, iSuc.Telefono, "cbc:phone", "Telefono", "C")
                                If iSuc.Nombre IsNot Nothing Then p_WriteElementString(writer, iSuc.Nombre, "cbc:Branchname", "Nombre", "C")
                                ' Fax is gated by p_ValidaNuloVacio_Cadena rather than by the
                                ' Nothing test used for the other fields.
                                If p_ValidaNuloVacio_Cadena(iSuc.Fax) Then p_WriteElementString(writer, iSuc.Fax, "cbc:fax", "Fax", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                                .WriteEndElement()
                            Next
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' This method prefixes its message with "|Grupo;" where most others use "|Proc;".
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the text entries that carry some content and writes them all into a single
    ''' sac:FreeText extension, one cbc:FreeTextN element per filled field.
    ''' </summary>
    Private Sub p_Genera_Texto(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Texto"
        ' bVal starts True and becomes False only when the filter keeps at least one entry, so no
        ' extension is opened for a list whose entries are all empty.
        Dim bVal As Boolean = True
        Try
            With writer
                If comprobante.Texto IsNot Nothing Then
                    If comprobante.Texto.Count > 0 Then
                        Dim lstTexto As New List(Of ENTexto)
                        ' The filter tests Texto1 to Texto15, with p_ValidaNuloVacio. An entry
                        ' with no content in any of them is dropped.
                        lstTexto = comprobante.Texto.Where(Function(eTexto As ENTexto) p_ValidaNuloVacio(eTexto.Texto1) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto2) OrElse p_ValidaNuloVacio(eTexto.Texto3) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto4) OrElse p_ValidaNuloVacio(eTexto.Texto5) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto6) OrElse p_ValidaNuloVacio(eTexto.Texto7) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto8) OrElse p_ValidaNuloVacio(eTexto.Texto9) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto10) OrElse p_ValidaNuloVacio(eTexto.Texto11) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto12) OrElse p_ValidaNuloVacio(eTexto.Texto13) _
                                     OrElse p_ValidaNuloVacio(eTexto.Texto14) OrElse p_ValidaNuloVacio(eTexto.Texto15)).ToList()
                        ' With two entries, one holding only Texto3 and one holding nothing,
                        ' lstTexto keeps one entry and a single cbc:FreeText3 element is written.
                        If lstTexto.Count > 0 Then bVal = False
                        If Not bVal Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:FreeText")
                            ' Entries from different items share one sac:FreeText, so two entries
                            ' that both fill Texto1 produce two cbc:FreeText1 siblings in list
                            ' order.
                            For Each iText As ENTexto In lstTexto
                                ' Each field is tested again with p_ValidaNuloVacio_Cadena, not
                                ' p_ValidaNuloVacio as in the filter, and its text goes out
                                ' through p_WriteCData inside its own FreeTextN element, which is
                                ' closed on the same line.
                                If p_ValidaNuloVacio_Cadena(iText.Texto1) Then .WriteStartElement("cbc:FreeText1") : p_WriteCData(writer, iText.Texto1, "Texto_libre_1", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto2) Then .WriteStartElement("cbc:FreeText2") : p_WriteCData(writer, iText.Texto2, "Texto_libre_2", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto3) Then .WriteStartElement("cbc:FreeText3") : p_WriteCData(writer, iText.Texto3, "Texto_libre_3", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto4) Then .WriteStartElement("cbc:FreeText4") : p_WriteCData(writer, iText.Texto4, "Texto_libre_4", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto5) Then .WriteStartElement("cbc:FreeText5") : p_WriteCData(writer, iText.Texto5, "Texto_libre_5", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto6) Then .WriteStartElement("cbc:FreeText6") : p_WriteCData(writer, iText.Texto6, "Texto_libre_6", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto7) Then .WriteStartElement("cbc:FreeText7") : p_WriteCData(writer, iText.Texto7, "Texto_libre_7", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto8) Then .WriteStartElement("cbc:FreeText8") : p_WriteCData(writer, iText.Texto8, "Texto_libre_8", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto9) Then .WriteStartElement("cbc:FreeText9") : p_WriteCData(writer, iText.Texto9, "Texto_libre_9", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto10) Then .WriteStartElement("cbc:FreeText10") : p_WriteCData(writer, iText.Texto10, "Texto_libre_10", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto11) Then .WriteStartElement("cbc:FreeText11") : p_WriteCData(writer, iText.Texto11, "Texto_libre_11", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto12) Then .WriteStartElement("cbc:FreeText12") : p_WriteCData(writer, iText.Texto12, "Texto_libre_12", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto13) Then .WriteStartElement("cbc:FreeText13") : p_WriteCData(writer, iText.Texto13, "Texto_libre_13", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto14) Then .WriteStartElement("cbc:FreeText14") : p_WriteCData(writer, iText.Texto14, "Texto_libre_14", "C") : .WriteEndElement()
                                If p_ValidaNuloVacio_Cadena(iText.Texto15) Then .WriteStartElement("cbc:FreeText15") : p_WriteCData(writer, iText.Texto15, "Texto_libre_15", "C") : .WriteEndElement()
                            Next
                            ' Closes sac:FreeText, ext:ExtensionContent and ext:UBLExtension after
                            ' all kept entries have been written.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()

                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PrepaidPayment per prepago, with no extension wrapper, and uses the issuing
    ''' company's identity whenever a prepago lacks its own issuer data.
    ''' </summary>
    Private Sub p_Genera_Prepago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal empresa As ENEmpresa)
        Dim fr As New ProcesaFactura
        _strGrupo = "p_Genera_Prepago"
        Try
            With writer
                If comprobante.Prepago IsNot Nothing Then
                    For Each iPP As ENPrepago In comprobante.Prepago
                        .WriteStartElement("cac:PrepaidPayment")
                        ' And evaluates both checks, and cbc:ID is written only when both Codigo
                        ' and CodigoInstruccion pass: Codigo becomes the schemeID attribute and
                        ' CodigoInstruccion the element text.
                        If p_ValidaNuloVacio_Cadena(iPP.Codigo) And p_ValidaNuloVacio_Cadena(iPP.CodigoInstruccion) Then
                            .WriteStartElement("cbc:ID")
                            p_WriteAtributotString(writer, iPP.Codigo, "schemeID", "Codigo", "M")
                            p_WriteValues(writer, iPP.CodigoInstruccion, "CodigoInstruccion", "M")
                            .WriteEndElement()
                        End If
                        ' The paid amount is written only for a positive valor, with the
                        ' document's Moneda as currencyID and the value formatted by
                        ' f_transformar_decimales.
                        If iPP.valor > 0 Then
                            .WriteStartElement("cbc:PaidAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, fr.f_transformar_decimales(CDec(iPP.valor)), "Valor", "M")
                            .WriteEndElement()
                        End If
                        ' An unset date holds the default value of the year 1, which formats as
                        ' "0001-01-01", so comparing the formatted text skips dates that were
                        ' never assigned.
                        If iPP.FechaRecepcion.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, iPP.FechaRecepcion.ToString("yyyy-MM-dd"), "cbc:ReceivedDate", "FechaRecepcion", "C")
                        If iPP.FechaPago.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, iPP.FechaPago.ToString("yyyy-MM-dd"), "cbc:PaidDate", "FechaPago", "C")
                        ' HoraPago is written as given whenever it is not Nothing, with no format
                        ' applied.
                        If iPP.HoraPago IsNot Nothing Then p_WriteElementString(writer, iPP.HoraPago, "cbc:PaidTime", "HoraPago", "C")
                        ' cbc:InstructionID is written in both branches, so every PrepaidPayment
                        ' has one: it comes from the prepago's RucEmisor and
                        ' TipoDocumentoIdentidad when both pass the check, and from empresa
                        ' otherwise.
                        If p_ValidaNuloVacio_Cadena(iPP.RucEmisor) And p_ValidaNuloVacio_Cadena(iPP.TipoDocumentoIdentidad) Then
                            .WriteStartElement("cbc:InstructionID")
                            p_WriteAtributotString(writer, iPP.TipoDocumentoIdentidad, "schemeID", "Codigo", "M")
                            p_WriteValues(writer, iPP.RucEmisor, "CodigoInstruccion", "M")
                            .WriteEndElement()
                        Else
                            .WriteStartElement("cbc:InstructionID")
                            ' If only one of the two prepago fields is filled, both values still
                            ' come from empresa; the prepago's values are never mixed with the
                            ' company's.
                            p_WriteAtributotString(writer, empresa.CodigoTipoDocumento, "schemeID", "Codigo", "M")
                            p_WriteValues(writer, empresa.Ruc, "CodigoInstruccion", "M")
                            .WriteEndElement()
                        End If
                        ' Closes cac:PrepaidPayment; the conditional elements above are each
                        ' opened and closed on their own, so this single close matches the start
                        ' at the top of the loop.
                        .WriteEndElement()

                    Next
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:DocumentAlias extension holding the alias, the client's internal identifier
    ''' and the business case codes that pass p_ValidaNuloVacio_Cadena.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_AliasCliente"
        Try
            With writer
                ' The wrapper is written unconditionally, so when none of the four values
                ' qualifies the output still contains an empty cac:DocumentAlias.
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("cac:DocumentAlias")
                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) Then p_WriteElementString(writer, comprobante.ComprobanteAlias, "cac:Alias", "Alias", "c")
                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) Then p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "cac:IdentificadorInterno", "IdcomprobanteCliente", "c")

                ' CasoNegocio is checked for Nothing before its two codes are read, since each
                ' code is a member of it.
                If comprobante.CasoNegocio IsNot Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) Then p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "cac:CodigoAfectacion", "CodigoAfectacion", "c")
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) Then p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "cac:CodigoCaso", "CodigoCaso", "c")
                End If
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a cac:AdditionalPaymentMeans extension only when TipoPago is set, using
    ''' TipoPago.ToString() as the text of cac:PaymentMeans.
    ''' </summary>
    Private Sub p_Genera_TipoPago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                If comprobante.TipoPago IsNot Nothing Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalPaymentMeans")
                    p_WriteElementString(writer, comprobante.TipoPago.ToString(), "cac:PaymentMeans", "TipoPago", "M")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one sac:GuaranteeFund extension per guarantee fund entry, with its amount, total and
    ''' percentage.
    ''' </summary>
    Private Sub p_Genera_FondoGarantia(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_FondoGarantia"
        Try
            With writer
                If comprobante.FondoGarantia IsNot Nothing Then
                    If comprobante.FondoGarantia.Count > 0 Then
                        For Each iFG As ENFondoGarantia In comprobante.FondoGarantia
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:GuaranteeFund")
                            ' All three values are written for every entry, including zeros, each
                            ' converted with CStr; the three calls all pass "Monto" as the field
                            ' label.
                            p_WriteElementString(writer, CStr(iFG.Monto), "cbc:PayableAmount", "Monto", "C")
                            p_WriteElementString(writer, CStr(iFG.TotalPagar), "cbc:TotalAmount", "Monto", "C")
                            p_WriteElementString(writer, CStr(iFG.Porcentaje), "cbc:Percent", "Monto", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        Next
                    End If
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

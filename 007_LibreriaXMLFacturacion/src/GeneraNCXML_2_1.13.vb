' Builds parts of a credit note's UBL XML through a shared XmlTextWriter, and decides whether an
' extension section is needed at all. The XML parts are the email authentication extension, the
' notes extension with payment due dates, the single payment due date extension, and the related
' document references. Each generator reads optional data from the ENComprobante and writes only
' when that data is present. Each opens and closes its own elements, so the writer's nesting is
' balanced again when it returns. Each sets the shared _strGrupo to its own name so that failure
' messages name the failing step; fnCrearUblExtension does not, so its messages show whichever
' step last set it.
Imports log4net
Imports System.Data.SqlClient
Imports Interfases.E_Facturador.ENComprobante


Partial Public Class GeneraNCXML_2_1
#Region "Documentos del Emisor"

    ''' <summary>
    ''' Writes ext:UBLExtension holding evdaria:AdditionalEmailAuthentication with one evdaria:Code.
    ''' The code is the issuer RUC joined to the authentication code by a hyphen, so Ruc
    ''' "20123456789" with Codigo "ABC" gives "20123456789-ABC". Nothing is written when
    ''' AutenticacionCorreo is Nothing or ModUtil.p_ValidaNuloVacio_Cadena rejects its Codigo. There
    ''' is no Try here, so a failure reaches the caller without the "|Proc;" wrapping the other
    ''' generators add.
    ''' </summary>
    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante, ByVal Ruc As String) '#

        _strGrupo = "p_Genera_AutenticacionCorreo"

        If comprobante.AutenticacionCorreo IsNot Nothing Then
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                With writer
                    ' The three start elements are closed in reverse order by the three
                    ' WriteEndElement calls below; the trailing numbers pair each start with its
                    ' end.
                    .WriteStartElement("ext:UBLExtension") '1
                    .WriteStartElement("ext:ExtensionContent") '2
                    .WriteStartElement("evdaria:AdditionalEmailAuthentication") ' 3
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                        ModUtil.p_WriteElementString(writer, Ruc & "-" & comprobante.AutenticacionCorreo.Codigo, "evdaria:Code", "comprobante.AutenticacionCorreo.Codigo", _
                                                    "C")
                    End If
                    .WriteEndElement() ' 3
                    .WriteEndElement() ' 2
                    .WriteEndElement()  ' 1
                End With
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Writes one evdaria:AdditionalInformationDocument extension holding free-text notes and
    ''' payment due dates. The text comes from Glosa and Multiglosa, and the dates from the
    ''' dtTerminosFormaPago table.
    ''' </summary>
    Private Sub p_Genera_Notas(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante) '#

        _strGrupo = "p_Genera_Notas"
        Try
            ' lista starts empty, so when Multiglosa is Nothing or has no items the Count checks
            ' below still work and no Multiglosa note is written.
            Dim lista As New List(Of String)
            Dim bValidar As Boolean = True
            Dim bOpcional As Boolean

            If comprobante.Multiglosa IsNot Nothing Then
                If comprobante.Multiglosa.Count > 0 Then
                    ' Keeps only the entries that ModUtil.p_ValidaNuloVacio_Cadena accepts, in
                    ' their original order. For example, ["A", "", "B"] would give two notes if
                    ' the empty entry is rejected.
                    lista = (From ePar In comprobante.Multiglosa Where ModUtil.p_ValidaNuloVacio_Cadena(ePar)).ToList
                End If
            End If

            If lista.Count > 0 Then
                ' bValidar is False exactly when at least one usable Multiglosa entry exists; the
                ' condition below reads it that way.
                bValidar = False
            End If

            ' bOpcional is assigned False on every path and is not read later in this method.
            bOpcional = False
            If comprobante.Receptor IsNot Nothing Then
                If comprobante.Receptor.Count >= 1 Then
                    If comprobante.Receptor(0).Telefono IsNot Nothing Then
                        If comprobante.Receptor(0).Telefono <> "" Then
                            bOpcional = False
                        End If
                    End If
                End If
            End If

            'V2.3 - FORMAS DE PAGO
            Dim bValidarVD As Boolean = False
            ' bValidarVD only records that the table has rows. Each row's date is still checked
            ' before anything is written for it.
            If comprobante.dtTerminosFormaPago IsNot Nothing Then
                If comprobante.dtTerminosFormaPago.Rows.Count > 0 Then
                    bValidarVD = True
                End If
            End If

            ' The extension is written when there is a Glosa, at least one usable Multiglosa
            ' entry, or any payment-terms row. A document with payment terms only gets
            ' AdditionalInformationDocument without evdaria:Notes.
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Glosa) OrElse bValidar = False OrElse bValidarVD = True Then
                With writer
                    .WriteStartElement("ext:UBLExtension") 'EVDARIA
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationDocument")
                    ' evdaria:Notes is opened only when there is at least one note to put in it. A
                    ' document with payment terms alone gets no empty Notes element.
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Glosa) OrElse lista.Count > 0 Then
                        .WriteStartElement("evdaria:Notes")

                        ' The Glosa note is always written before the Multiglosa notes, so it is
                        ' the first evdaria:Note when present.
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
                            .WriteStartElement("evdaria:Note")
                            ' Note text goes out as CDATA, so characters such as & or < in the
                            ' text need no escaping.
                            ModUtil.p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
                            .WriteEndElement()
                        End If

                        For Each eDetalleS In lista
                            If ModUtil.p_ValidaNuloVacio_Cadena(eDetalleS) Then
                                .WriteStartElement("evdaria:Note")
                                ModUtil.p_WriteCData(writer, eDetalleS, "Glosa", "C")
                                .WriteEndElement()
                            End If
                        Next

                        .WriteEndElement() 'NOTES

                    End If

                    If bValidarVD = True Then
                        ' Each row yields one evdaria:PaymentMeans when its FechaVencimiento is a
                        ' date and not 0001-01-01. For three rows where one holds text that is not
                        ' a date and one holds 0001-01-01, only one PaymentMeans is written. If no
                        ' row qualifies and there are no notes, AdditionalInformationDocument is
                        ' written empty.
                        For i = 0 To comprobante.dtTerminosFormaPago.Rows.Count - 1
                            ' IsDate returns False for DBNull or unparseable text, so CDate below
                            ' never sees a value that cannot convert.
                            If IsDate(comprobante.dtTerminosFormaPago.Rows(i)("FechaVencimiento")) Then
                                ' 0001-01-01 is DateTime.MinValue, the default for an unset date;
                                ' rows holding it are treated as having no due date.
                                If CDate(comprobante.dtTerminosFormaPago.Rows(i)("FechaVencimiento")).ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                    'VENCIMIENTOS DE DINERO
                                    .WriteStartElement("evdaria:PaymentMeans")
                                    ModUtil.p_WriteElementString(writer, CDate(comprobante.dtTerminosFormaPago.Rows(i)("FechaVencimiento")).ToString("yyyy-MM-dd"), "evdaria:PaymentDueDate", "FechaVencimiento", _
                                                                   "C")
                                    .WriteEndElement() 'PAYMENTMEANS 
                                End If
                            End If
                        Next

                    End If
                    ' These three ends close, in reverse order, the three elements opened at the
                    ' start of the With block.
                    .WriteEndElement() 'ADDITIONALINFORMATIONDOCUMENT
                    .WriteEndElement() 'EXTENCIONCONTENT
                    .WriteEndElement() 'TCIEXTENCION
                End With
            End If
        Catch ex As Exception
            ' Only the message text is carried into the new exception; the type and stack trace of
            ' the original are not kept. The prefix uses _strGrupo as set at the top of this
            ' method.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#Region "Documentos Adicionales"

    ''' <summary>
    ''' Writes one cac:AdditionalDocumentReference per related document, with its ID tagged by the
    ''' catalogue 12 scheme attributes. A document with type, number and series gets the ID
    ''' "Serie-Numero", such as "F001-123". One with only type and number gets just the number. A
    ''' document missing its type or number is skipped. The comprobante parameter is not read here.
    ''' </summary>
    Private Sub p_Genera_DatosDocumentoAdicionalReferencia(ByRef writer As System.Xml.XmlTextWriter, ByVal listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos), ByVal comprobante As ENComprobante) '#

        _strGrupo = "p_Genera_DatosDocumentoAdicionalReferencia"

        Try

            If listaOtrosDocumentos IsNot Nothing Then
                For Each eOtr In listaOtrosDocumentos
                    With writer
                        ' And evaluates all three checks even when an earlier one fails, so every
                        ' property is read for each item.
                        If ModUtil.p_ValidaNuloVacio(eOtr.TipoDocReferencia) And ModUtil.p_ValidaNuloVacio(eOtr.Numero) And ModUtil.p_ValidaNuloVacio(eOtr.Serie) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            .WriteStartElement("cbc:ID")
                            ModUtil.p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "schemeName", "M")
                            ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                            ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "schemeURI", "M")
                            ' The ID text is written only after its three attributes, because an
                            ' XmlTextWriter cannot add attributes once element content has been
                            ' written.
                            ModUtil.p_WriteValues(writer, eOtr.Serie & "-" & eOtr.Numero, "Serie-Numero", "M")
                            .WriteEndElement() 'ID
                            ModUtil.p_WriteElementString(writer, eOtr.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement() 'ADDITIONALDOCUMENTREFERENCE
                        ElseIf ModUtil.p_ValidaNuloVacio(eOtr.TipoDocReferencia) And ModUtil.p_ValidaNuloVacio(eOtr.Numero) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            .WriteStartElement("cbc:ID")
                            ModUtil.p_WriteAtributotString(writer, "Documentos Relacionados", "schemeName", "schemeName", "M")
                            ModUtil.p_WriteAtributotString(writer, "PE:SUNAT", "schemeAgencyName", "schemeAgencyName", "M")
                            ModUtil.p_WriteAtributotString(writer, "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo12", "schemeURI", "schemeURI", "M")
                            ModUtil.p_WriteValues(writer, eOtr.Numero, "Numero", "M")
                            .WriteEndElement() 'ID
                            ModUtil.p_WriteElementString(writer, eOtr.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement() 'ADDITIONALDOCUMENTREFERENCE
                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Writes one sac:AdditionalPaymentMeans extension holding the due date of the first
    ''' payment-form entry that has a real date. Nothing is written when FormaPago is Nothing, or
    ''' when every entry's date is 0001-01-01, the default for an unset date.
    ''' </summary>
    Private Sub p_Genera_FechaVencimientoExtension(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante) '#

        _strGrupo = "p_Genera_FechaVencimientoExtension"

        Try

            If comprobante.FormaPago IsNot Nothing Then
                Dim oFormaPago As New List(Of ENFormaPago)
                Dim isFormaPago As Boolean = False

                ' The filter keeps the original order, so oFormaPago(0) below is the earliest
                ' listed entry with a set date, not the earliest date.
                oFormaPago = (From ePar In comprobante.FormaPago Where ePar.FechaVencimiento.ToString("yyyy-MM-dd") <> "0001-01-01").ToList

                If oFormaPago.Count = 0 Then
                    ' isFormaPago True means no entry survived the filter, which is why the block
                    ' below runs only when it is False.
                    isFormaPago = True
                End If

                If isFormaPago = False Then
                    'EXTENCION - FECHA VENCIMIENTO
                    With writer
                        .WriteStartElement("ext:UBLExtension") 'UBL
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalPaymentMeans")

                        ' This loop makes a single pass, so only the first entry that passed the
                        ' filter is written. The filter drops entries dated 0001-01-01, so the
                        ' AdditionalPaymentMeans element always holds a due date.
                        For i = 0 To 0
                            ' Because of the filter this check always passes for oFormaPago(0), so
                            ' the PaymentDueDate element is always written inside the extension.
                            If oFormaPago(0).FechaVencimiento.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                                ModUtil.p_WriteElementString(writer, oFormaPago(0).FechaVencimiento.ToString("yyyy-MM-dd"), "cbc:PaymentDueDate", "FechaVencimiento", _
                                                            "C")
                            End If
                        Next

                        ' Closes AdditionalPaymentMeans, ExtensionContent and UBLExtension in that
                        ' order.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()

                    End With
                End If
            End If
        Catch ex As Exception

            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True as soon as any data that needs an extension section is found, and False
    ''' otherwise. The checks run in order: the total amounts, additional amounts with perception,
    ''' detraction data, hydrobiological resources, goods transport, supplier data and gold trade
    ''' data.
    ''' </summary>
    Public Function fnCrearUblExtension(ByVal comprobante As ENComprobante) As Boolean

        Dim bSalida As Boolean = False

        Try
            If comprobante.MontosTotales IsNot Nothing Then
                If comprobante.MontosTotales.Gravado IsNot Nothing Then
                    ' The test is >= 0, so a Gravado total of zero already returns True. Only a
                    ' negative total, or a Nothing Gravado, lets the checks go on.
                    If comprobante.MontosTotales.Gravado.Total >= 0 Then
                        Return True
                    End If
                End If

                If comprobante.MontosTotales.Gratuito IsNot Nothing Then
                    If comprobante.MontosTotales.Gratuito.Total >= 0 Then
                        Return True
                    End If
                End If
            End If

            ' Comprobante_MontosAdicionalesGeneral is iterated with no Nothing check, so the
            ' caller must supply a collection. The outer Catch wraps any failure here with
            ' "|Grupo;".
            For Each eMonto In comprobante.Comprobante_MontosAdicionalesGeneral
                ' The eight listed codes never trigger an extension here. Any other code counts
                ' only when its MontoTotal is positive and either its BasePercepcion or its
                ' MontoPercepcion is positive.
                If eMonto.Codigo <> "2003" AndAlso
                    eMonto.Codigo <> "1001" AndAlso
                    eMonto.Codigo <> "1002" AndAlso
                    eMonto.Codigo <> "1003" AndAlso
                    eMonto.Codigo <> "1004" AndAlso
                    eMonto.Codigo <> "2001" AndAlso
                    eMonto.Codigo <> "3001" AndAlso
                    eMonto.Codigo <> "1005" Then

                    ' Val reads the leading numeric part of the text and gives 0 for text that
                    ' does not start with a number, so such amounts never count as positive.
                    If Val(eMonto.MontoTotal) > 0 Then
                        If Val(eMonto.BasePercepcion) > 0 Then
                            Return True
                        ElseIf Val(eMonto.MontoPercepcion) > 0 Then
                            Return True
                        End If
                    End If
                End If
            Next

            Try
                If comprobante.Detraccion IsNot Nothing Then
                    If comprobante.Detraccion.Count > 0 Then
                        For Each eDetraccion In comprobante.Detraccion

                            Dim bValidarAditional As Boolean = False
                            Dim bValidarAditionalFELG As Boolean = True

                            ' When both Porcentaje and ValorReferencial are Nothing, the Monto,
                            ' Porcentaje and ValorReferencial checks are skipped for this entry. A
                            ' detraction with only Monto values then does not trigger the
                            ' extension through this block.
                            If eDetraccion.Porcentaje Is Nothing And eDetraccion.ValorReferencial Is Nothing Then bValidarAditionalFELG = False

                            If bValidarAditionalFELG Then
                                Dim lista As New List(Of ENMonto)
                                If eDetraccion.Monto IsNot Nothing Then
                                    ' An amount counts only when its Codigo passes
                                    ' p_ValidaNuloVacio and its Valor is above zero. For example,
                                    ' Valor 0 with any code is ignored.
                                    lista = (From eMonto In eDetraccion.Monto Where ModUtil.p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0).ToList
                                End If

                                Dim listaPorcentaje As New List(Of ENPorcentaje)

                                If eDetraccion.Porcentaje IsNot Nothing Then
                                    listaPorcentaje = (From ePor In eDetraccion.Porcentaje Where ModUtil.p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0).ToList
                                End If

                                Dim listaValor As New List(Of ENValorReferencial)
                                If eDetraccion.ValorReferencial IsNot Nothing Then
                                    listaValor = (From eValor In eDetraccion.ValorReferencial Where ModUtil.p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0).ToList
                                End If

                                ' One qualifying item in any of the three lists is enough to
                                ' return True.
                                If lista.Count > 0 OrElse listaPorcentaje.Count > 0 OrElse listaValor.Count > 0 Then
                                    Return True
                                End If
                            End If

                            'V2.0
                            'HIDRO
                            If eDetraccion.RecursosHidrobiologicos IsNot Nothing Then
                                If eDetraccion.RecursosHidrobiologicos.Count >= 1 Then
                                    Dim iIndice As Integer = 0
                                    ' Each For Each over a non-empty list returns on its first
                                    ' element, so a hydrobiological entry with any name,
                                    ' description, unloading place or unloading date returns True.
                                    For Each eHidro In eDetraccion.RecursosHidrobiologicos
                                        iIndice += 1
                                        'V2.0
                                        If eHidro.RecursosHidrobiologicos_Nombre IsNot Nothing Then
                                            If eHidro.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                                For Each eElement In eHidro.RecursosHidrobiologicos_Nombre
                                                    Return True
                                                Next
                                            End If
                                        End If

                                        If eHidro.RecursosHidrobiologicos_Descripcion IsNot Nothing Then
                                            If eHidro.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                                For Each eElement In eHidro.RecursosHidrobiologicos_Descripcion
                                                    Return True
                                                Next
                                            End If
                                        End If

                                        If eHidro.RecursosHidrobiologicos_LugarDescarga IsNot Nothing Then
                                            If eHidro.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                                For Each eElement In eHidro.RecursosHidrobiologicos_LugarDescarga
                                                    Return True
                                                Next
                                            End If
                                        End If

                                        If eHidro.RecursosHidrobiologicos_FechaDescarga IsNot Nothing Then
                                            If eHidro.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                                For Each eElement In eHidro.RecursosHidrobiologicos_FechaDescarga
                                                    Return True
                                                Next
                                            End If
                                        End If

                                        'V2.3 Para el Transporte de Pasajeros por Carretera - Marzo 2020
                                        If iIndice = 1 Then
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                            'HIDRO - V2.3 Para el Transporte de Pasajeros por Carretera - Marzo 2020
                            If eDetraccion.TransporteBienes IsNot Nothing Then
                                If eDetraccion.TransporteBienes.Count > 0 Then
                                    For Each eTrans In eDetraccion.TransporteBienes
                                        ' In Visual Basic a Nothing string compares equal to "",
                                        ' so a Nothing field counts as empty in these checks.
                                        If eTrans.NumeroMTC <> "" Then
                                            Return True
                                        End If
                                        If eTrans.ConfiguracionVehicular <> "" Then
                                            Return True
                                        End If
                                        If eTrans.PuntoOrigen <> "" Then
                                            Return True
                                        End If
                                        If eTrans.PuntoDestino <> "" Then
                                            Return True
                                        End If
                                        ' The first transport entry with any filled text field or
                                        ' a positive ValorReferencial returns True.
                                        If eTrans.ValorReferencial > 0 Then
                                            Return True
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If

                'V2.0 PROVEEDORES
                If comprobante.Proveedor IsNot Nothing Then
                    If comprobante.Proveedor.Count > 0 Then
                        For Each eProveedor In comprobante.Proveedor
                            ' The first supplier with any of these four fields non-empty returns
                            ' True.
                            If eProveedor.NumeroExpediente <> "" Then
                                Return True
                            End If
                            If eProveedor.CodigoUnidadEjecutora <> "" Then
                                Return True
                            End If
                            If eProveedor.NumeroProcesoSeleccion <> "" Then
                                Return True
                            End If
                            If eProveedor.NumeroContrato <> "" Then
                                Return True
                            End If
                        Next
                    End If
                End If

                'V2.0 COMERCIALIZACION DE ORO Si es 07 / 12 / 02
                If comprobante.Comercializacion IsNot Nothing Then
                    If comprobante.Comercializacion.Count > 0 Then
                        For Each eComer In comprobante.Comercializacion
                            ' The first gold-trade entry with any of these five fields non-empty
                            ' returns True.
                            If eComer.CodigoConcesionMinera <> "" Then
                                Return True
                            End If
                            If eComer.NroDeclaracionCompromiso <> "" Then
                                Return True
                            End If
                            If eComer.NroRegistroEspecial <> "" Then
                                Return True
                            End If
                            If eComer.NroResolucionAutoriza <> "" Then
                                Return True
                            End If
                            If eComer.LeyMineral <> "" Then
                                Return True
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                ' A failure in the detraction, supplier or gold checks is wrapped here with
                ' "|Proc;" and then wrapped again by the outer Catch. The final message therefore
                ' reads "|Grupo;<step> Motivo;|Proc;<step> Motivo;<original>".
                Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            End Try

            ' Reached only when no check returned True, so the method returns False.
            bSalida = False

        Catch ex As Exception
            ' _strGrupo is never set in this function, so it names the last generator method that
            ' set it, or holds whatever value it had before any did.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

        Return bSalida

    End Function

End Class

' Writes sections of a UBL 2.1 XML document through an XmlTextWriter that the caller has already
' positioned inside an open parent element. The sections are the header data (version, ID, date,
' time, notes, currency), additional monetary totals, coded additional properties for detraction,
' transport, supplier and commercialization data, and additional document references. Each method
' writes sibling elements and closes every element it opens, so the order in which the caller
' invokes them decides the order of the output. Every method first stores its own label in the
' shared _strGrupo field. It then rethrows any failure as a new Exception whose message joins that
' label and the original message, so the error text shows which section failed.
Imports System.Xml
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Xml.Schema
Imports log4net

Partial Public Class GeneraNCXML_2_1

    ''' <summary>
    ''' For each detraction entry, optionally writes one AdditionalMonetaryTotal, then
    ''' AdditionalProperty elements for hydrobiological resource names and transport data. After the
    ''' loop it writes supplier properties (IDs 5000–5003) and commercialization properties (IDs
    ''' 6000–6004) taken from the comprobante itself. Those two blocks sit outside the detraction
    ''' checks, so they are written even when detracciones is Nothing or empty. Each property is
    ''' written only when its source text is not empty, and the order of the If blocks fixes the
    ''' order of the IDs in the output.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As XmlTextWriter, ByVal detracciones As List(Of ENDetraccion), comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante_Detraccion"
        Try
            If Not detracciones Is Nothing Then
                If detracciones.Count > 0 Then
                    For Each oDetraccion As ENDetraccion In detracciones
                        With writer
                            Dim vMostrarTotal As Boolean = True
                            ' vMostrarTotal becomes False only when all three lists are Nothing.
                            ' An empty but non-null list still passes here, and the filtered
                            ' counts below then decide whether anything is written.
                            If oDetraccion.Monto Is Nothing And oDetraccion.Porcentaje Is Nothing And oDetraccion.ValorReferencial Is Nothing Then
                                vMostrarTotal = False
                            End If
                            If vMostrarTotal = True Then
                                Dim Montos As New List(Of ENMonto)
                                If Not oDetraccion.Monto Is Nothing Then
                                    Montos = oDetraccion.Monto.Where(Function(eMonto) p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0).ToList
                                End If
                                Dim Porcentajes As New List(Of ENPorcentaje)
                                If Not oDetraccion.Porcentaje Is Nothing Then
                                    ' Percentages with a zero or negative value, or with a code
                                    ' rejected by p_ValidaNuloVacio, are dropped. For example, a
                                    ' single percentage of 0 leaves this list empty, and no
                                    ' Percent element is produced.
                                    Porcentajes = oDetraccion.Porcentaje.Where(Function(ePor) p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0).ToList
                                End If
                                Dim ValorReferenciales As New List(Of ENValorReferencial)
                                If Not oDetraccion.ValorReferencial Is Nothing Then
                                    ValorReferenciales = oDetraccion.ValorReferencial.Where(Function(eValor) p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0).ToList
                                End If

                                ' Only a valid percentage or reference value opens the element;
                                ' amounts in Monto alone never cause AdditionalMonetaryTotal to be
                                ' written here.
                                If Porcentajes.Count > 0 Or ValorReferenciales.Count > 0 Then
                                    Dim mostroCodigos As Boolean = False
                                    .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                                    ' The filtered lists above decide whether this element is
                                    ' written at all. The values written below come from the first
                                    ' item of each filtered list, and any later items are
                                    ' ignored.
                                    If Not oDetraccion.ValorReferencial Is Nothing Then
                                        If ValorReferenciales.Count >= 1 Then
                                            Dim eValorReferencial As ENValorReferencial = ValorReferenciales.Item(0)
                                            ' evdaria:ID is written only once per element. It takes
                                            ' the reference value's code when one exists and falls
                                            ' back to the percentage's code otherwise, and it is
                                            ' written before the amounts.
                                            If mostroCodigos = False Then
                                                p_WriteElementString(writer, eValorReferencial.Codigo, "evdaria:ID", "CodigoMontoDetraccion", "M")
                                                mostroCodigos = True
                                            End If
                                            ' The reference amount carries the document currency
                                            ' as its currencyID attribute, the same
                                            ' comprobante.Moneda used for every amount in this
                                            ' class.
                                            .WriteStartElement("evdaria:ReferenceAmount")
                                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                            ' Rounded to two decimals and formatted with "#0.00",
                                            ' so 1234.567 becomes "1234.57" and 0.5 becomes
                                            ' "0.50".
                                            p_WriteValues(writer, Math.Round(eValorReferencial.Valor, 2).ToString("#0.00"), "ValorReferenciaDetraccion", "M")
                                            .WriteEndElement()
                                        End If
                                    End If
                                    If Not oDetraccion.Porcentaje Is Nothing Then
                                        If Porcentajes.Count >= 1 Then
                                            Dim ePorcentaje As ENPorcentaje = Porcentajes.Item(0)
                                            If mostroCodigos = False Then
                                                p_WriteElementString(writer, ePorcentaje.Codigo, "evdaria:ID", "CodigoMontoDetraccion", "M")
                                                mostroCodigos = True
                                            End If
                                            ' Unlike the reference amount, the percentage is
                                            ' rounded but written without a format string. A value
                                            ' of 4 is written as "4" and 12.5 as "12.5", not with
                                            ' two fixed decimals.
                                            p_WriteElementString(writer, Math.Round(ePorcentaje.Valor, 2).ToString(), "evdaria:Percent", "ValorPorcentajeDetraccion", "M")
                                        End If
                                    End If
                                    .WriteEndElement()
                                End If
                            End If


                            'Recursos Hidrobiologicos
                            If Not oDetraccion.RecursosHidrobiologicos Is Nothing Then
                                If oDetraccion.RecursosHidrobiologicos.Count >= 1 Then
                                    ' contador is 1 after the first pass, and the check at the end
                                    ' of the loop exits there. As a result, only the first
                                    ' resource's names are written, and each name becomes one
                                    ' AdditionalProperty holding its code and name.
                                    Dim contador As Integer = 0
                                    For Each Recurso As ENRecursosHidrobiologicos In oDetraccion.RecursosHidrobiologicos
                                        contador += 1
                                        If Not Recurso.RecursosHidrobiologicos_Nombre Is Nothing Then
                                            If Recurso.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                                For Each Recurso_Nombre As ENRecursosHidrobiologicos_Nombre In Recurso.RecursosHidrobiologicos_Nombre
                                                    .WriteStartElement("evdaria:AdditionalProperty")
                                                    p_WriteElementString(writer, Recurso_Nombre.Codigo, "evdaria:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                                                    p_WriteElementString(writer, Recurso_Nombre.Nombre, "evdaria:Value", "NombreRecursosHidrobiologicos_Nombre", "M")
                                                    .WriteEndElement()
                                                Next
                                            End If
                                        End If
                                        If contador = 1 Then
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                            'Transportes bienes
                            If Not oDetraccion.TransporteBienes Is Nothing Then
                                If oDetraccion.TransporteBienes.Count > 0 Then
                                    For Each oTransporteBienes As ENTransporteBienes In oDetraccion.TransporteBienes
                                        ' In Visual Basic, comparing a Nothing string with ""
                                        ' yields True, so a Nothing field is skipped just like an
                                        ' empty one in this check and in the checks below.
                                        If Not oTransporteBienes.NumeroMTC = "" Then
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            ' Fixed IDs 3006 to 3010 label the MTC number, vehicle
                                            ' configuration, origin, destination and reference
                                            ' value, in that order, for every transport entry.
                                            p_WriteElementString(writer, "3006", "evdaria:ID", "NumeroMTC", "M")
                                            p_WriteElementString(writer, oTransporteBienes.NumeroMTC, "evdaria:Value", "NumeroMTC", "M")
                                            .WriteEndElement() 'evdaria:AdditionalProperty
                                        End If
                                        If Not oTransporteBienes.ConfiguracionVehicular = "" Then
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            p_WriteElementString(writer, "3007", "evdaria:ID", "ConfiguracionVehicular", "M")
                                            p_WriteElementString(writer, oTransporteBienes.ConfiguracionVehicular, "evdaria:Value", "ConfiguracionVehicular", "M")
                                            .WriteEndElement() 'evdaria:AdditionalProperty
                                        End If
                                        If Not oTransporteBienes.PuntoOrigen = "" Then
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            p_WriteElementString(writer, "3008", "evdaria:ID", "PuntoOrigen", "M")
                                            p_WriteElementString(writer, oTransporteBienes.PuntoOrigen, "evdaria:Value", "PuntoOrigen", "M")
                                            .WriteEndElement() 'evdaria:AdditionalProperty
                                        End If
                                        If Not oTransporteBienes.PuntoDestino = "" Then
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            p_WriteElementString(writer, "3009", "evdaria:ID", "PuntoDestino", "M")
                                            p_WriteElementString(writer, oTransporteBienes.PuntoDestino, "evdaria:Value", "PuntoDestino", "M")
                                            .WriteEndElement() 'evdaria:AdditionalProperty
                                        End If
                                        ' Only a positive reference value is written. Its text
                                        ' comes from ProcesaFactura.f_transformar_decimales rather
                                        ' than from the rounding used elsewhere in this file, and
                                        ' a new ProcesaFactura is created for each such entry.
                                        If oTransporteBienes.ValorReferencial > 0 Then
                                            Dim Impresion As New ProcesaFactura
                                            .WriteStartElement("evdaria:AdditionalProperty")
                                            p_WriteElementString(writer, "3010", "evdaria:ID", "ValorReferencial", "M")
                                            p_WriteElementString(writer, Impresion.f_transformar_decimales(CDec(oTransporteBienes.ValorReferencial)), "evdaria:Value", "ValorReferencial", "M")
                                            .WriteEndElement() 'evdaria:AdditionalProperty
                                        End If
                                    Next
                                End If
                            End If
                        End With
                    Next


                End If
            End If
            'Proveedor
            If Not comprobante.Proveedor Is Nothing Then
                If comprobante.Proveedor.Count > 0 Then
                    For Each eProveedor As ENProveedor In comprobante.Proveedor
                        If Not eProveedor.NumeroExpediente = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5000", "evdaria:ID", "NumeroExpediente", "M")
                            p_WriteElementString(writer, eProveedor.NumeroExpediente, "evdaria:Value", "NumeroExpediente", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                        If Not eProveedor.CodigoUnidadEjecutora = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5001", "evdaria:ID", "CodigoUnidadEjecutora", "M")
                            p_WriteElementString(writer, eProveedor.CodigoUnidadEjecutora, "evdaria:Value", "CodigoUnidadEjecutora", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                        If Not eProveedor.NumeroProcesoSeleccion = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5002", "evdaria:ID", "NumeroProcesoSeleccion", "M")
                            p_WriteElementString(writer, eProveedor.NumeroProcesoSeleccion, "evdaria:Value", "NumeroProcesoSeleccion", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                        If Not eProveedor.NumeroContrato = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "5003", "evdaria:ID", "NumeroContrato", "M")
                            p_WriteElementString(writer, eProveedor.NumeroContrato, "evdaria:Value", "NumeroContrato", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                    Next
                End If
            End If


            ' Commercialization entries follow the same pattern, with IDs 6000 to 6004, and are
            ' written after all detraction and supplier properties.
            If Not comprobante.Comercializacion Is Nothing Then
                If comprobante.Comercializacion.Count > 0 Then
                    For Each eComercializacion As ENComercializacion In comprobante.Comercializacion
                        If Not eComercializacion.CodigoConcesionMinera = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6000", "evdaria:ID", "CodigoConcesionMinera", "M")
                            p_WriteElementString(writer, eComercializacion.CodigoConcesionMinera, "evdaria:Value", "CodigoConcesionMinera", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                        If Not eComercializacion.NroDeclaracionCompromiso = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6001", "evdaria:ID", "NroDeclaracionCompromiso", "M")
                            p_WriteElementString(writer, eComercializacion.NroDeclaracionCompromiso, "evdaria:Value", "NroDeclaracionCompromiso", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                        If Not eComercializacion.NroRegistroEspecial = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6002", "evdaria:ID", "NroRegistroEspecial", "M")
                            p_WriteElementString(writer, eComercializacion.NroRegistroEspecial, "evdaria:Value", "NroRegistroEspecial", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                        If Not eComercializacion.NroResolucionAutoriza = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6003", "evdaria:ID", "NroResolucionAutoriza", "M")
                            p_WriteElementString(writer, eComercializacion.NroResolucionAutoriza, "evdaria:Value", "NroResolucionAutoriza", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                        If Not eComercializacion.LeyMineral = "" Then
                            writer.WriteStartElement("evdaria:AdditionalProperty")
                            p_WriteElementString(writer, "6004", "evdaria:ID", "LeyMineral", "M")
                            p_WriteElementString(writer, eComercializacion.LeyMineral, "evdaria:Value", "LeyMineral", "M")
                            writer.WriteEndElement() 'evdaria:AdditionalProperty
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' This method prefixes the message with "|Proc;", while the other methods in this file
            ' use "|Grupo;". Any code that parses these messages has to accept both prefixes.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the taxed total under ID 1001 and the free total under ID 1004 from
    ''' comprobante.MontosTotales, then one AdditionalMonetaryTotal per qualifying entry of
    ''' listaMontosAdicionales. The list must not be Nothing, because the For Each would then throw,
    ''' and that error would surface through the wrapped exception.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_MontosAdicionales(ByRef writer As XmlTextWriter, ByVal listaMontosAdicionales As List(Of ENComprobanteMontosAdicionales), comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante_MontosAdicionales"
        Try
            'GRAVADO
            If Not comprobante.MontosTotales Is Nothing Then
                If Not comprobante.MontosTotales.Gravado Is Nothing Then
                    ' The test uses >= 0, so a zero taxed total is still written as "0.00"; only a
                    ' negative total suppresses the element.
                    If comprobante.MontosTotales.Gravado.Total >= 0 Then
                        With writer
                            .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                            p_WriteElementString(writer, "1001", "evdaria:ID", "1001", "M")
                            .WriteStartElement("evdaria:PayableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gravado.Total, 2).ToString("#0.00"), "MontoTotal", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If
                End If
                'GRATUITO
                If Not comprobante.MontosTotales.Gratuito Is Nothing Then
                    ' The free total follows the same rule under ID 1004, and it is written after
                    ' 1001 whenever both are present.
                    If comprobante.MontosTotales.Gratuito.Total >= 0 Then
                        With writer
                            .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                            p_WriteElementString(writer, "1004", "evdaria:ID", "1004", "M")
                            .WriteStartElement("evdaria:PayableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(comprobante.MontosTotales.Gratuito.Total, 2).ToString("#0.00"), "MontoTotal", "M")
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If
                End If
            End If

            'AdditionalMonetaryTotal
            For Each eMontosAdic As ENComprobanteMontosAdicionales In listaMontosAdicionales
                With writer
                    ' Entries with codes 1001, 1002, 1003, 1004, 1005, 2001, 2003 or 3001 are
                    ' skipped here. As a result, 1001 and 1004 never appear twice alongside the
                    ' totals written above. For example, an entry with code "2005" is written,
                    ' while one with code "2001" is ignored.
                    If p_ValidaNuloVacio(eMontosAdic.Codigo) And eMontosAdic.Codigo <> "2003" AndAlso eMontosAdic.Codigo <> "1001" AndAlso eMontosAdic.Codigo <> "1002" AndAlso eMontosAdic.Codigo <> "1003" AndAlso eMontosAdic.Codigo <> "1004" AndAlso eMontosAdic.Codigo <> "2001" AndAlso eMontosAdic.Codigo <> "3001" AndAlso eMontosAdic.Codigo <> "1005" Then
                        'evdaria:AdditionalMonetaryTotal
                        .WriteStartElement("evdaria:AdditionalMonetaryTotal") 'inicio monto
                        p_WriteElementString(writer, eMontosAdic.Codigo, "evdaria:ID", "Codigo", "M")
                        ' Val reads the leading numeric text and returns 0 for text that does not
                        ' start with a number. A base such as "abc" therefore gives no
                        ' ReferenceAmount, and a base of "150.5" writes "150.5" as-is through
                        ' CStr, without rounding.
                        If Val(eMontosAdic.BasePercepcion) > 0 Then
                            .WriteStartElement("evdaria:ReferenceAmount") 'evdaria:ReferenceAmount
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, CStr(eMontosAdic.BasePercepcion), "BasePercepcion", "C")
                            .WriteEndElement() 'evdaria:ReferenceAmount
                        End If
                        ' A payable amount of zero is written as "0.00". A negative MontoTotal
                        ' leaves the element without a PayableAmount while still writing its ID.
                        If eMontosAdic.MontoTotal >= 0 Then
                            .WriteStartElement("evdaria:PayableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(eMontosAdic.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "M")
                            .WriteEndElement()
                        End If
                        ' The perception amount is written only when it is positive, rounded to
                        ' two decimals in the same "#0.00" form as the payable amount.
                        If Val(eMontosAdic.MontoPercepcion) > 0 Then
                            .WriteStartElement("evdaria:TotalAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(eMontosAdic.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")
                            .WriteEndElement()
                        End If
                        .WriteEndElement() 'fin monto
                    End If
                End With
            Next
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the document header in this sequence: fixed UBL version "2.1" and customization
    ''' "2.0", then the ID, issue date, optional issue time, notes and currency code. The ID joins
    ''' Serie and Numero with a hyphen and no padding, so Serie "F001" with Numero "123" gives
    ''' "F001-123".
    ''' </summary>
    Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer
                .WriteElementString("cbc:UBLVersionID", "2.1")
                .WriteElementString("cbc:CustomizationID", "2.0")
                p_WriteElementString(writer, comprobante.Serie & "-" & comprobante.Numero, "cbc:ID", "SerieNumero", "M")
                ' The "yyyy-MM-dd" pattern fixes the date layout; for instance, the ninth of March
                ' of a given year is written with month 03 and day 09.
                p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")

                ' The time is optional. When present, CDate parses the text and "HH:mm:ss" writes
                ' it in 24-hour form, so "2:05:09 PM" becomes "14:05:09". Text that CDate cannot
                ' parse throws, and the wrapper below reports that error under this method's
                ' label.
                If p_ValidaNuloVacio(comprobante.HoraEmision) Then
                    p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
                End If

                If Not comprobante.ComprobantePropiedadesAdicionales Is Nothing Then
                    Dim ePropAdic As New List(Of ENComprobantePropiedadesAdicionales)
                    Dim [continue] As Boolean = False
                    ' Only properties whose code and value both pass p_ValidaNuloVacio become
                    ' notes. Each note carries its code as the languageLocaleID attribute and its
                    ' value as the element text.
                    ePropAdic = comprobante.ComprobantePropiedadesAdicionales.Where(Function(ePar) p_ValidaNuloVacio(ePar.Codigo) And p_ValidaNuloVacio(ePar.Valor)).ToList
                    If ePropAdic.Count = 0 Then
                        [continue] = True
                    End If
                    If [continue] = False Then
                        For Each eProp As ENComprobantePropiedadesAdicionales In ePropAdic
                            .WriteStartElement("cbc:Note")
                            p_WriteAtributotString(writer, eProp.Codigo, "languageLocaleID", "languageLocaleID", "M")
                            p_WriteValues(writer, eProp.Valor, "Valor", "M")
                            .WriteEndElement()
                        Next
                    End If
                End If
                ' The currency code element carries fixed list attributes, and its text is
                ' comprobante.Moneda. The same code is used as currencyID on every amount written
                ' by the other methods.
                .WriteStartElement("cbc:DocumentCurrencyCode")
                p_WriteAtributotString(writer, "ISO 4217 Alpha", "listID", "listID", "M")
                p_WriteAtributotString(writer, "United Nations Economic Commission for Europe", "listAgencyName", "listAgencyName", "M")
                p_WriteAtributotString(writer, "Currency", "listName", "listName", "M")
                p_WriteValues(writer, comprobante.Moneda, "Moneda", "M")
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one AdditionalDocumentReference per referenced document, containing its serie-numero
    ''' ID and its document type code. The label stored in _strGrupo is "p_NotaReferenciaActivos",
    ''' not this method's full name, so error messages from here carry that shorter label.
    ''' </summary>
    Private Sub p_Genera_NotaReferenciaActivos(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_NotaReferenciaActivos"
        Try
            If Not comprobante.ComprobanteRefActivos Is Nothing Then
                If comprobante.ComprobanteRefActivos.Count > 0 Then
                    For Each eNotaRefActivos As ENComprobanteNotaDocRefActivos In comprobante.ComprobanteRefActivos
                        With writer
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            ' The ID is built even if serie or numero is empty; when both are
                            ' empty, the resulting text is a lone "-".
                            p_WriteElementString(writer, eNotaRefActivos.serie & "-" & eNotaRefActivos.numero, "cbc:ID", "NumeroDocumento", "C")
                            p_WriteElementString(writer, eNotaRefActivos.TipoComprobante, "cbc:DocumentTypeCode", "TipoDocumento", "C")
                            .WriteEndElement()
                        End With
                    Next

                End If
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

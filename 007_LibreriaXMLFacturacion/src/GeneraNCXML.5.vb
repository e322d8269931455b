' Writes fragments of a UBL-style XML document through a shared XmlTextWriter: the header fields
' (version, identifier, issue date and time, notes, currency), references to related documents,
' additional monetary totals, and AdditionalMonetaryTotal or AdditionalProperty blocks built from
' detraction, supplier and commercialization data. Each method writes only child elements and
' closes every element it opens, so the caller must already have the parent element open. The
' order in which the caller invokes these methods becomes the element order in the output. Every
' method first stores its group name in the shared field _strGrupo. On any exception it rethrows a
' new Exception whose message holds that group name and the original message.
Imports System.Xml, System.IO, Libreria.XML.Facturacion.ModUtil, System.Security.Cryptography
Imports System.Text, log4net

Partial Public Class GeneraNCXML

#Region "Impresión XML"

  ''' <summary>
  ''' For each detraction entry, writes at most one AdditionalMonetaryTotal, then one
  ''' AdditionalProperty per goods or service item, account number, hydrobiological item and
  ''' transport field. After the loop it writes supplier and commercialization properties taken from
  ''' the document itself. A null or empty detraction list skips only the loop, so the supplier and
  ''' commercialization blocks still run and comprobante itself must not be Nothing.
  ''' </summary>
  Private Sub p_Genera_DatosComprobante_Detraccion(ByRef writer As XmlTextWriter _
                                               , detracciones As List(Of ENDetraccion) _
                                               , comprobante As ENComprobante)
    ' Set before any work so the catch below can name this group in its error message.
    _strGrupo = "p_Genera_DatosComprobante_Detraccion"
    Try
      If detracciones IsNot Nothing Then
        If detracciones.Count > 0 Then
          For Each _detraccion In detracciones
            With writer
              Dim _imprimirDetraccionMonetario As Boolean = True
              ' When all three source collections are Nothing there is nothing to filter, so the
              ' monetary block is skipped outright; collections that exist but hold only invalid
              ' entries are caught later by the filtered counts.
              If _detraccion.Monto Is Nothing And _detraccion.Porcentaje Is Nothing And _detraccion.ValorReferencial Is Nothing Then _imprimirDetraccionMonetario = False
              If _imprimirDetraccionMonetario Then
                Dim _montos As New List(Of ENMonto)

                ' Keeps only entries whose code passes p_ValidaNuloVacio and whose value is
                ' strictly positive, so a value of 0 or below is dropped. When the source is
                ' Nothing the list stays empty rather than Nothing, which keeps the Count checks
                ' below valid.
                If _detraccion.Monto IsNot Nothing Then _montos = (From eMonto In _detraccion.Monto Where p_ValidaNuloVacio(eMonto.Codigo) = True And eMonto.Valor > 0).ToList

                Dim _porcentajes As New List(Of ENPorcentaje)
                ' Percentages and reference values use the same filter as amounts: a valid code
                ' and a value above zero.
                If _detraccion.Porcentaje IsNot Nothing Then _porcentajes = (From ePor In _detraccion.Porcentaje Where p_ValidaNuloVacio(ePor.Codigo) = True And ePor.Valor > 0).ToList

                Dim _valoresReferenciales As New List(Of ENValorReferencial)
                If _detraccion.ValorReferencial IsNot Nothing Then _valoresReferenciales = (From eValor In _detraccion.ValorReferencial Where p_ValidaNuloVacio(eValor.Codigo) = True And eValor.Valor > 0).ToList

                ' The filtered lists decide whether AdditionalMonetaryTotal is written at all.
                ' The values written below come from the first entry of each filtered list.
                If _montos.Count > 0 Or _porcentajes.Count > 0 Or _valoresReferenciales.Count > 0 Then
                  ' Makes cbc:ID appear exactly once per monetary total, taken from the first
                  ' non-empty category in the order reference value, amount, percentage. For
                  ' example, with no reference value but one amount coded X and one percentage
                  ' coded Y, the ID is X and Y is never written.
                  Dim flagTotTaxDetraccion As Boolean = False
                  .WriteStartElement("sac:AdditionalMonetaryTotal")

                  'valor referencial
                  If _valoresReferenciales.Count > 0 Then
                    ' Only the first valid reference value is written; any further entries in the
                    ' filtered list are ignored, and the same holds for amounts and percentages.
                    Dim _valorReferencial = _valoresReferenciales(0)
                    If flagTotTaxDetraccion = False Then
                      p_WriteElementString(writer, _valorReferencial.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                      flagTotTaxDetraccion = True
                    End If
                    .WriteStartElement("sac:ReferenceAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    ' Rounded to two decimals and padded by the #0.00 pattern, so 7 becomes 7.00
                    ' and 0.5 becomes 0.50.
                    p_WriteValues(writer, Math.Round(_valorReferencial.Valor, 2).ToString("#0.00"), "ValorReferenciaDetraccion", "M")
                    .WriteEndElement()
                  End If

                  'monto
                  If _montos.Count > 0 Then
                    Dim _Monto = _montos(0)
                    If flagTotTaxDetraccion = False Then
                      p_WriteElementString(writer, _Monto.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                      flagTotTaxDetraccion = True
                    End If
                    ' The amount goes under cbc:PayableAmount, with the document currency as
                    ' currencyID and the same two-decimal format as the reference value.
                    .WriteStartElement("cbc:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                    p_WriteValues(writer, Math.Round(_Monto.Valor, 2).ToString("#0.00"), "ValorMontoDetraccion", "M")
                    .WriteEndElement()
                    flagTotTaxDetraccion = True
                  End If

                  'porcentaje
                  If _porcentajes.Count > 0 Then
                    Dim _Percent = _porcentajes(0)
                    If flagTotTaxDetraccion = False Then
                      p_WriteElementString(writer, _Percent.Codigo, "cbc:ID", "CodigoMontoDetraccion", "M")
                      flagTotTaxDetraccion = True
                    End If

                    ' Unlike the amounts, the percentage is rounded but not padded by a format
                    ' pattern, so a whole value such as 4 can be written without decimals.
                    p_WriteElementString(writer, Math.Round(_Percent.Valor, 2).ToString(), "cbc:Percent", "ValorPorcentajeDetraccion", "M")
                  End If

                  ' Closes sac:AdditionalMonetaryTotal in the same branch that opened it, keeping
                  ' the writer balanced when no valid entry exists.
                  .WriteEndElement()
                End If
              End If

              '5. BienesServiciosDetraccion
              If _detraccion.BienesServicios IsNot Nothing AndAlso Not _detraccion.BienesServicios.Count < 1 Then
                For Each _biensServ In _detraccion.BienesServicios
                  .WriteStartElement("sac:AdditionalProperty")
                  p_WriteElementString(writer, _biensServ.Codigo, "cbc:ID", "CodigoBienesServiciosDetraccion", "M")
                  p_WriteElementString(writer, _biensServ.Valor, "cbc:Value", "ValorBienesServiciosDetraccion", "M")
                  .WriteEndElement()
                Next
              End If

              '6. NumeroCuentaDetraccion
              If _detraccion.NumeroCuenta IsNot Nothing AndAlso Not _detraccion.NumeroCuenta.Count < 1 Then
                For Each _NumeroCuenta In _detraccion.NumeroCuenta
                  .WriteStartElement("sac:AdditionalProperty")
                  p_WriteElementString(writer, _NumeroCuenta.Codigo, "cbc:ID", "CodigoNumeroCuentaDetraccion", "M")
                  p_WriteElementString(writer, _NumeroCuenta.Valor, "cbc:Value", "ValorNumeroCuentaDetraccion", "M")
                  .WriteEndElement()
                Next
              End If

              '7. RecursosHidrobiologicosDetraccion
              If _detraccion.RecursosHidrobiologicos IsNot Nothing AndAlso Not _detraccion.RecursosHidrobiologicos.Count < 1 Then
                For Each _RecursosHidrobiologicos In _detraccion.RecursosHidrobiologicos
                  If _RecursosHidrobiologicos.RecursosHidrobiologicos_Nombre IsNot Nothing AndAlso Not _RecursosHidrobiologicos.RecursosHidrobiologicos_Nombre.Count < 1 Then
                    For Each _RecursosHidrobiologicos_Nombre In _RecursosHidrobiologicos.RecursosHidrobiologicos_Nombre
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, _RecursosHidrobiologicos_Nombre.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Nombre", "M")
                      p_WriteElementString(writer, _RecursosHidrobiologicos_Nombre.Nombre, "cbc:Value", "NombreRecursosHidrobiologicos_Nombre", "M")
                      .WriteEndElement()
                    Next
                  End If
                  If _RecursosHidrobiologicos.RecursosHidrobiologicos_Descripcion IsNot Nothing AndAlso Not _RecursosHidrobiologicos.RecursosHidrobiologicos_Descripcion.Count < 1 Then
                    For Each _RecursosHidrobiologicos_Descripcion In _RecursosHidrobiologicos.RecursosHidrobiologicos_Descripcion
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, _RecursosHidrobiologicos_Descripcion.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_Descripcion", "M")
                      p_WriteElementString(writer, _RecursosHidrobiologicos_Descripcion.Descripcion, "cbc:Value", "DescripcionRecursosHidrobiologicos_Descripcion", "M")
                      .WriteEndElement()
                    Next
                  End If
                  If _RecursosHidrobiologicos.RecursosHidrobiologicos_LugarDescarga IsNot Nothing AndAlso Not _RecursosHidrobiologicos.RecursosHidrobiologicos_LugarDescarga.Count < 1 Then
                    For Each _RecursosHidrobiologicos_LugarDescarga In _RecursosHidrobiologicos.RecursosHidrobiologicos_LugarDescarga
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, _RecursosHidrobiologicos_LugarDescarga.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_LugarDescarga", "M")
                      p_WriteElementString(writer, _RecursosHidrobiologicos_LugarDescarga.LugarDescarga, "cbc:Value", "LugarRecursosHidrobiologicos_LugarDescarga", "M")
                      .WriteEndElement()
                    Next
                  End If

                  If _RecursosHidrobiologicos.RecursosHidrobiologicos_FechaDescarga IsNot Nothing AndAlso Not _RecursosHidrobiologicos.RecursosHidrobiologicos_FechaDescarga.Count < 1 Then
                    For Each _RecursosHidrobiologicos_FechaDescarga In _RecursosHidrobiologicos.RecursosHidrobiologicos_FechaDescarga
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, _RecursosHidrobiologicos_FechaDescarga.Codigo, "cbc:ID", "CodigoRecursosHidrobiologicos_FechaDescarga", "M")
                      ' The date is written in year-month-day form with dashes, whatever time of
                      ' day the value carries.
                      p_WriteElementString(writer, _RecursosHidrobiologicos_FechaDescarga.FechaDescarga.ToString("yyyy-MM-dd"), "cbc:Value", "LugarRecursosHidrobiologicos_FechaDescarga", "M")
                      .WriteEndElement()
                    Next
                  End If
                Next
              End If

              '2000 Datos del Transporte
              If _detraccion.TransporteBienes IsNot Nothing Then
                If _detraccion.TransporteBienes.Count > 0 Then
                  For Each _Det_Trans_Bienes In _detraccion.TransporteBienes
                    ' In Visual Basic a Nothing string compares equal to the empty string, so a
                    ' field that is Nothing or empty is skipped. Each remaining transport field
                    ' becomes one AdditionalProperty with a fixed code from 3006 to 3010.
                    If _Det_Trans_Bienes.NumeroMTC <> "" Then
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, "3006", "cbc:ID", "NumeroMTC", "M")
                      p_WriteElementString(writer, _Det_Trans_Bienes.NumeroMTC, "cbc:Value", "NumeroMTC", "M")
                      .WriteEndElement()
                    End If
                    If _Det_Trans_Bienes.ConfiguracionVehicular <> "" Then
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, "3007", "cbc:ID", "ConfiguracionVehicular", "M")
                      p_WriteElementString(writer, _Det_Trans_Bienes.ConfiguracionVehicular, "cbc:Value", "ConfiguracionVehicular", "M")
                      .WriteEndElement()
                    End If
                    If _Det_Trans_Bienes.PuntoOrigen <> "" Then
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, "3008", "cbc:ID", "PuntoOrigen", "M")
                      p_WriteElementString(writer, _Det_Trans_Bienes.PuntoOrigen, "cbc:Value", "PuntoOrigen", "M")
                      .WriteEndElement()
                    End If
                    If _Det_Trans_Bienes.PuntoDestino <> "" Then
                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, "3009", "cbc:ID", "PuntoDestino", "M")
                      p_WriteElementString(writer, _Det_Trans_Bienes.PuntoDestino, "cbc:Value", "PuntoDestino", "M")
                      .WriteEndElement()
                    End If

                    ' The reference value is written only when positive and is formatted by
                    ' ProcesaFactura.f_transformar_decimales instead of the local two-decimal
                    ' pattern; a new ProcesaFactura is created for each such transport entry.
                    If _Det_Trans_Bienes.ValorReferencial > 0.0 Then
                      Dim procesaFactura As New ProcesaFactura

                      .WriteStartElement("sac:AdditionalProperty")
                      p_WriteElementString(writer, "3010", "cbc:ID", "ValorReferencial", "M")
                      p_WriteElementString(writer, procesaFactura.f_transformar_decimales(_Det_Trans_Bienes.ValorReferencial), "cbc:Value", "ValorReferencial", "M")
                      .WriteEndElement()
                    End If

                  Next

                End If
              End If
            End With
          Next
        End If
      End If
      ' Runs outside the detraction checks, so supplier properties are written even when no
      ' detraction exists. Each non-empty supplier field gets a fixed code from 5000 to 5003, and
      ' the writer is called directly because this block sits outside the With.
      If comprobante.Proveedor IsNot Nothing Then
        If comprobante.Proveedor.Count > 0 Then
          For Each _Proveedor In comprobante.Proveedor
            If _Proveedor.NumeroExpediente <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "5000", "cbc:ID", "NumeroExpediente", "M")
              p_WriteElementString(writer, _Proveedor.NumeroExpediente, "cbc:Value", "NumeroExpediente", "M")
              writer.WriteEndElement()
            End If
            If _Proveedor.CodigoUnidadEjecutora <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "5001", "cbc:ID", "CodigoUnidadEjecutora", "M")
              p_WriteElementString(writer, _Proveedor.CodigoUnidadEjecutora, "cbc:Value", "CodigoUnidadEjecutora", "M")
              writer.WriteEndElement()
            End If
            If _Proveedor.NumeroProcesoSeleccion <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "5002", "cbc:ID", "NumeroProcesoSeleccion", "M")
              p_WriteElementString(writer, _Proveedor.NumeroProcesoSeleccion, "cbc:Value", "NumeroProcesoSeleccion", "M")
              writer.WriteEndElement()
            End If
            If _Proveedor.NumeroContrato <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "5003", "cbc:ID", "NumeroContrato", "M")
              p_WriteElementString(writer, _Proveedor.NumeroContrato, "cbc:Value", "NumeroContrato", "M")
              writer.WriteEndElement()
            End If
          Next
        End If
      End If

      ' Commercialization entries follow the same rule with fixed codes 6000 to 6004; fields that
      ' are Nothing or empty are left out.
      If comprobante.Comercializacion IsNot Nothing Then

        If comprobante.Comercializacion.Count > 0 Then
          For Each _Comercial In comprobante.Comercializacion
            If _Comercial.CodigoConcesionMinera <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "6000", "cbc:ID", "CodigoConcesionMinera", "M")
              p_WriteElementString(writer, _Comercial.CodigoConcesionMinera, "cbc:Value", "CodigoConcesionMinera", "M")
              writer.WriteEndElement()
            End If
            If _Comercial.NroDeclaracionCompromiso <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "6001", "cbc:ID", "NroDeclaracionCompromiso", "M")
              p_WriteElementString(writer, _Comercial.NroDeclaracionCompromiso, "cbc:Value", "NroDeclaracionCompromiso", "M")
              writer.WriteEndElement()
            End If

            If _Comercial.NroRegistroEspecial <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "6002", "cbc:ID", "NroRegistroEspecial", "M")
              p_WriteElementString(writer, _Comercial.NroRegistroEspecial, "cbc:Value", "NroRegistroEspecial", "M")
              writer.WriteEndElement()
            End If

            If _Comercial.NroResolucionAutoriza <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "6003", "cbc:ID", "NroResolucionAutoriza", "M")
              p_WriteElementString(writer, _Comercial.NroResolucionAutoriza, "cbc:Value", "NroResolucionAutoriza", "M")
              writer.WriteEndElement()
            End If

            If _Comercial.LeyMineral <> "" Then
              writer.WriteStartElement("sac:AdditionalProperty")
              p_WriteElementString(writer, "6004", "cbc:ID", "LeyMineral", "M")
              p_WriteElementString(writer, _Comercial.LeyMineral, "cbc:Value", "LeyMineral", "M")
              writer.WriteEndElement()
            End If
          Next
        End If
      End If

    Catch ex As Exception
      ' Only the original message text is carried into the new exception, prefixed with |Proc; and
      ' the group name, then Motivo; and the original message.
      Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Writes one sac:AdditionalMonetaryTotal per listed entry, each with its code, a PayableAmount
  ''' and, when a perception amount is present, a TotalAmount. A Nothing list writes nothing, and an
  ''' empty list loops zero times.
  ''' </summary>
  Private Sub p_Genera_DatosComprobante_MontosAdicionales(ByRef writer As XmlTextWriter _
                                                          , listaMontosAdicionales As List(Of ENComprobanteMontosAdicionales) _
                                                          , comprobante As ENComprobante)
    _strGrupo = "p_Genera_DatosComprobante_MontosAdicionales"
    Try
      If listaMontosAdicionales IsNot Nothing Then
        For Each _montoAdicional In listaMontosAdicionales
          With writer
            ' Entries coded 3001 are skipped entirely, so no element at all is opened for them.
            If _montoAdicional.Codigo <> "3001" Then
              .WriteStartElement("sac:AdditionalMonetaryTotal")
              p_WriteElementString(writer, _montoAdicional.Codigo, "cbc:ID", "Codigo", "C")
              .WriteStartElement("cbc:PayableAmount")
              p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
              ' MontoTotal is rounded to two decimals and padded, so 100 becomes 100.00 and 12.3
              ' becomes 12.30.
              p_WriteValues(writer, Math.Round(_montoAdicional.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "M")
              .WriteEndElement()

              ' Val reads the leading numeric part of the value's text and returns 0 when there is
              ' none, so a zero or non-numeric perception amount omits sac:TotalAmount, while 25
              ' writes 25.00.
              If Val(_montoAdicional.MontoPercepcion) > 0 Then
                .WriteStartElement("sac:TotalAmount")
                p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                p_WriteValues(writer, Math.Round(_montoAdicional.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")
                .WriteEndElement()
              End If
              ' Closes the AdditionalMonetaryTotal only after the optional TotalAmount, so that
              ' element stays inside it.
              .WriteEndElement()
            End If
          End With
        Next

      End If
    Catch ex As Exception
      ' Same message shape as the other methods, but with the |Grupo; prefix.
      Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Writes the header in fixed order: UBL version 2.0, customization 1.0, the series-number
  ''' identifier, issue date, optional issue time, zero or more notes and the currency code. The
  ''' order of these calls is the element order in the output.
  ''' </summary>
  Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
    _strGrupo = "p_Genera_DatosComprobante"
    Try

      With writer
        .WriteElementString("cbc:UBLVersionID", "2.0")
        .WriteElementString("cbc:CustomizationID", "1.0")
        ' Joins series and number with a dash, so series F001 and number 123 give F001-123.
        p_WriteElementString(writer, comprobante.Serie + "-" + comprobante.Numero, "cbc:ID", "SerieNumero", "M")
        p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")
        If p_ValidaNuloVacio(comprobante.HoraEmision) Then
          ' CDate parses HoraEmision using the current culture, and the result is written in
          ' 24-hour form, so 2:05 PM becomes 14:05:00. The element is omitted when the value fails
          ' p_ValidaNuloVacio.
          p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
        End If

        ' The single note and each Multiglosa entry are written through p_WriteCData inside their
        ' own cbc:Note, and entries that fail p_ValidaNuloVacio_Cadena are skipped.
        If comprobante.Glosa IsNot Nothing Then   'glosa
          If p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
            .WriteStartElement("cbc:Note")
            p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
            .WriteEndElement()
          End If
        End If

        If comprobante.Multiglosa IsNot Nothing Then  'Multiglosa
          If comprobante.Multiglosa.Count > 0 Then
            For Each _glosa In comprobante.Multiglosa
              If p_ValidaNuloVacio_Cadena(_glosa) Then
                .WriteStartElement("cbc:Note")
                p_WriteCData(writer, _glosa, "Glosa", "C")
                .WriteEndElement()
              End If
            Next
          End If
        End If
        'tipo de moneda
        p_WriteElementString(writer, comprobante.Moneda, "cbc:DocumentCurrencyCode", "CodigoMoneda", "M")

      End With
    Catch ex As Exception
      Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Writes one cac:AdditionalDocumentReference per referenced document, with serie-numero as
  ''' cbc:ID and the document type as cbc:DocumentTypeCode; a Nothing or empty list writes nothing.
  ''' </summary>
  Private Sub p_Genera_NotaReferenciaActivos(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
    ' The group name stored here is p_NotaReferenciaActivos, and that text, not the method name,
    ' appears in any error raised below.
    _strGrupo = "p_NotaReferenciaActivos"
    Try
      If comprobante.ComprobanteRefActivos IsNot Nothing Then
        If comprobante.ComprobanteRefActivos.Count > 0 Then
          For Each _ComprobanteRefActivos In comprobante.ComprobanteRefActivos
            With writer
              .WriteStartElement("cac:AdditionalDocumentReference")
              p_WriteElementString(writer, _ComprobanteRefActivos.serie + "-" + _ComprobanteRefActivos.numero, "cbc:ID", "NumeroDocumento", "C")
              p_WriteElementString(writer, _ComprobanteRefActivos.TipoComprobante, "cbc:DocumentTypeCode", "TipoDocumento", "C")
              .WriteEndElement()
            End With
          Next
        End If
      End If
    Catch ex As Exception
      Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
    End Try
  End Sub
#End Region

End Class

' Builds parts of a SUNAT electronic invoice in UBL form on an XmlTextWriter supplied by the
' caller. The parts are the header data, the dispatch-guide and additional document references,
' the signature reference, the additional SUNAT properties and transport data, and the additional
' monetary totals. Each method adds elements at the writer's current position and, when it
' completes normally, closes every element it opened, so the caller decides the order and the
' enclosing element. The methods share the _strGrupo field: each stores its own label on entry
' and, on any exception, throws a new Exception whose message carries that label and the original
' message. Values come from entity objects such as ENComprobante and ENEmpresa, pass through the
' p_ValidaNuloVacio checks, and are then emitted through the p_Write helpers.
Imports System.Xml
Imports log4net

Partial Public Class GeneraXML

#Region "Facturacion Electronica"

   ''' <summary>
   ''' Writes four blocks in order: one sac:AdditionalProperty per usable code/value pair, an
   ''' optional sac:SUNATTransaction with the operation type, an optional
   ''' sac:SUNATEmbededDespatchAdvice built from InformacionGuia, and one sac:SUNATCosts per vehicle
   ''' with a plate. A list or sub-object that is Nothing skips its block, but comprobante must not
   ''' be Nothing because its members are read directly.
   ''' </summary>
   Private Sub p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(ByRef writer As XmlTextWriter, listaComprobantePropiedadesAdicionales As List(Of ENComprobantePropiedadesAdicionales), comprobante As ENComprobante)
      _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales"
      Try
         '---------------------------------------
         ' SUNAT:AdditionalProperty
         '---------------------------------------

         If Not listaComprobantePropiedadesAdicionales Is Nothing Then
            If listaComprobantePropiedadesAdicionales.Count > 0 Then
               For Each oCPA As ENComprobantePropiedadesAdicionales In listaComprobantePropiedadesAdicionales

                  With writer
                     ' Codigo and Valor must both pass the check, or the whole property is
                     ' dropped; And evaluates both calls, and the inner checks below write the
                     ' trimmed values as cbc:ID and cbc:Value.
                     If p_ValidaNuloVacio_Cadena(oCPA.Codigo) And p_ValidaNuloVacio_Cadena(oCPA.Valor) Then
                        .WriteStartElement("sac:AdditionalProperty")

                        If p_ValidaNuloVacio_Cadena(oCPA.Codigo) Then
                           p_WriteElementString(writer, oCPA.Codigo.Trim, "cbc:ID", "Codigo", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(oCPA.Valor) Then
                           p_WriteElementString(writer, oCPA.Valor.Trim, "cbc:Value", "Valor", "C")
                        End If

                        .WriteEndElement()

                     End If
                  End With

               Next

            End If
         End If

         '-----------------------------------------------------------
         ' <sac: AdditionalInformation >
         '-----------------------------------------------------------
         ' <sac : SUNATTransaction>
         If Not comprobante.TipoOperacion Is Nothing Then

            If p_ValidaNuloVacio_Cadena(comprobante.TipoOperacion) Then
               With writer
                  ' The operation type becomes the cbc:ID of SUNATTransaction; unlike the property
                  ' codes above, it is written without trimming.
                  .WriteStartElement("sac:SUNATTransaction")
                  p_WriteElementString(writer, comprobante.TipoOperacion, "cbc:ID", "TipoOperacion", "C")
                  .WriteEndElement()
               End With
            End If

         End If

         ' _strGrupo is changed here so that an exception raised while writing the guide,
         ' transport or vehicle data is reported under this label and not under the method's own.
         _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales_InformacionGuia"
         ' <sac : SUNATEmbededDespatchAdvice>
         If Not comprobante.InformacionGuia Is Nothing Then
            With writer
               ' The despatch-advice wrapper opens whenever InformacionGuia exists, even if none
               ' of the inner blocks qualifies; in that case an empty element is written.
               .WriteStartElement("sac:SUNATEmbededDespatchAdvice")

               'Dirección de Llegada
               If Not comprobante.InformacionGuia.PuntoLlegada Is Nothing Then
                  ' One non-empty field among the seven is enough to emit cac:DeliveryAddress.
                  ' Each sub-element is then passed to p_WriteElementString regardless, with flag
                  ' "M" except Urbanizacion ("C"), so how empty fields come out depends on that
                  ' helper.
                  If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) Then

                     .WriteStartElement("cac:DeliveryAddress")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Ubigeo, "cbc:ID", "UbigeoLlegada", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Direccion, "cbc:StreetName", "DireccionLlegada", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Urbanizacion, "cbc:CitySubdivisionName", "UrbanizacionLlegada", "C")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Provincia, "cbc:CityName", "ProvinciaLlegada", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Departamento, "cbc:CountrySubentity", "DepartamentoLlegada", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Distrito, "cbc:District", "DistritoLlegada", "M")

                     ' Country is the only part with its own guard, so an address without
                     ' CodigoPais gets no cac:Country wrapper at all.
                     If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) Then
                        .WriteStartElement("cac:Country")
                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.CodigoPais, "cbc:IdentificationCode", "CodigoPaisLlegada", "M")
                        .WriteEndElement()
                     End If

                     .WriteEndElement()
                  End If
               End If

               'Dirección de Partida
               If Not comprobante.InformacionGuia.PuntoPartida Is Nothing Then
                  ' Follows the same rule as the arrival address and produces cac:OriginAddress
                  ' from PuntoPartida; arrival is always written before origin.
                  If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito) Or
                     p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then

                     .WriteStartElement("cac:OriginAddress")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Ubigeo, "cbc:ID", "UbigeoPartida", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Direccion, "cbc:StreetName", "DireccionPartida", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Urbanizacion, "cbc:CitySubdivisionName", "UrbanizacionPartida", "C")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Provincia, "cbc:CityName", "ProvinciaPartida", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Departamento, "cbc:CountrySubentity", "DepartamentoPartida", "M")
                     p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Distrito, "cbc:District", "DistritoPartida", "M")

                     If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then
                        .WriteStartElement("cac:Country")
                        p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.CodigoPais, "cbc:IdentificationCode", "CodigoPaisPartida", "M")
                        .WriteEndElement()
                     End If

                     .WriteEndElement()
                  End If
               End If

               'DATOS DEL TRANSPORTISTA
               If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) Or
                  p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo) Or
                  p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) Then

                  ' Any one of the carrier RUC, code or name opens sac:SUNATCarrierParty. Inside
                  ' this block both account IDs go to the writer helper unconditionally, while the
                  ' name gets the Party/PartyLegalEntity nesting only when it is present.
                  .WriteStartElement("sac:SUNATCarrierParty")
                  p_WriteElementString(writer, comprobante.InformacionGuia.TransportistaRuc, "cbc:CustomerAssignedAccountID", "RucTransporte", "C")
                  p_WriteElementString(writer, comprobante.InformacionGuia.TransportistaCodigo, "cbc:AdditionalAccountID", "RucTransporteID", "C")

                  If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) Then
                     .WriteStartElement("cac:Party")
                     .WriteStartElement("cac:PartyLegalEntity")
                     p_WriteElementString(writer, comprobante.InformacionGuia.Transportista, "cbc:RegistrationName", "RazonSocialTransporte", "C")
                     .WriteEndElement()
                     .WriteEndElement()
                  End If

                  .WriteEndElement()
               End If

               'DATOS DEL CONDUCTOR
               If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) Then

                  ' The driver is identified only by licence number, three levels deep; the three
                  ' WriteEndElement calls below must mirror these three starts or later siblings
                  ' end up nested inside the driver.
                  .WriteStartElement("sac:DriverParty")
                  .WriteStartElement("cac:Party")
                  .WriteStartElement("cac:PartyIdentification")
                  p_WriteElementString(writer, comprobante.InformacionGuia.NroLicencia, "cbc:ID", "Licencia", "M")
                  .WriteEndElement()
                  .WriteEndElement()
                  .WriteEndElement()

               End If

               'DATOS DEL VEHICULO
               If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) Or
                  p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) Or
                  p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) Then

                  ' Once any one of plate, authorisation code or brand is present, all three are
                  ' written as siblings under sac:SUNATRoadTransport.
                  .WriteStartElement("sac:SUNATRoadTransport")

                  p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoPlaca, "cbc:LicensePlateID", "Placa", "C")
                  p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoConstanciaInscripcion, "cbc:TransportAuthorizationCode", "CodigoAutorizacion", "C")
                  p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoMarca, "cbc:BrandName", "Marca", "C")
                  .WriteEndElement()
               End If

               ' TransportModeCode goes directly under the despatch-advice element, after the road
               ' transport block and not inside it.
               If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) Then
                  p_WriteElementString(writer, comprobante.InformacionGuia.ModalidadTransporte, "cbc:TransportModeCode", "ModalidadTransporte", "C")
               End If

               ' A zero or negative gross weight omits the element entirely, so UnidadPesoBruto is
               ' never written on its own.
               If comprobante.InformacionGuia.TotalPesoBruto > 0 Then
                  ' The unitCode attribute helper runs before the value helper because an
                  ' XmlWriter accepts attributes only before an element's content. The weight text
                  ' comes from CStr with no rounding or fixed decimal pattern, unlike the amounts
                  ' written in p_Genera_DatosComprobante_MontosAdicionales.
                  .WriteStartElement("cbc:GrossWeightMeasure")
                  p_WriteAtributotString(writer, comprobante.InformacionGuia.UnidadPesoBruto, "unitCode", "UnidadPesoBruto", "M")
                  p_WriteValues(writer, CStr(comprobante.InformacionGuia.TotalPesoBruto), "TotalPesoBruto", "M")
                  .WriteEndElement()
               End If

               ' Closes sac:SUNATEmbededDespatchAdvice; every nested block above has already
               ' closed its own elements by this point.
               .WriteEndElement()
            End With
         End If

         'DATOS DE LA OPERACION
         '-----------------------------------------------------------
         ' <sac : SUNATCosts>
         '-----------------------------------------------------------
         If Not comprobante.Vehiculo Is Nothing Then
            With writer
               ' Each vehicle with a non-empty plate gets its own sac:SUNATCosts/cac:RoadTransport
               ' pair, so two such vehicles yield two sibling SUNATCosts elements. Vehicles whose
               ' Placa is Nothing or empty are skipped.
               For Each oCVehiculo As ENVehiculo In comprobante.Vehiculo
                  If Not oCVehiculo.Placa Is Nothing Then
                     If p_ValidaNuloVacio_Cadena(oCVehiculo.Placa) Then

                        .WriteStartElement("sac:SUNATCosts")
                        .WriteStartElement("cac:RoadTransport")
                        p_WriteElementString(writer, oCVehiculo.Placa, "cbc:LicensePlateID", "Placa", "C")
                        .WriteEndElement()
                        .WriteEndElement()

                     End If
                  End If
               Next
            End With
         End If

      Catch ex As Exception
         ' Replaces the exception with a new one whose message is "|Grupo;" plus the current
         ' _strGrupo label, then " Motivo;" plus the original message; the other methods use the
         ' "|Proc;" prefix instead.
         Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Writes one sac:AdditionalMonetaryTotal per qualifying entry, with children in the order ID,
   ''' optional ReferenceAmount, PayableAmount and optional TotalAmount. The list is iterated
   ''' directly, so it must not be Nothing.
   ''' </summary>
   Private Sub p_Genera_DatosComprobante_MontosAdicionales(ByRef writer As XmlTextWriter, listaComprobanteMontosAdicionales As List(Of ENComprobanteMontosAdicionales), comprobante As ENComprobante)
      _strGrupo = "p_Genera_DatosComprobante_MontosAdicionales"

      Try
         ' <sac: AdditionalMonetaryTotal>
         '--------------------------------------
         For Each oCMA As ENComprobanteMontosAdicionales In listaComprobanteMontosAdicionales

            With writer
               'SUNAT: El Anticipo valida solo para Factura......08/05/2014
               'SUNAT: Corrección en la validación del Monto Anticipo para BOLETA
               If Val(oCMA.MontoTotal) > 0 OrElse (oCMA.Codigo = "1001" AndAlso comprobante.TotalPrepago > 0) Then
                  .WriteStartElement("sac:AdditionalMonetaryTotal")
                  Dim strCodRegimen As String

                  ' For code "2001" the scheme for cbc:ID comes from the percepción list. The loop
                  ' does not stop at a match, so the last entry with code "2001" and a non-empty
                  ' CodigoRegimen wins. The outer test trims Codigo but the inner comparison does
                  ' not.
                  If oCMA.Codigo.Trim = "2001" Then ' Si es percepción extraer el regimen
                     strCodRegimen = ""

                     If Not comprobante.ComprobanteMontosAdicionalesPercepcion Is Nothing Then
                        For Each oCMAP As ENComprobanteMontosAdicionalesPercepcion In comprobante.ComprobanteMontosAdicionalesPercepcion
                           If Not oCMAP Is Nothing Then
                              If oCMAP.Codigo = "2001" Then
                                 If p_ValidaNuloVacio_Cadena(oCMAP.CodigoRegimen) Then
                                    strCodRegimen = oCMAP.CodigoRegimen.Trim
                                 End If
                              End If
                           End If
                        Next
                     End If

                     ' When no regime is found, a plain cbc:ID is written; otherwise the regime
                     ' becomes the schemeID attribute and the code 2001 becomes the element text,
                     ' and this form is written only when Codigo passes the check.
                     If strCodRegimen.Trim.Length = 0 Then
                        p_WriteElementString(writer, oCMA.Codigo, "cbc:ID", "Codigo", "M")
                     Else
                        If p_ValidaNuloVacio_Cadena(oCMA.Codigo) Then
                           .WriteStartElement("cbc:ID")
                           p_WriteAtributotString(writer, strCodRegimen, "schemeID", "CodigoMoneda", "C")
                           p_WriteValues(writer, oCMA.Codigo, "BasePercepcion", "C")
                           .WriteEndElement()
                        End If
                     End If
                  Else

                     'CODIGO DE MONTOS ADICIONALES
                     p_WriteElementString(writer, oCMA.Codigo, "cbc:ID", "Codigo", "M")

                  End If

                  ' ReferenceAmount holds the perception base in the document currency, written
                  ' through CStr without rounding, and only when the base is positive.
                  If Val(oCMA.BasePercepcion) > 0 Then
                     .WriteStartElement("sac:ReferenceAmount")
                     p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                     p_WriteValues(writer, CStr(oCMA.BasePercepcion), "BasePercepcion", "C")
                     .WriteEndElement()
                  End If

                  'MONEDA DEL COMPROBANTE
                  .WriteStartElement("cbc:PayableAmount")
                  ' Each qualifying entry gets a PayableAmount. MontoTotal is rounded to two
                  ' places with Math.Round, which rounds to even at a midpoint, and formatted
                  ' "#0.00", so 123.456 becomes "123.46" and 7 becomes "7.00".
                  p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                  'IMPORTE TOTAL
                  p_WriteValues(writer, Math.Round(oCMA.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "M")
                  .WriteEndElement()

                  ' TotalAmount applies the same rounding and format to MontoPercepcion and is
                  ' skipped when that value is zero or negative.
                  If Val(oCMA.MontoPercepcion) > 0 Then
                     .WriteStartElement("sac:TotalAmount")
                     p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                     p_WriteValues(writer, Math.Round(oCMA.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")
                     .WriteEndElement()
                  End If

                  .WriteEndElement()
               End If

            End With

         Next

      Catch ex As Exception
         Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Writes the document header in this order: fixed version literals, Serie-Numero as cbc:ID
   ''' (Serie "F001" and Numero "123" give "F001-123"), the issue date as yyyy-MM-dd, the optional
   ''' time, the document type, any notes, and the currency code last.
   ''' </summary>
   Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
      _strGrupo = "p_Genera_DatosComprobante"

      Try
         With writer
            ' <cbc:UBLVersionID>
            '---------------------
            .WriteElementString("cbc:UBLVersionID", "2.0")

            ' <cbc:CustomizationID>
            '---------------------------------
            .WriteElementString("cbc:CustomizationID", "1.0")

            ' <cbc:ID>
            ' serie - Numero
            '---------------------
            p_WriteElementString(writer, comprobante.Serie & "-" & comprobante.Numero, "cbc:ID", "SerieNumero", "M")

            ' <cbc:IssueDate>
            ' Fecha de Emision
            '---------------------
            p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")

            ' <cbc: IssueTime>
            ' Hora de Emision
            '---------------------
            If p_ValidaNuloVacio(comprobante.HoraEmision) Then
               ' HoraEmision is converted with CDate and written in 24-hour form; a value CDate
               ' cannot convert raises an exception that is reported under this method's label.
               p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
            End If

            ' <cbc:InvoiceTypeCode>
            ' Codigo del tipo de comprobante
            '---------------------
            p_WriteElementString(writer, comprobante.TipoComprobante, "cbc:InvoiceTypeCode", "TipoComprobante", "M")


            ' <cbc:Note>
            ' Glosa
            '---------------------
            If Not comprobante.Glosa Is Nothing Then
               ' Glosa becomes the first cbc:Note, wrapped as CDATA through p_WriteCData. Each
               ' non-empty Multiglosa entry then adds another cbc:Note in list order, and empty
               ' entries are dropped without leaving an empty element.
               If p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
                  .WriteStartElement("cbc:Note")
                  p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
                  .WriteEndElement()
               End If
            End If

            ' <cbc:Note>
            ' Multiglosa
            '---------------------
            If Not comprobante.Multiglosa Is Nothing Then
               If comprobante.Multiglosa.Count > 0 Then
                  For Each texto As String In comprobante.Multiglosa
                     If p_ValidaNuloVacio_Cadena(texto) Then
                        .WriteStartElement("cbc:Note")
                        p_WriteCData(writer, texto, "Glosa", "C")
                        .WriteEndElement()
                     End If
                  Next
               End If
            End If

            ' <cbc:DocumentCurrencyCode>
            ' Moneda del comprobante
            '----------------------------
            p_WriteElementString(writer, comprobante.Moneda, "cbc:DocumentCurrencyCode", "CodigoMoneda", "M")

         End With
      Catch ex As Exception
         Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Each guide with a usable TipoDocReferencia and Numero becomes one
   ''' cac:DespatchDocumentReference. Serie is not part of the check, so an empty Serie gives an ID
   ''' that starts with the hyphen, such as "-123".
   ''' </summary>
   Private Sub p_Genera_DatosGuiaRemision(ByRef writer As XmlTextWriter, listaGuiaRemision As List(Of ENComprobanteGuia))
      _strGrupo = "p_Genera_DatosGuiaRemision"
      Try
         ' <cac:DespatchDocumentReference>
         '---------------------------------
         ' Si es Factura : Guia de Remision

         If Not listaGuiaRemision Is Nothing Then
            For Each GuiaRemision As ENComprobanteGuia In listaGuiaRemision
               With writer
                  ' <cbc:ID>
                  '-----------
                  If (p_ValidaNuloVacio(GuiaRemision.TipoDocReferencia) And p_ValidaNuloVacio(GuiaRemision.Numero)) Then
                     .WriteStartElement("cac:DespatchDocumentReference")

                     p_WriteElementString(writer, GuiaRemision.Serie & "-" & GuiaRemision.Numero, "cbc:ID", "NumeroGuia", "M")

                     'Fecha de Guia de Remisión
                     If GuiaRemision.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                        ' The date is left out when it formats as 0001-01-01, the value of an
                        ' unset DateTime, so an unset date never reaches the output.
                        p_WriteElementString(writer, GuiaRemision.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                     End If

                     ' <cbc:DocumentTypeCode>
                     '-----------------------
                     p_WriteElementString(writer, GuiaRemision.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")

                     ' Closes the reference after DocumentTypeCode, which always follows the
                     ' optional IssueDate.
                     .WriteEndElement()
                  End If
               End With
            Next

         End If

      Catch ex As Exception
         Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Each other-document entry becomes at most one cac:AdditionalDocumentReference; an entry whose
   ''' TipoDocReferencia or Numero fails the check writes nothing.
   ''' </summary>
   Private Sub p_Genera_DatosDocumentoAdicionalReferencia(ByRef writer As XmlTextWriter, listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos))
      _strGrupo = "p_Genera_DatosDocumentoAdicionalReferencia"
      Try
         ' <cac:AdditionalDocumentReference>
         '---------------------------------

         If Not listaOtrosDocumentos Is Nothing Then
            For Each otroDoc As ENComprobantesOtrosDocumentos In listaOtrosDocumentos
               With writer
                  ' With a usable Serie the ID is "Serie-Numero", so "B001" and "45" give
                  ' "B001-45". The ElseIf branch handles the same entry without a usable Serie and
                  ' writes Numero alone ("45"), and the stricter test must stay ahead of it.
                  If (p_ValidaNuloVacio(otroDoc.TipoDocReferencia) And p_ValidaNuloVacio(otroDoc.Numero) And p_ValidaNuloVacio(otroDoc.Serie)) Then
                     .WriteStartElement("cac:AdditionalDocumentReference")

                     ' <cbc:ID>
                     '--------------------------
                     p_WriteElementString(writer, otroDoc.Serie & "-" & otroDoc.Numero, "cbc:ID", "NumeroGuia", "M")
                     p_WriteElementString(writer, otroDoc.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")

                     .WriteEndElement()
                  ElseIf (p_ValidaNuloVacio(otroDoc.TipoDocReferencia) And p_ValidaNuloVacio(otroDoc.Numero)) Then
                     .WriteStartElement("cac:AdditionalDocumentReference")

                     ' <cbc:ID>
                     '--------------------------
                     p_WriteElementString(writer, otroDoc.Numero, "cbc:ID", "NumeroGuia", "M")
                     p_WriteElementString(writer, otroDoc.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")

                     .WriteEndElement()
                  End If
               End With
            Next

         End If

      Catch ex As Exception
         Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Writes the cac:Signature block: a fixed ID literal, the issuer's RUC inside
   ''' SignatoryParty/PartyIdentification, the name "SUNAT" as CDATA, and an ExternalReference whose
   ''' URI is a fixed literal. Only empresa.Ruc comes from input, so empresa must not be Nothing.
   ''' </summary>
   Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, empresa As ENEmpresa)

      _strGrupo = "p_Genera_DatosReferenciaFirma"

      Try
         With writer
            .WriteStartElement("cac:Signature")
            .WriteElementString("cbc:ID", "IDSignKG")

            .WriteStartElement("cac:SignatoryParty")
            .WriteStartElement("cac:PartyIdentification")
            p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")
            ' Closes only PartyIdentification; SignatoryParty stays open until the three closes
            ' below, which end Name, PartyName and SignatoryParty in that order.
            .WriteEndElement()

            .WriteStartElement("cac:PartyName")
            .WriteStartElement("cbc:Name")
            .WriteCData("SUNAT")
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()

            .WriteStartElement("cac:DigitalSignatureAttachment")
            .WriteStartElement("cac:ExternalReference")
            ' <cbc:URI>
            .WriteElementString("cbc:URI", "signatureKG")
            ' These three closes end ExternalReference, DigitalSignatureAttachment and finally
            ' cac:Signature; dropping one would nest whatever the caller writes next inside the
            ' signature.
            .WriteEndElement()
            .WriteEndElement()

            .WriteEndElement()
         End With
      Catch ex As Exception
         Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
      End Try


   End Sub

#End Region

End Class

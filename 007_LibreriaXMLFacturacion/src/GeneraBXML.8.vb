' Writes sections of a UBL invoice document into an XmlTextWriter that the caller has already
' positioned, appending elements in the order the calls are made. Each method opens no document
' and only adds its own elements, so the caller decides where each section falls. Before writing,
' every method sets the shared _strGrupo field to a section label. Its Catch replaces any
' exception with a new one whose message carries that label plus the original message, for example
' "|Grupo;p_Genera_DatosGuiaRemision Motivo;..." or "|Proc;..." for the amounts section. Field
' values go through the p_WriteElementString, p_WriteAtributotString, p_WriteValues and
' p_WriteCData helpers, each given a field label and an "M" or "C" flag.
Imports System.Xml
Imports System.Math


Partial Public Class GeneraBXML

#Region " Metodos Privados GEN XML 2.1 "

    ''' <summary>
    ''' Emits, in this fixed order, the additional properties, the transaction type, the embedded
    ''' despatch block built from InformacionGuia, and one costs element per vehicle plate.
    ''' comprobante must not be Nothing, because its members are read even when the property list is
    ''' absent.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(ByRef writer As XmlTextWriter, ByVal listaComprobantePropiedadesAdicionales As List(Of ENComprobantePropiedadesAdicionales), ByVal comprobante As ENComprobante)
        ' The label is replaced partway through, before the despatch section, so an error there
        ' reports that section instead of this one.
        _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales"
        Try
            If listaComprobantePropiedadesAdicionales IsNot Nothing Then
                If listaComprobantePropiedadesAdicionales.Count > 0 Then
                    For Each pa As ENComprobantePropiedadesAdicionales In listaComprobantePropiedadesAdicionales
                        With writer
                            ' And does not short-circuit, so both checks always run; an entry that
                            ' lacks either its code or its value is skipped entirely, with no
                            ' empty wrapper written.
                            If ModUtil.p_ValidaNuloVacio_Cadena(pa.Codigo) And ModUtil.p_ValidaNuloVacio_Cadena(pa.Valor) Then
                                .WriteStartElement("sac:AdditionalProperty")
                                If ModUtil.p_ValidaNuloVacio_Cadena(pa.Codigo) Then p_WriteElementString(writer, pa.Codigo.Trim(), "cbc:ID", "Codigo", "C")
                                If ModUtil.p_ValidaNuloVacio_Cadena(pa.Valor) Then p_WriteElementString(writer, pa.Valor.Trim(), "cbc:Value", "Valor", "C")
                                ' Closes sac:AdditionalProperty, so each list entry produces one
                                ' sibling element.
                                .WriteEndElement()
                            End If
                        End With
                    Next
                End If
            End If
            ' The Nothing test comes before the content check, and the wrapper is written only
            ' when that check also passes.
            If comprobante.TipoOperacion IsNot Nothing Then
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoOperacion) Then
                    With writer
                        .WriteStartElement("sac:SUNATTransaction")
                        p_WriteElementString(writer, comprobante.TipoOperacion, "cbc:ID", "TipoOperacion", "C")
                        .WriteEndElement()
                    End With
                End If
            End If

            ''******* GUIAS OCT-2010 *******'
            _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales_InformacionGuia"
            ' When InformacionGuia exists, the despatch wrapper is always written, even if every
            ' optional child below is skipped.
            If comprobante.InformacionGuia IsNot Nothing Then
                With writer
                    .WriteStartElement("sac:SUNATEmbededDespatchAdvice")
                    If comprobante.InformacionGuia.PuntoLlegada IsNot Nothing Then
                        ' The address element opens if at least one of its seven fields passes the
                        ' check. All six child fields are then handed to p_WriteElementString
                        ' whether or not they have values, so each empty field is left to that
                        ' helper's handling.
                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais)) Then
                            .WriteStartElement("cac:DeliveryAddress")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Ubigeo, "cbc:ID", "UbigeoLlegada", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Direccion, "cbc:StreetName", "DireccionLlegada", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Urbanizacion, "cbc:CitySubdivisionName", "UrbanizacionLlegada", "C")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Provincia, "cbc:CityName", "ProvinciaLlegada", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Departamento, "cbc:CountrySubentity", "DepartamentoLlegada", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.Distrito, "cbc:District", "DistritoLlegada", "M")
                            ' The country is nested in its own cac:Country element, which is
                            ' written only when the code has a value.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) Then
                                .WriteStartElement("cac:Country")
                                p_WriteElementString(writer, comprobante.InformacionGuia.PuntoLlegada.CodigoPais, "cbc:IdentificationCode", "CodigoPaisLlegada", "M")
                                .WriteEndElement()
                            End If
                            ' Closes cac:DeliveryAddress, or cac:OriginAddress in the matching
                            ' block below. Each WriteEndElement closes the most recently opened
                            ' element, so the start and end calls must stay paired.
                            .WriteEndElement()
                        End If
                    End If
                    If comprobante.InformacionGuia.PuntoPartida IsNot Nothing Then
                        ' Mirrors the arrival block exactly, writing cac:OriginAddress with the
                        ' "Partida" labels.
                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais)) Then
                            .WriteStartElement("cac:OriginAddress")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Ubigeo, "cbc:ID", "UbigeoPartida", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Direccion, "cbc:StreetName", "DireccionPartida", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Urbanizacion, "cbc:CitySubdivisionName", "UrbanizacionPartida", "C")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Provincia, "cbc:CityName", "ProvinciaPartida", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Departamento, "cbc:CountrySubentity", "DepartamentoPartida", "M")
                            p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.Distrito, "cbc:District", "DistritoPartida", "M")
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then
                                .WriteStartElement("cac:Country")
                                p_WriteElementString(writer, comprobante.InformacionGuia.PuntoPartida.CodigoPais, "cbc:IdentificationCode", "CodigoPaisPartida", "M")
                                .WriteEndElement()
                            End If
                            .WriteEndElement()
                        End If
                    End If

                    ' The carrier block opens if any one of RUC, code or name passes the check.
                    ' The party and legal-entity wrappers for the name appear only when the name
                    ' itself has a value.
                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista)) Then
                        .WriteStartElement("sac:SUNATCarrierParty")
                        p_WriteElementString(writer, comprobante.InformacionGuia.TransportistaRuc, "cbc:CustomerAssignedAccountID", "RucTransporte", "C")
                        p_WriteElementString(writer, comprobante.InformacionGuia.TransportistaCodigo, "cbc:AdditionalAccountID", "RucTransporteID", "C")
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) Then
                            .WriteStartElement("cac:Party")
                            .WriteStartElement("cac:PartyLegalEntity")
                            p_WriteElementString(writer, comprobante.InformacionGuia.Transportista, "cbc:RegistrationName", "RazonSocialTransporte", "C")
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                        .WriteEndElement()
                    End If

                    ' A licence number is wrapped three levels deep, and the three WriteEndElement
                    ' calls below close those levels in reverse order.
                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia)) Then
                        .WriteStartElement("sac:DriverParty")
                        .WriteStartElement("cac:Party")
                        .WriteStartElement("cac:PartyIdentification")
                        p_WriteElementString(writer, comprobante.InformacionGuia.NroLicencia, "cbc:ID", "Licencia", "M")
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                    ' The road-transport element opens when plate, authorization or brand has a
                    ' value. All three children are then passed on, each marked "C".
                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca)) Then
                        .WriteStartElement("sac:SUNATRoadTransport")
                        p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoPlaca, "cbc:LicensePlateID", "Placa", "C")
                        p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoConstanciaInscripcion, "cbc:TransportAuthorizationCode", "CodigoAutorizacion", "C")
                        p_WriteElementString(writer, comprobante.InformacionGuia.VehiculoMarca, "cbc:BrandName", "Marca", "C")
                        .WriteEndElement()
                    End If

                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) Then p_WriteElementString(writer, comprobante.InformacionGuia.ModalidadTransporte, "cbc:TransportModeCode", "ModalidadTransporte", "C")
                    ' A total of zero or less omits the weight element entirely, unit included.
                    If comprobante.InformacionGuia.TotalPesoBruto > 0 Then
                        .WriteStartElement("cbc:GrossWeightMeasure")
                        ' The attribute must be written after WriteStartElement and before the
                        ' value text, because XmlWriter allows attributes only before element
                        ' content.
                        p_WriteAtributotString(writer, comprobante.InformacionGuia.UnidadPesoBruto, "unitCode", "UnidadPesoBruto", "M")
                        p_WriteValues(writer, comprobante.InformacionGuia.TotalPesoBruto, "TotalPesoBruto", "M")
                        .WriteEndElement()
                    End If
                    ' Closes sac:SUNATEmbededDespatchAdvice, which was opened just after the
                    ' InformacionGuia check.
                    .WriteEndElement()
                End With
            End If

            If comprobante.Vehiculo IsNot Nothing Then
                With writer
                    ' Each vehicle gets its own sac:SUNATCosts > cac:RoadTransport pair, so two
                    ' plates produce two separate sibling elements rather than one shared wrapper.
                    For Each v As ENVehiculo In comprobante.Vehiculo
                        If v.Placa IsNot Nothing Then
                            If ModUtil.p_ValidaNuloVacio_Cadena(v.Placa) Then
                                .WriteStartElement("sac:SUNATCosts")
                                .WriteStartElement("cac:RoadTransport")
                                p_WriteElementString(writer, v.Placa, "cbc:LicensePlateID", "Placa", "C")
                                .WriteEndElement()
                                .WriteEndElement()
                            End If
                        End If
                    Next
                End With
            End If

        Catch ex As Exception
            ' Rethrowing as a new Exception keeps only the message text, so the original exception
            ' type and stack trace do not reach the caller.
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one sac:AdditionalMonetaryTotal for each qualifying amount entry. The list must not
    ''' be Nothing, because it is iterated with no prior check. Any failure is reported with the
    ''' "|Proc;" prefix.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_MontosAdicionales(ByRef writer As XmlTextWriter, ByVal listaComprobanteMontosAdicionales As List(Of ENComprobanteMontosAdicionales), ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante_MontosAdicionales"
        Try
            For Each ma As ENComprobanteMontosAdicionales In listaComprobanteMontosAdicionales
                With writer
                    ' Val parses the leading number, and text that is not numeric gives 0. An
                    ' entry with code "1001" is still written at a zero total if the document's
                    ' TotalPrepago is positive, in which case PayableAmount comes out as "0.00".
                    If Val(ma.MontoTotal) > 0 OrElse (ma.Codigo = "1001" AndAlso comprobante.TotalPrepago > 0) Then
                        .WriteStartElement("sac:AdditionalMonetaryTotal")
                        'Catalogo 17
                        If ma.Codigo.Trim = "2001" Then
                            ' The regime code is looked up from the perception list and decides
                            ' whether cbc:ID carries a schemeID attribute.
                            Dim codigoRegimen As String = ""
                            If comprobante.ComprobanteMontosAdicionalesPercepcion IsNot Nothing Then
                                ' Each matching entry overwrites codigoRegimen, so the last "2001"
                                ' entry that has a regime wins. With regimes "01" and then "02",
                                ' "02" is used.
                                For Each per As ENComprobanteMontosAdicionalesPercepcion In comprobante.ComprobanteMontosAdicionalesPercepcion
                                    If per IsNot Nothing Then
                                        If per.Codigo = "2001" Then
                                            If ModUtil.p_ValidaNuloVacio_Cadena(per.CodigoRegimen) Then
                                                codigoRegimen = per.CodigoRegimen.Trim
                                            End If
                                        End If
                                    End If
                                Next
                                ' If no regime was found, the ID is written plain. Otherwise the
                                ' ID element gets the regime as its schemeID attribute, with the
                                ' code as its text.
                                If codigoRegimen.Trim.Length = 0 Then
                                    p_WriteElementString(writer, ma.Codigo, "cbc:ID", "Codigo", "M")
                                Else
                                    If ModUtil.p_ValidaNuloVacio_Cadena(ma.Codigo) Then
                                        .WriteStartElement("cbc:ID")
                                        p_WriteAtributotString(writer, codigoRegimen, "schemeID", "CodigoMoneda", "C")
                                        p_WriteValues(writer, ma.Codigo, "BasePercepcion", "C")
                                        .WriteEndElement()
                                    End If
                                End If
                            End If
                        Else
                            p_WriteElementString(writer, ma.Codigo, "cbc:ID", "Codigo", "M")
                        End If
                        ' The reference amount is optional and appears only when its parsed value
                        ' is positive.
                        If Val(ma.BasePercepcion) > 0 Then
                            .WriteStartElement("sac:ReferenceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, ma.BasePercepcion, "BasePercepcion", "C")
                            .WriteEndElement()
                        End If
                        ' The payable amount is always written for a qualifying entry, with the
                        ' document currency as its attribute.
                        .WriteStartElement("cbc:PayableAmount")
                        p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                        ' The amount is rounded to two decimals and then formatted with at least
                        ' one integer digit and exactly two decimals. Math.Round rounds midpoints
                        ' to even by default, so 0.125 becomes "0.12" and 7.5 becomes "7.50".
                        p_WriteValues(writer, Math.Round(ma.MontoTotal, 2).ToString("#0.00"), "MontoTotal", "M")
                        .WriteEndElement()
                        ' The perception total uses the same rounding and formatting and appears
                        ' only when it is positive.
                        If Val(ma.MontoPercepcion) > 0 Then
                            .WriteStartElement("sac:TotalAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, Math.Round(ma.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")
                            .WriteEndElement()
                        End If
                        ' Closes sac:AdditionalMonetaryTotal for this entry.
                        .WriteEndElement()
                    End If
                End With
            Next
        Catch ex As Exception
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the document header elements in fixed order: versions, ID, date, optional time, type
    ''' code, notes, then currency.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer
                ' The version and customization values are fixed literals, written directly
                ' without the checking helper.
                .WriteElementString("cbc:UBLVersionID", "2.0")
                .WriteElementString("cbc:CustomizationID", "1.0")
                ' The ID joins series and number with a hyphen, so series "F001" and number "123"
                ' give "F001-123".
                p_WriteElementString(writer, comprobante.Serie + "-" + comprobante.Numero, "cbc:ID", "SerieNumero", "M")
                ' The custom format gives a four-digit year, two-digit month and two-digit day
                ' separated by hyphens, for example "2024-03-07".
                p_WriteElementString(writer, comprobante.FechaEmision.ToString("yyyy-MM-dd"), "cbc:IssueDate", "FechaEmision", "M")
                ' CDate converts the stored value, and "HH" gives 24-hour time, so 3:05:09 PM is
                ' written as "15:05:09".
                If ModUtil.p_ValidaNuloVacio(comprobante.HoraEmision) Then p_WriteElementString(writer, CDate(comprobante.HoraEmision).ToString("HH:mm:ss"), "cbc:IssueTime", "HoraEmision", "C")
                p_WriteElementString(writer, comprobante.TipoComprobante, "cbc:InvoiceTypeCode", "TipoComprobante", "M")
                ' The single gloss is written first as its own note. Each non-empty entry of
                ' Multiglosa follows as a separate cbc:Note, every one as CDATA so its markup
                ' characters are not escaped.
                If comprobante.Glosa IsNot Nothing Then
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Glosa) Then
                        .WriteStartElement("cbc:Note")
                        p_WriteCData(writer, comprobante.Glosa, "Glosa", "C")
                        .WriteEndElement()
                    End If
                End If
                If comprobante.Multiglosa IsNot Nothing Then
                    If comprobante.Multiglosa.Count > 0 Then
                        For Each mglosa As String In comprobante.Multiglosa
                            If ModUtil.p_ValidaNuloVacio_Cadena(mglosa) Then
                                .WriteStartElement("cbc:Note")
                                p_WriteCData(writer, mglosa, "Glosa", "C")
                                .WriteEndElement()
                            End If
                        Next
                    End If
                End If
                ' The currency code comes after the notes, matching the position of the other
                ' header fields written above.
                p_WriteElementString(writer, comprobante.Moneda, "cbc:DocumentCurrencyCode", "CodigoMoneda", "M")
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''**** GUIAS ****
    Private Sub p_Genera_DatosGuiaRemision(ByRef writer As XmlTextWriter, ByVal listaGuiaRemision As List(Of ENComprobanteGuia))
        ' A Nothing list writes nothing and returns without error.
        _strGrupo = "p_Genera_DatosGuiaRemision"
        Try
            If listaGuiaRemision Is Nothing Then Exit Sub
            For Each g As ENComprobanteGuia In listaGuiaRemision
                With writer
                    ' A reference is written only when both the type and the number have a value.
                    If ModUtil.p_ValidaNuloVacio(g.TipoDocReferencia) And ModUtil.p_ValidaNuloVacio(g.Numero) Then
                        .WriteStartElement("cac:DespatchDocumentReference")
                        p_WriteElementString(writer, g.Serie + "-" + g.Numero, "cbc:ID", "NumeroGuia", "M")
                        ' An unset Date holds its default value of 0001-01-01, and such a date is
                        ' left out because the issue date is optional.
                        If g.Fecha.ToString("yyyy-MM-dd") <> "0001-01-01" Then p_WriteElementString(writer, g.Fecha.ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha", "C")
                        p_WriteElementString(writer, g.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                        .WriteEndElement()
                    End If
                End With
            Next
        Catch ex As Exception
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

    ''**** OTROS DOCUMENTOS RELACIONADOS ****
    Private Sub p_Genera_DatosDocumentoAdicionalReferencia(ByRef writer As XmlTextWriter, ByVal listaOtrosDocumentos As List(Of ENComprobantesOtrosDocumentos))
        ' Writes one cac:AdditionalDocumentReference for each related document whose type and
        ' number both pass the check.
        _strGrupo = "p_Genera_DatosDocumentoAdicionalReferencia"
        Try
            If listaOtrosDocumentos IsNot Nothing Then
                For Each g As ENComprobantesOtrosDocumentos In listaOtrosDocumentos
                    With writer
                        ' With a series present, the ID is "Serie-Numero". Without a series, the
                        ' fallback below writes the number alone, so series "" with number "55"
                        ' gives ID "55".
                        If (ModUtil.p_ValidaNuloVacio(g.TipoDocReferencia) And ModUtil.p_ValidaNuloVacio(g.Numero) And ModUtil.p_ValidaNuloVacio(g.Serie)) Then
                            .WriteStartElement("cac:AdditionalDocumentReference")
                            p_WriteElementString(writer, g.Serie + "-" + g.Numero, "cbc:ID", "NumeroGuia", "M")
                            p_WriteElementString(writer, g.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                            .WriteEndElement()
                        Else
                            ' Entries missing either the type or the number fall through both
                            ' branches and are skipped.
                            If (ModUtil.p_ValidaNuloVacio(g.TipoDocReferencia) And ModUtil.p_ValidaNuloVacio(g.Numero)) Then
                                .WriteStartElement("cac:AdditionalDocumentReference")
                                p_WriteElementString(writer, g.Numero, "cbc:ID", "NumeroGuia", "M")
                                p_WriteElementString(writer, g.TipoDocReferencia, "cbc:DocumentTypeCode", "TipoDocumentoReferencia", "M")
                                .WriteEndElement()
                            End If
                        End If
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the cac:Signature block, holding the company RUC, a fixed signatory name and an
    ''' external reference for the digital signature.
    ''' </summary>
    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosReferenciaFirma"
        Try
            With writer
                .WriteStartElement("cac:Signature")
                ' The ID and the URI below are fixed literals. Changing either one changes the
                ' identifier that any reference to this signature has to match.
                .WriteElementString("cbc:ID", "IDSignKG")
                .WriteStartElement("cac:SignatoryParty")

                .WriteStartElement("cac:PartyIdentification")
                p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")
                .WriteEndElement()

                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                ' The name is written as CDATA inside cbc:Name, not through the helper, so it is
                ' never checked or labelled.
                .WriteCData("SUNAT")
                .WriteEndElement()
                .WriteEndElement()

                ' Closes cac:SignatoryParty. The element nested above it has already been closed.
                .WriteEndElement()

                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                .WriteEndElement()
                .WriteEndElement()

                ' Closes cac:Signature, the outermost element opened in this method, leaving the
                ' writer at the level where it started.
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub

#End Region

End Class

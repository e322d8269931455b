' Writes optional header sections of an electronic document into an XmlTextWriter at the writer's
' current position, with one private method per section. Each method reads one part of the
' ENComprobante, plus an ENEmpresa for p_Genera_Prepago. When a call completes, it has written
' either nothing or a balanced set of start and end elements, so the writer ends at the same
' nesting depth it started at. Most methods wrap their output in
' ext:UBLExtension/ext:ExtensionContent, while p_Genera_Prepago and
' p_Genera_DatosComprobante_Hospedaje write cac:PrepaidPayment and sac:AdditionalProperty elements
' straight into whatever element is open. Every method first records its own name in the shared
' field _strGrupo, and turns any exception into a new one whose message carries that name and the
' original message.
Imports System.Xml
Imports System.Security.Cryptography
Imports ProyPruebaFirma_v1.CodigoBarras
Imports System.ComponentModel
Imports ProyPruebaFirma_v1

Partial Public Class GeneraBXML

#Region "Variables Generales"

#End Region

#Region "Cabecera de Comprobante"
    ''' <summary>
    ''' Uses only the first entry of comprobante.AgenteCarga, so any further entries are ignored.
    ''' Nothing is written when the list is Nothing or empty, and the checks are nested so Count is
    ''' never read on Nothing.
    ''' </summary>
    Private Sub p_Genera_AgenteCarga(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        ' Set before Try so the wrapped exception message names this group even if the very first
        ' write fails.
        _strGrupo = "p_Genera_AgenteCarga"
        Try
            With writer
                If comprobante.AgenteCarga IsNot Nothing Then
                    If comprobante.AgenteCarga.Count > 0 Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:SellerSupplierParty")

                        Dim ObjEntidad As ENAgenteCarga = comprobante.AgenteCarga(0)

                        ' In VB a string that is Nothing compares equal to "", so a field left as
                        ' Nothing counts as empty here and in the checks below. cac:Party is
                        ' opened only when at least one of the nine fields has text; otherwise
                        ' SellerSupplierParty is closed empty.
                        If ObjEntidad.Ubigeo <> "" Or ObjEntidad.Calle <> "" Or ObjEntidad.Urbanizacion <> "" Or ObjEntidad.Provincia <> "" Or ObjEntidad.Departamento <> "" Or ObjEntidad.Distrito <> "" Or ObjEntidad.CodPais <> "" Or ObjEntidad.NombreComercial <> "" Or ObjEntidad.Telefono <> "" Then
                            .WriteStartElement("cac:Party")

                            ' Same test without NombreComercial and Telefono, so an agent with
                            ' only a name or a phone gets a Party with no PostalAddress.
                            If ObjEntidad.Ubigeo <> "" Or ObjEntidad.Calle <> "" Or ObjEntidad.Urbanizacion <> "" Or ObjEntidad.Provincia <> "" Or ObjEntidad.Departamento <> "" Or ObjEntidad.Distrito <> "" Or ObjEntidad.CodPais <> "" Then
                                .WriteStartElement("cac:PostalAddress")

                                p_WriteElementString(writer, ObjEntidad.Ubigeo, "cbc:ID", "Codigo Ubigeo", "C")
                                p_WriteElementString(writer, ObjEntidad.Calle, "cbc:StreetName", "Direccion completa", "C")
                                p_WriteElementString(writer, ObjEntidad.Urbanizacion, "cbc:CitySubdivisionName", "Urbanización", "C")
                                p_WriteElementString(writer, ObjEntidad.Provincia, "cbc:CityName", "Provincia", "C")
                                p_WriteElementString(writer, ObjEntidad.Departamento, "cbc:CountrySubentity", "Departamento", "C")
                                p_WriteElementString(writer, ObjEntidad.Distrito, "cbc:District", "Distrito", "C")
                                ' cac:Country is only a wrapper, so it is emitted only when a
                                ' country code exists instead of leaving an empty container.
                                If ObjEntidad.CodPais <> "" Then
                                    .WriteStartElement("cac:Country")
                                    p_WriteElementString(writer, ObjEntidad.CodPais, "cbc:IdentificationCode", "Codigo de Pais", "C")
                                    .WriteEndElement()
                                End If

                                .WriteEndElement()
                            End If

                            If ObjEntidad.NombreComercial <> "" Then
                                .WriteStartElement("cac:PartyLegalEntity")

                                p_WriteElementString(writer, ObjEntidad.NombreComercial, "cbc:RegistrationName", "Razon social", "C")
                                .WriteEndElement()
                            End If

                            If ObjEntidad.Telefono <> "" Then
                                .WriteStartElement("cac:Contact")

                                p_WriteElementString(writer, ObjEntidad.Telefono, "cbc:Telephone", "Telefono", "C")

                                .WriteEndElement()
                            End If

                            ' Closes cac:Party inside the same If that opened it, which keeps
                            ' start and end counts paired when no Party is written.
                            .WriteEndElement()
                        End If
                        ' These three ends close SellerSupplierParty, ExtensionContent and
                        ' UBLExtension, in reverse order of opening.
                        .WriteEndElement()

                        .WriteEndElement()
                        .WriteEndElement()

                    End If
                End If
            End With

        Catch ex As Exception
            ' Only the message text of the caught exception survives, prefixed as in
            ' "|Grupo;p_Genera_AgenteCarga Motivo;" followed by the original message.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)

        End Try
    End Sub

    Private Sub p_Genera_TipoPlantilla(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)


        _strGrupo = "p_Genera_TipoPlantilla"
        Try
            With writer
                ' The wrapper is opened only if at least one of the four values passes
                ' p_ValidaNuloVacio_Cadena. Each value is tested again below, so only the passing
                ' ones become child elements. OrElse stops at the first True.
                If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.Idioma) = True OrElse p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) = True Then

                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalTemplate")

                    If p_ValidaNuloVacio_Cadena(comprobante.TipoPlantilla) = True Then
                        ' TipoPlantilla goes through ToString(), while the other three values are
                        ' passed as they are.
                        p_WriteElementString(writer, comprobante.TipoPlantilla.ToString(), "cac:TipoPlantilla", "TipoPlantilla", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.CodigoLogo) = True Then
                        p_WriteElementString(writer, comprobante.CodigoLogo, "cac:Logo", "Logo", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.Idioma) = True Then
                        p_WriteElementString(writer, comprobante.Idioma, "cac:Language", "Idioma", "C")
                    End If

                    If p_ValidaNuloVacio_Cadena(comprobante.campoAImagenCode128) = True Then
                        p_WriteElementString(writer, comprobante.campoAImagenCode128, "cac:campoAImagenCode128", "Imagen128", "C")
                    End If

                    ' Closes AdditionalTemplate, ExtensionContent and UBLExtension; all three were
                    ' opened under the same condition, so the counts always match.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            ' Uses the "|Proc;" prefix rather than "|Grupo;", so code that reads these messages
            ' sees both forms.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a separate ext:UBLExtension block for each entry of comprobante.Prepago, each holding
    ''' one sac:Advance with one sac:AdvanceDetail.
    ''' </summary>
    Private Sub p_Genera_prepago_anticipo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        ' ProcesaFactura is used here only for f_transformar_decimales, which formats Monto and
        ' valor before they are written.
        Dim Totales As New ProcesaFactura
        _strGrupo = "p_Genera_Prepago_anticipo"
        Try
            If comprobante.Prepago IsNot Nothing Then
                If comprobante.Prepago.Count > 0 Then

                    ' contador numbers the entries from 1 in list order and is written as
                    ' cbc:Item; with three prepayments the blocks carry Items 1, 2 and 3.
                    Dim contador As Integer = 0
                    For Each objEntidad As ENPrepago In comprobante.Prepago
                        contador = contador + 1

                        With writer
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:Advance")

                            ' PayableAmountAdvance appears only for a positive PrecioReal, and
                            ' unlike Monto and valor it is passed without f_transformar_decimales.
                            If objEntidad.PrecioReal > 0 Then
                                p_WriteElementString(writer, objEntidad.PrecioReal, "cbc:PayableAmountAdvance", "PrecioReal", "C")
                            End If

                            .WriteStartElement("sac:AdvanceDetail")

                            p_WriteElementString(writer, contador, "cbc:Item", "Item", "M")
                            p_WriteElementString(writer, objEntidad.Descripcion, "cbc:description", "Descripcion", "C")
                            p_WriteElementString(writer, Totales.f_transformar_decimales(objEntidad.Monto), "cbc:TotalAmount", "Monto", "C")
                            p_WriteElementString(writer, Totales.f_transformar_decimales(objEntidad.valor), "cbc:ValueAmount", "valor", "M")


                            ' Four ends close AdvanceDetail, Advance, ExtensionContent and
                            ' UBLExtension, returning the writer to its depth before this entry.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    Next
                End If
            End If

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PrepaidPayment per prepayment with no extension wrapper. When Prepago is
    ''' Nothing nothing is written, and an empty list just runs the loop zero times.
    ''' </summary>
    Private Sub p_Genera_Prepago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal empresa As ENEmpresa)

        Dim Totales As New ProcesaFactura
        _strGrupo = "p_Genera_Prepago"
        Try
            With writer

                If comprobante.Prepago IsNot Nothing Then
                    For Each itm In comprobante.Prepago
                        .WriteStartElement("cac:PrepaidPayment")
                        'Codigo de instruccion

                        'ID
                        If p_ValidaNuloVacio_Cadena(itm.Codigo) = True And p_ValidaNuloVacio_Cadena(itm.CodigoInstruccion) = True Then

                            ' cbc:ID needs both Codigo, written as schemeID, and
                            ' CodigoInstruccion, written as text. And evaluates both checks, and
                            ' the element is left out if either fails.
                            .WriteStartElement("cbc:ID")
                            ' The attribute has to be written before the element's text, because
                            ' XmlTextWriter rejects an attribute once content has started. Keep
                            ' this call order.
                            p_WriteAtributotString(writer, itm.Codigo, "schemeID", "Codigo", "M")
                            p_WriteValues(writer, itm.CodigoInstruccion, "CodigoInstruccion", "M")
                            .WriteEndElement()
                        End If
                        'PaidAmount
                        If itm.valor > 0 Then
                            .WriteStartElement("cbc:PaidAmount")
                            ' currencyID comes from the document-level comprobante.Moneda, so
                            ' every PaidAmount written here shares one currency.
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, Totales.f_transformar_decimales(itm.valor), "Valor", "M")
                            .WriteEndElement()
                        End If
                        'ReceivedDate
                        If itm.FechaRecepcion.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            ' A DateTime left at its default formats as "0001-01-01", which counts
                            ' as no date and skips the element. FechaPago below follows the same
                            ' rule.
                            p_WriteElementString(writer, itm.FechaRecepcion.ToString("yyyy-MM-dd"), "cbc:ReceivedDate", "FechaRecepcion", "C")
                        End If

                        'PaidDate
                        If itm.FechaPago.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                            p_WriteElementString(writer, itm.FechaPago.ToString("yyyy-MM-dd"), "cbc:PaidDate", "FechaPago", "C")
                        End If
                        'PaidTime
                        If Not itm.HoraPago Is Nothing Then
                            ' HoraPago is written as it is whenever it is not Nothing.
                            p_WriteElementString(writer, itm.HoraPago, "cbc:PaidTime", "HoraPago", "C")
                        End If
                        'InstructionID
                        If p_ValidaNuloVacio_Cadena(itm.RucEmisor) = True And p_ValidaNuloVacio_Cadena(itm.TipoDocumentoIdentidad) = True Then

                            ' cbc:InstructionID is written for every entry. It uses the entry's
                            ' own TipoDocumentoIdentidad and RucEmisor when both pass the check,
                            ' and otherwise the company's CodigoTipoDocumento and Ruc. For
                            ' example, an entry with RucEmisor set but no TipoDocumentoIdentidad
                            ' falls back to both company values.
                            .WriteStartElement("cbc:InstructionID")
                            p_WriteAtributotString(writer, itm.TipoDocumentoIdentidad, "schemeID", "Codigo", "M")
                            p_WriteValues(writer, itm.RucEmisor, "CodigoInstruccion", "M")
                            .WriteEndElement()
                        Else
                            .WriteStartElement("cbc:InstructionID")
                            p_WriteAtributotString(writer, empresa.CodigoTipoDocumento, "schemeID", "Codigo", "M")
                            p_WriteValues(writer, empresa.Ruc, "CodigoInstruccion", "M")
                            .WriteEndElement()

                        End If

                        .WriteEndElement()
                    Next
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Always writes the DocumentAlias extension; when none of the children apply, an empty
    ''' cac:DocumentAlias is produced.
    ''' </summary>
    Private Sub p_Genera_AliasCliente(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_AliasCliente"
        Try
            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")

                .WriteStartElement("cac:DocumentAlias")
                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteAlias) = True Then
                    p_WriteElementString(writer, comprobante.ComprobanteAlias, "cac:Alias", "Alias", "c")
                End If
                If p_ValidaNuloVacio_Cadena(comprobante.IdcomprobanteCliente) = True Then
                    p_WriteElementString(writer, comprobante.IdcomprobanteCliente, "cac:IdentificadorInterno", "IdcomprobanteCliente", "c")
                End If
                ' CasoNegocio is optional, and its two codes are read only when the object exists.
                If Not comprobante.CasoNegocio Is Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoAfectacion) = True Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoAfectacion, "cac:CodigoAfectacion", "CodigoAfectacion", "c")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.CasoNegocio.CodigoCaso) = True Then
                        p_WriteElementString(writer, comprobante.CasoNegocio.CodigoCaso, "cac:CodigoCaso", "CodigoCaso", "c")
                    End If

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
    ''' Emits the payment-means extension only when comprobante.TipoPago is not Nothing. The value
    ''' is written through ToString(), so its text is whatever that type produces.
    ''' </summary>
    Private Sub p_Genera_TipoPago(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_TipoPago"
        Try
            With writer
                If Not comprobante.TipoPago Is Nothing Then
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
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes each lodging field as a sac:AdditionalProperty pairing a fixed cbc:ID from "4000" to
    ''' "4009" with a cbc:Value, always in this order, inside whatever element the writer currently
    ''' has open.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_Hospedaje(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_DatosComprobante_Hospedaje"
        Try
            ' Exit Sub inside Try returns without writing anything when there is no lodging data.
            If comprobante.Hospedaje Is Nothing Then Exit Sub
            With writer

                ' Text fields are skipped when empty or Nothing, since VB compares Nothing equal
                ' to "".
                If comprobante.Hospedaje.PaisPasaporte <> ("") Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4000", "cbc:ID", "CodigoPaisPasaporte", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisPasaporte, "cbc:Value", "ValorPaisPasaporte", "M")
                    .WriteEndElement()
                End If

                If comprobante.Hospedaje.PaisResidencia <> ("") Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4001", "cbc:ID", "CodigoPaisResidencia", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.PaisResidencia, "cbc:Value", "ValorPaisResidencia", "M")
                    .WriteEndElement()
                End If

                ' Dates are compared by their "yyyy-MM-dd" text against "0001-01-01", so an unset
                ' DateTime leaves its property out.
                If comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4002", "cbc:ID", "CodigoFechaIngresoPais", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd"), "cbc:Value", "ValorFechaIngresoPais", "M")
                    .WriteEndElement()
                End If

                If comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4003", "cbc:ID", "CodigoFechaIngresoHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd"), "cbc:Value", "ValorFechaIngresoHospedaje", "M")
                    .WriteEndElement()
                End If

                If comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4004", "cbc:ID", "CodigoFechaSalidaHospedaje", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd"), "cbc:Value", "ValorFechaSalidaHospedaje", "M")
                    .WriteEndElement()
                End If

                ' A zero or negative day count is treated as absent and produces no property.
                If comprobante.Hospedaje.DiasPermanencia > 0 Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4005", "cbc:ID", "CodigoDiasPermanencia", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.DiasPermanencia, "cbc:Value", "ValorDiasPermanencia", "M")
                    .WriteEndElement()
                End If

                If comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                    .WriteStartElement("sac:AdditionalProperty")
                    p_WriteElementString(writer, "4006", "cbc:ID", "CodigoFechaConsumo", "M")
                    p_WriteElementString(writer, comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd"), "cbc:Value", "FechaConsumo", "M")
                    .WriteEndElement()
                End If

                ' Properties "4007" to "4009" appear only when PaqueteTuristico exists, and each
                ' of its three fields is then checked on its own.
                If comprobante.Hospedaje.PaqueteTuristico IsNot Nothing Then

                    If comprobante.Hospedaje.PaqueteTuristico.NombreApellido <> ("") Then
                        .WriteStartElement("sac:AdditionalProperty")
                        p_WriteElementString(writer, "4007", "cbc:ID", "CodigoNombreApellido", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NombreApellido, "cbc:Value", "NombreApellido", "M")
                        .WriteEndElement()
                    End If

                    If comprobante.Hospedaje.PaqueteTuristico.TipoDocumento <> ("") Then
                        .WriteStartElement("sac:AdditionalProperty")
                        p_WriteElementString(writer, "4008", "cbc:ID", "CodigoTipoDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.TipoDocumento, "cbc:Value", "TipoDocumento", "M")
                        .WriteEndElement()
                    End If

                    If comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento <> ("") Then
                        .WriteStartElement("sac:AdditionalProperty")
                        p_WriteElementString(writer, "4009", "cbc:ID", "CodigoNumeroDocumento", "M")
                        p_WriteElementString(writer, comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento, "cbc:Value", "NumeroDocumento", "M")
                        .WriteEndElement()
                    End If

                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)

        End Try
    End Sub

#End Region

End Class

' Writes optional sections of a UBL electronic-invoice XML document, each taken from one part of
' an ENComprobante, onto an XmlTextWriter owned by the caller. Every method checks its source data
' first and writes nothing when that data is missing or empty. Most sections are wrapped in an
' ext:UBLExtension/ext:ExtensionContent pair, and every method closes each element it opens, so
' the writer ends at the nesting depth where it started and the caller can chain these methods.
' The shared _strGrupo field is set to the method's name on entry. On failure it is put into the
' rethrown message "|Proc;<name> Motivo;<original message>", which carries only the original
' message text.
Imports Libreria.XML.Facturacion.ModSunat
Imports Libreria.XML.Facturacion.ModData
Imports Libreria.XML.Facturacion.ModUtil
Imports System.Security.Cryptography.X509Certificates
Imports System.IO.Compression
Imports System.Xml
Imports ProyPruebaFirma_v1._2

Partial Public Class GeneraNCXML

    ''' <summary>
    ''' Writes the health block (cac:AdditionalInformationhealth) with one child element for each
    ''' filled ENSalud field.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Salud"
        Try
            ' A Nothing Salud skips the method entirely, and no empty extension is written.
            If Not comprobante.Salud Is Nothing Then
                Dim e As ENSalud = comprobante.Salud
                ' The section is written when at least one field listed here has a value, or when
                ' CodigoAsegurado has one.
                If Not (p_ValidaNuloVacio_Cadena(e.CartaGarantia) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Empresa) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.OAM) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.OrdenAtencion) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Paciente) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Poliza) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Titular) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Vigencia) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Concepto) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Liquidacion) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Habitacion) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Codigo) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.OrdenServicio) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Expediente) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.ModalidadPago) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.VigenciaOa) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.TotalBruto) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.PagoPaciente) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.CopagoVariable) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Cobertura) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Aseguradora) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Historia) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Coaseguro) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Medico) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Consultorio) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Usuario) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.Transaccion) = False AndAlso
                    p_ValidaNuloVacio_Cadena(e.FechaCita) = False) OrElse
                    p_ValidaNuloVacio_Cadena(e.CodigoAsegurado) Then

                    ' Opens three nested elements, extension, content and health container, which
                    ' are closed together at the end of this With block.
                    With writer
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")

                        .WriteStartElement("cac:AdditionalInformationhealth")

                        ' Empresa, Paciente, Titular and Aseguradora are written through
                        ' p_WriteCData into an element opened and closed here by hand. Every other
                        ' field goes through p_WriteElementString, which is given the element name
                        ' and writes the element itself. Output order follows these blocks, not
                        ' the order of the check above, so moving a block changes the emitted
                        ' document.
                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Empresa) Then
                            .WriteStartElement("cbc:Business")
                            p_WriteCData(writer, comprobante.Salud.Empresa, "Empresa", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Paciente) Then
                            .WriteStartElement("cbc:Patient")
                            p_WriteCData(writer, comprobante.Salud.Paciente, "Paciente", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Titular) Then
                            .WriteStartElement("cbc:Holder")
                            p_WriteCData(writer, comprobante.Salud.Titular, "Titular", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.CartaGarantia) Then
                            p_WriteElementString(writer, comprobante.Salud.CartaGarantia, "cbc:Guarantee", "CartaGarantia", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Poliza) Then
                            p_WriteElementString(writer, comprobante.Salud.Poliza, "cbc:Policy", "Poliza", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.OAM) Then
                            p_WriteElementString(writer, comprobante.Salud.OAM, "cbc:Oam", "OAM", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenAtencion) Then
                            p_WriteElementString(writer, comprobante.Salud.OrdenAtencion, "cbc:CareOrder", "OrdenAtencion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Vigencia) Then
                            p_WriteElementString(writer, comprobante.Salud.Vigencia, "cbc:Validity", "Vigencia", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Aseguradora) Then
                            .WriteStartElement("cbc:Insurance")
                            p_WriteCData(writer, comprobante.Salud.Aseguradora, "Aseguradora", "C")
                            .WriteEndElement()
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Historia) Then
                            p_WriteElementString(writer, comprobante.Salud.Historia, "cbc:ClinicHistory", "Historia", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Coaseguro) Then
                            p_WriteElementString(writer, comprobante.Salud.Coaseguro, "cbc:Coinsurance", "Coaseguro", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Medico) Then
                            p_WriteElementString(writer, comprobante.Salud.Medico, "cbc:Doctor", "Medico", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Consultorio) Then
                            p_WriteElementString(writer, comprobante.Salud.Consultorio, "cbc:Office", "Consultorio", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Usuario) Then
                            p_WriteElementString(writer, comprobante.Salud.Usuario, "cbc:User", "Usuario", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Transaccion) Then
                            p_WriteElementString(writer, comprobante.Salud.Transaccion, "cbc:Transaction", "Transaccion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Liquidacion) Then
                            p_WriteElementString(writer, comprobante.Salud.Liquidacion, "cbc:Liquidation", "Liquidacion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Concepto) Then
                            p_WriteElementString(writer, comprobante.Salud.Concepto, "cbc:Description", "Concepto", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Habitacion) Then
                            p_WriteElementString(writer, comprobante.Salud.Habitacion, "cbc:Room", "Habitacion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Codigo) Then
                            p_WriteElementString(writer, comprobante.Salud.Codigo, "cbc:Code", "Codigo", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenServicio) Then
                            p_WriteElementString(writer, comprobante.Salud.OrdenServicio, "cbc:ServiceOrder", "OrdenServicio", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Expediente) Then
                            p_WriteElementString(writer, comprobante.Salud.Expediente, "cbc:FileNumber", "Expediente", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.ModalidadPago) Then
                            p_WriteElementString(writer, comprobante.Salud.ModalidadPago, "cbc:PaymentMethod", "ModalidadPago", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.VigenciaOa) Then
                            p_WriteElementString(writer, comprobante.Salud.VigenciaOa, "cbc:PermanenceOrderAttention", "VigenciaOa", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.TotalBruto) Then
                            p_WriteElementString(writer, comprobante.Salud.TotalBruto, "cbc:TotalGrossAmount", "TotalBruto", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.PagoPaciente) Then
                            p_WriteElementString(writer, comprobante.Salud.PagoPaciente, "cbc:PatientPaymentAmount", "PagoPaciente", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.CopagoVariable) Then
                            p_WriteElementString(writer, comprobante.Salud.CopagoVariable, "cbc:VariableCopayment", "CopagoVariable", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.Cobertura) Then
                            p_WriteElementString(writer, comprobante.Salud.Cobertura, "cbc:Coberage", "Cobertura", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.FechaCita) Then
                            p_WriteElementString(writer, comprobante.Salud.FechaCita, "cbc:AppointmentDate", "FechaCita", "C")
                        End If

                        ' CodigoAsegurado is always written last, after FechaCita, whenever it has
                        ' a value.
                        If p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) Then
                            p_WriteElementString(writer, comprobante.Salud.CodigoAsegurado, "cbc:SecuredCode", "CodigoAsegurado", "C")
                        End If

                        ' Closes cac:AdditionalInformationhealth, then ext:ExtensionContent, then
                        ' ext:UBLExtension, matching the three opens above.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End With
                End If
                ' Only the local alias is cleared; comprobante.Salud itself is left as it was.
                e = Nothing
            End If
        Catch ex As Exception
            ' Replaces any exception with one whose message carries this method's name, so the
            ' failing section can be found from the text alone.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:OrderReference holding the purchase order number as cbc:ID. Unlike the other
    ''' sections here, it is not wrapped in a UBL extension and lands wherever the caller's writer
    ''' currently stands.
    ''' </summary>
    Private Sub p_Genera_OrderReference(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_OrderReference"
        Dim lGenera As Boolean = False

        ' A purchase order number of "   " trims to "" and leaves lGenera False, so nothing is
        ' written; Nothing is caught before Trim is called.
        If Not comprobante.NroOrdenCompra Is Nothing Then
            If comprobante.NroOrdenCompra.Trim <> "" Then lGenera = True
        End If

        Try
            With writer
                If lGenera Then
                    .WriteStartElement("cac:OrderReference")
                    If p_ValidaNuloVacio_Cadena(comprobante.NroOrdenCompra) Then
                        p_WriteElementStringNulo(writer, comprobante.NroOrdenCompra, "cbc:ID", "OrdenCompra", "C")
                    End If
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the account-grid block (cac:AdditionalInformationGrillaCuenta) with one sac:Linea per
    ''' grid row that has at least one value.
    ''' </summary>
    Private Sub p_Genera_GrillaComercial(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComercial"
        ' sinFilasGrilla starts True and becomes False only when filtered rows remain, and False
        ' means the section is written.
        Dim sinFilasGrilla As Boolean = True
        Try
            With writer
                If Not comprobante.ComprobanteGrillaCuenta Is Nothing Then
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then
                        Dim lstComprobanteGrillaCuenta As New List(Of ENComprobanteGrillaCuenta)
                        ' Keeps a row when any of Descripcion or Valor1 to Valor4 has a value. For
                        ' example, rows {Descripcion "", all values empty} and {Valor2 "10"} leave
                        ' only the second, which becomes one sac:Linea holding just cbc:Value2.
                        lstComprobanteGrillaCuenta = comprobante.ComprobanteGrillaCuenta.Where(Function(eTexto) Not (p_ValidaNuloVacio(eTexto.Descripcion) = False _
                                                                                       AndAlso p_ValidaNuloVacio(eTexto.Valor1) = False _
                                                                                       AndAlso p_ValidaNuloVacio(eTexto.Valor2) = False _
                                                                                       AndAlso p_ValidaNuloVacio(eTexto.Valor3) = False) _
                                                                                       OrElse p_ValidaNuloVacio(eTexto.Valor4)).ToList

                        ' An input list whose rows are all empty leaves sinFilasGrilla True, so no
                        ' extension wrapper is written at all.
                        If lstComprobanteGrillaCuenta.Count > 0 Then sinFilasGrilla = False

                        If sinFilasGrilla = False Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")

                            .WriteStartElement("cac:AdditionalInformationGrillaCuenta")
                            ' Within each sac:Linea, children appear in the fixed order
                            ' Description, Value1 to Value4, and empty values are left out rather
                            ' than written as empty elements.
                            For Each itmGrilla As ENComprobanteGrillaCuenta In lstComprobanteGrillaCuenta
                                .WriteStartElement("sac:Linea")
                                If p_ValidaNuloVacio_Cadena(itmGrilla.Descripcion) Then
                                    p_WriteElementString(writer, itmGrilla.Descripcion.ToString(), "cbc:Description", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(itmGrilla.Valor1) Then
                                    p_WriteElementString(writer, itmGrilla.Valor1.ToString(), "cbc:Value1", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(itmGrilla.Valor2) Then
                                    p_WriteElementString(writer, itmGrilla.Valor2.ToString(), "cbc:Value2", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(itmGrilla.Valor3) Then
                                    p_WriteElementString(writer, itmGrilla.Valor3.ToString(), "cbc:Value3", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(itmGrilla.Valor4) Then
                                    p_WriteElementString(writer, itmGrilla.Valor4.ToString(), "cbc:Value4", "Descripcion", "C")
                                End If

                                ' Closes sac:Linea for this row; each row opens and closes its own
                                ' element inside the loop.
                                .WriteEndElement()
                            Next
                            ' Closes the grid container, ext:ExtensionContent and
                            ' ext:UBLExtension, in that order.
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
    ''' Writes the charge block (cac:AdditionalInformationCharge) from the additional-amount entries
    ''' whose Codigo is "3001", one sac:AdditionalMonetaryTotal per entry.
    ''' </summary>
    Private Sub p_Genera_Recargo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Recargo"
        Try
            With writer
                Dim lGenera As Boolean = False
                Dim lstMontosAdicionales = New List(Of ENComprobanteMontosAdicionalesOtros)
                If Not comprobante.ComprobanteMontosAdicionalesOtros Is Nothing Then
                    If comprobante.ComprobanteMontosAdicionalesOtros.Count > 0 Then
                        ' The match is an exact string comparison, so a code of " 3001" or "03001"
                        ' is not picked up.
                        lstMontosAdicionales = comprobante.ComprobanteMontosAdicionalesOtros.
                            Where(Function(eTexto) eTexto.Codigo = "3001").ToList

                        ' With no matching entries, lGenera stays False and no wrapper is written.
                        If lstMontosAdicionales.Count > 0 Then lGenera = True
                    End If
                End If
                If lGenera = True Then

                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")

                    .WriteStartElement("cac:AdditionalInformationCharge")

                    ' The list was created above and only replaced by a ToList result, so it is
                    ' not Nothing at this point and the checks here always pass once lGenera is
                    ' True.
                    If Not lstMontosAdicionales Is Nothing Then

                        If lstMontosAdicionales.Count > 0 Then
                            For y As Integer = 0 To lstMontosAdicionales.Count - 1
                                ' The sac:AdditionalMonetaryTotal element is opened before the
                                ' inner test, so an entry with a negative Monto still yields this
                                ' element, empty.
                                .WriteStartElement("sac:AdditionalMonetaryTotal")
                                ' "And" evaluates both operands. An entry is filled only when its
                                ' code has a value and its Monto is zero or more.
                                If p_ValidaNuloVacio_Cadena(lstMontosAdicionales(y).Codigo) _
                                        And lstMontosAdicionales(y).Monto >= 0 Then

                                    p_WriteElementString(writer, lstMontosAdicionales(y).Codigo,
                                                             "cbc:ID", "Codigo3001", "C")

                                    .WriteStartElement("cbc:PayableAmount")
                                    ' currencyID is taken from the document-level
                                    ' comprobante.Moneda, not from the entry, so all charges carry
                                    ' the same currency.
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    ' The amount is rounded to two decimals and then formatted
                                    ' with at least one integer digit. For example, 12.3456 gives
                                    ' "12.35" and 7 gives "7.00". The format uses the current
                                    ' culture's decimal separator.
                                    p_WriteValues(writer, Math.Round(lstMontosAdicionales(y).Monto, 2).ToString("#0.00"),
                                                              "Monto3001", "M")

                                    ' Closes cbc:PayableAmount; the following WriteEndElement
                                    ' closes sac:AdditionalMonetaryTotal for this entry.
                                    .WriteEndElement()
                                End If
                                .WriteEndElement()
                            Next
                        End If
                    End If

                    ' Closes the charge container, ext:ExtensionContent and ext:UBLExtension, in
                    ' that order.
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
    ''' Writes one sac:GuaranteeFund block for each ENFondoGarantia entry in the comprobante.
    ''' </summary>
    Private Sub p_Genera_FondoGarantia(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_FondoGarantia"
        Try
            With writer

                If Not comprobante.FondoGarantia Is Nothing Then
                    If comprobante.FondoGarantia.Count > 0 Then
                        ' Each entry gets its own ext:UBLExtension and ext:ExtensionContent pair.
                        ' Three entries therefore produce three separate extensions rather than
                        ' one container with three funds.
                        For Each itm As ENFondoGarantia In comprobante.FondoGarantia
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")

                            .WriteStartElement("sac:GuaranteeFund")
                            ' All three values are written for every entry with no emptiness
                            ' check. CStr converts them using the current culture, so the number
                            ' text follows the machine's regional settings.
                            p_WriteElementString(writer, CStr(itm.Monto), "cbc:PayableAmount", "Monto", "C")
                            p_WriteElementString(writer, CStr(itm.TotalPagar), "cbc:TotalAmount", "Monto", "C")
                            p_WriteElementString(writer, CStr(itm.Porcentaje), "cbc:Percent", "Monto", "C")
                            ' Closes sac:GuaranteeFund; the next two calls close the content and
                            ' extension opened for this entry.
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


    ''' <summary>
    ''' Writes the education block (sac:AdditionalInformationEducation/sac:Education) when any of
    ''' its seven fields has a value.
    ''' </summary>
    Private Sub p_Genera_Educacion(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Educacion"
        Dim lGenera As Boolean = True
        Try
            With writer
                If Not comprobante.Educacion Is Nothing Then
                    ' The non-short-circuit Or evaluates all seven checks. The block is written if
                    ' any one returns True, for example when only Sede is filled.
                    If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True _
                            Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True _
                            Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True _
                            Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True _
                            Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True _
                            Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True _
                            Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True Then

                        ' Opens four nested elements here, one more than the other extension
                        ' sections, and all four are closed together after the fields.
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")

                        .WriteStartElement("sac:AdditionalInformationEducation")
                        .WriteStartElement("sac:Education")
                        ' Fields are written in the fixed order AlumnCode, Faculty, Sede, Level,
                        ' QuotaNumber, AlumnName and AcademicCareer, and empty ones are left out.
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) Then
                            p_WriteElementString(writer, comprobante.Educacion.CodAlumno.ToString(), "cbc:AlumnCode", "CodAlumno", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) Then
                            p_WriteElementString(writer, comprobante.Educacion.Facultad.ToString(), "cbc:Faculty", "Facultad", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) Then
                            p_WriteElementString(writer, comprobante.Educacion.Sede.ToString(), "cbc:Sede", "Sede", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) Then
                            p_WriteElementString(writer, comprobante.Educacion.Ciclo.ToString(), "cbc:Level", "Descripcion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) Then
                            p_WriteElementString(writer, comprobante.Educacion.NumeroCuota.ToString(), "cbc:QuotaNumber", "Descripcion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) Then
                            p_WriteElementString(writer, comprobante.Educacion.NombreAlumno.ToString(), "cbc:AlumnName", "NombreAlumno", "C")
                        End If
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) Then
                            p_WriteElementString(writer, comprobante.Educacion.CarreraAcademica.ToString(), "cbc:AcademicCareer", "CarreraAcademica", "C")
                        End If
                        ' Closes sac:Education, sac:AdditionalInformationEducation,
                        ' ext:ExtensionContent and ext:UBLExtension, in that order.
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()

                        .WriteEndElement()
                    End If


                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the additional amount-in-words text as cac:Letter inside cac:AdditionalAmountLetters,
    ''' in its own UBL extension.
    ''' </summary>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_MontoLetrasAdicional"
        Try
            With writer
                ' Returns with no output when the text is Nothing; a non-Nothing value is still
                ' passed to the helper check before anything is written.
                If Not comprobante.MontoLetrasAdicional Is Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")

                        .WriteStartElement("cac:AdditionalAmountLetters")
                        ' The text goes into a single cac:Letter element; only this one value is
                        ' written in this section.
                        p_WriteElementString(writer, comprobante.MontoLetrasAdicional, "cac:Letter", "MontoLetrasAdicional", "c")
                        ' Closes cac:AdditionalAmountLetters; the next two calls close
                        ' ext:ExtensionContent and ext:UBLExtension.
                        .WriteEndElement()

                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            ' Wraps any failure in the same "|Proc;... Motivo;..." format used by the other
            ' section writers.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub
End Class

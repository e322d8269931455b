' Writes the optional health, commercial, account-grid, discount-note, education, amount-in-words,
' integration and email-authentication blocks of the invoice XML, plus an expiry date element, all
' into one XmlTextWriter supplied by the caller and filled from an ENComprobante. Each block
' method writes only when at least one of its source values has content, so an empty source leaves
' the writer untouched. When it does write, it opens ext:UBLExtension and ext:ExtensionContent
' around its own container and closes exactly as many elements as it opened, so the writer ends at
' the depth it started. p_Genera_ExpiryDate differs: it writes a single bare element wherever the
' writer currently stands. Every method stores its name in the shared _strGrupo field so a failure
' message can say which block was being built.
Imports System.Xml
Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates

Partial Public Class GeneraXML

    ''' <summary>
    ''' Builds the health block from comprobante.Salud; nothing is written when Salud is Nothing or
    ''' when all of its listed fields are empty.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Stored before the Try so the catch below can put this method's name into the error text.
        _strGrupo = "p_Genera_Salud"
        Try

            ' Guards the With block, whose member reads would otherwise fail on a missing Salud
            ' object.
            If comprobante.Salud IsNot Nothing Then
                With comprobante.Salud

                    ' The block appears when any field named in this condition has content.
                    If Not (p_ValidaNuloVacio_Cadena(.CartaGarantia) = False AndAlso p_ValidaNuloVacio_Cadena(.Empresa) = False AndAlso
                   p_ValidaNuloVacio_Cadena(.OAM) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.OrdenAtencion) = False AndAlso p_ValidaNuloVacio_Cadena(.Paciente) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Poliza) = False AndAlso p_ValidaNuloVacio_Cadena(.Titular) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Vigencia) = False AndAlso p_ValidaNuloVacio_Cadena(.Concepto) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Liquidacion) = False AndAlso p_ValidaNuloVacio_Cadena(.Habitacion) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Codigo) = False AndAlso p_ValidaNuloVacio_Cadena(.OrdenServicio) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Expediente) = False AndAlso p_ValidaNuloVacio_Cadena(.ModalidadPago) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.VigenciaOa) = False AndAlso p_ValidaNuloVacio_Cadena(.TotalBruto) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.PagoPaciente) = False AndAlso p_ValidaNuloVacio_Cadena(.CopagoVariable) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Cobertura) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Aseguradora) = False AndAlso p_ValidaNuloVacio_Cadena(.Historia) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Coaseguro) = False AndAlso p_ValidaNuloVacio_Cadena(.Medico) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Consultorio) = False AndAlso p_ValidaNuloVacio_Cadena(.Usuario) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.Transaccion) = False AndAlso
                        p_ValidaNuloVacio_Cadena(.FechaCita) = False AndAlso p_ValidaNuloVacio_Cadena(.CodigoAsegurado) = False) Then


                        ' Three elements are opened here and three are closed after the last
                        ' field. Adding a wrapper level means adding a matching WriteEndElement,
                        ' or the caller's enclosing elements get closed early.
                        With writer
                            ' Opened only after the combined check has passed, so an empty
                            ' container never appears.
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("cac:AdditionalInformationhealth")
                            ' Business, Patient, Holder and Insurance go through p_WriteCData
                            ' between explicit start and end calls. The other fields go through
                            ' p_WriteElementString with the element name passed in. The string
                            ' after the value names the source field for that helper, and "C" is
                            ' passed unchanged by every call here.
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
                            ' Output order follows these If blocks, not the order of the guard
                            ' condition above. Moving a block changes the child order in the XML.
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
                            ' Concepto is written as cbc:Description; element names here do not
                            ' always follow the field names.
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
                                ' The element name is spelled exactly as it stands and must stay
                                ' that way wherever the output is read.
                                p_WriteElementString(writer, comprobante.Salud.Cobertura, "cbc:Coberage", "Cobertura", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.FechaCita) Then
                                p_WriteElementString(writer, comprobante.Salud.FechaCita, "cbc:AppointmentDate", "FechaCita", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) Then
                                p_WriteElementString(writer, comprobante.Salud.CodigoAsegurado, "cbc:SecuredCode", "CodigoAsegurado", "C")
                            End If

                            ' Closes cac:AdditionalInformationhealth, then ext:ExtensionContent,
                            ' then ext:UBLExtension, in reverse order of opening.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If
                End With
            End If
        Catch ex As Exception
            ' Only the message of the original exception is kept. Callers receive text of the form
            ' "|Proc;p_Genera_Salud Motivo;<message>", and the original stack trace is lost.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the commercial-fields block when ConstanciaProduce or Etanol has content; each
    ''' present value becomes its own child element.
    ''' </summary>
    Private Sub p_Genera_Comercial(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Comercial"
        Try
            If comprobante.CamposComerciales IsNot Nothing Then
                With comprobante.CamposComerciales
                    ' Or evaluates both checks, which is harmless here because the check only
                    ' reads values. If either value has content, the wrapper is written.
                    If p_ValidaNuloVacio_Cadena(.ConstanciaProduce) Or p_ValidaNuloVacio_Cadena(.Etanol) Then

                        With writer
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            ' Opens the third nested element, so three WriteEndElement calls
                            ' follow the two optional children.
                            .WriteStartElement("sac:CommercialFields")
                            If p_ValidaNuloVacio_Cadena(comprobante.CamposComerciales.ConstanciaProduce) Then
                                p_WriteElementString(writer, comprobante.CamposComerciales.ConstanciaProduce, "cbc:ProofProduce", "ConstanciaProduce", "C")
                            End If
                            If p_ValidaNuloVacio_Cadena(comprobante.CamposComerciales.Etanol) Then
                                p_WriteElementString(writer, comprobante.CamposComerciales.Etanol, "cbc:ProofEthanol", "Etanol", "C")
                            End If
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If
                End With
            End If
        Catch ex As Exception
            ' Wraps any failure with this method's name, as the other block methods do.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one sac:Linea per account-grid row that has at least one filled field. Rows that are
    ''' entirely empty are dropped before any XML is produced.
    ''' </summary>
    Private Sub p_Genera_GrillaComercial(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComercial"
        ' Stays True unless the filter below keeps at least one row, and it decides whether the
        ' wrapper elements are written at all.
        Dim lboolVacio As Boolean = True
        Try
            With writer

                ' A Nothing list and an empty list both leave the writer untouched.
                If comprobante.ComprobanteGrillaCuenta IsNot Nothing Then
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then
                        Dim listadoArrayTemp As New List(Of ENComprobanteGrillaCuenta)()
                        ' Keeps a row when any of Descripcion or Valor1..Valor4 has content. For
                        ' example, with three rows where the second has all five fields empty, two
                        ' rows survive and two sac:Linea elements are written, in the original
                        ' order.
                        listadoArrayTemp = (From eTexto In comprobante.ComprobanteGrillaCuenta
                                            Where Not (p_ValidaNuloVacio(eTexto.Descripcion) = False _
                                                                            AndAlso p_ValidaNuloVacio(eTexto.Valor1) = False _
                                                                             AndAlso p_ValidaNuloVacio(eTexto.Valor2) = False _
                                                                             AndAlso p_ValidaNuloVacio(eTexto.Valor3) = False _
                                                                             AndAlso p_ValidaNuloVacio(eTexto.Valor4) = False)
                                            Select eTexto).ToList()
                        If listadoArrayTemp.Count > 0 Then
                            lboolVacio = False
                        End If

                        ' Checking after filtering prevents an empty
                        ' cac:AdditionalInformationGrillaCuenta container when every row was
                        ' blank.
                        If Not lboolVacio Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("cac:AdditionalInformationGrillaCuenta")

                            For Each parametros In listadoArrayTemp
                                ' Each line element is closed inside the loop, so the three closes
                                ' after the loop only match the three wrapper elements.
                                .WriteStartElement("sac:Linea")
                                ' Fields are re-checked one by one, so a kept row writes only its
                                ' filled values. A row with just Valor2 filled produces a line
                                ' holding only cbc:Value2.
                                If p_ValidaNuloVacio_Cadena(parametros.Descripcion) Then
                                    p_WriteElementString(writer, parametros.Descripcion.ToString(), "cbc:Description", "Descripcion", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(parametros.Valor1) Then
                                    p_WriteElementString(writer, parametros.Valor1.ToString(), "cbc:Value1", "Descripcion", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(parametros.Valor2) Then
                                    p_WriteElementString(writer, parametros.Valor2.ToString(), "cbc:Value2", "Descripcion", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(parametros.Valor3) Then
                                    p_WriteElementString(writer, parametros.Valor3.ToString(), "cbc:Value3", "Descripcion", "C")
                                End If
                                If p_ValidaNuloVacio_Cadena(parametros.Valor4) Then
                                    p_WriteElementString(writer, parametros.Valor4.ToString(), "cbc:Value4", "Descripcion", "C")
                                End If
                                .WriteEndElement()
                            Next
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                    End If
                End If

            End With
        Catch ex As Exception
            ' The row loop shares this catch, so a failure on any row ends the whole block with
            ' this method's name in the message.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each non-empty discount note as a cbc:Note inside sac:TotalAllowanceNote, keeping the
    ''' list order.
    ''' </summary>
    Private Sub p_Genera_GlosaDescuento(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GlosaDescuento"
        Dim lboolVacio As Boolean = True
        Try
            With writer

                If comprobante.GlosaDescuentos IsNot Nothing Then
                    If comprobante.GlosaDescuentos.Count > 0 Then
                        Dim listadoArrayTemp As New List(Of String)()
                        ' Filters out blank entries first, so the list being non-empty after this
                        ' is what allows the wrapper to be written.
                        listadoArrayTemp = (From eTexto In comprobante.GlosaDescuentos
                                            Where p_ValidaNuloVacio(eTexto)
                                            Select eTexto).ToList()
                        If listadoArrayTemp.Count > 0 Then
                            lboolVacio = False
                        End If

                        ' With notes {"A", "", "B"}, two entries survive and two cbc:Note elements
                        ' are written; with {"", Nothing}, nothing is written.
                        If Not lboolVacio Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:TotalAllowanceNote")

                            For Each parametros In listadoArrayTemp
                                ' A second check per note using the string variant of the
                                ' validator; only notes passing both checks produce an element.
                                If p_ValidaNuloVacio_Cadena(parametros) Then
                                    p_WriteElementString(writer, parametros.ToString(), "cbc:Note", "GlosaDescuentos", "C")
                                End If
                            Next
                            ' Closes sac:TotalAllowanceNote and the two extension wrappers.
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
    ''' Writes the education block when any of seven student fields has content; each present field
    ''' becomes one child element.
    ''' </summary>
    Private Sub p_Genera_Educacion(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Educacion"
        Dim lboolVacio As Boolean = True
        Try
            With writer
                If comprobante.Educacion IsNot Nothing Then
                    ' Lists the same seven fields that are written below; a field added below also
                    ' needs adding here, or a record holding only that field writes nothing.
                    If (p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True) Or
                     (p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True) Or
                     (p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True) Or
                     (p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True) Or
                     (p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True) Or
                     (p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True) Or
                     (p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True) Then

                        ' This block opens four elements, one more than the other blocks because
                        ' of the inner sac:Education, and four WriteEndElement calls follow.
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("sac:AdditionalInformationEducation")
                        .WriteStartElement("sac:Education")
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
                            ' Ciclo is written as cbc:Level and NumeroCuota as cbc:QuotaNumber;
                            ' the label argument passed to the helper is given as it stands.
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
                        ' Closes sac:Education; the three calls after the blank lines close the
                        ' container and the two extension wrappers.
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
    ''' Writes the additional amount-in-words text as a single cac:Letter inside
    ''' cac:AdditionalAmountLetters when that text has content.
    ''' </summary>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_MontoLetrasAdicional"
        Try
            With writer
                ' The explicit Nothing check comes before the content check, so a missing value
                ' skips the block.
                If comprobante.MontoLetrasAdicional IsNot Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) Then

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalAmountLetters")
                        ' Unlike the other calls in this file, the last argument here is a
                        ' lowercase "c".
                        p_WriteElementString(writer, comprobante.MontoLetrasAdicional, "cac:Letter", "MontoLetrasAdicional", "c")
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
    ''' Writes cbc:ExpiryDate from the payment-terms table with no extension wrapper. The caller
    ''' must invoke it while the writer is inside the element where the date belongs.
    ''' </summary>
    Private Sub p_Genera_ExpiryDate(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_ExpiryDate"

        ' Both values are filled before the Try. An exception while reading the table, such as a
        ' missing FechaVencimiento column, reaches the caller without the "|Proc;" wrapping.
        Dim strFechaVencimiento As String = ""
        Dim lbooldtFechaVencimiento As Boolean = False
        If comprobante.dtTerminosFormaPago IsNot Nothing Then
            ' Only the first row is read, and later rows never affect the date.
            If comprobante.dtTerminosFormaPago.Rows.Count > 0 Then
                ' A value that IsDate rejects, including DBNull, leaves the flag False, and no
                ' element is written.
                If IsDate(comprobante.dtTerminosFormaPago.Rows(0)("FechaVencimiento")) Then
                    ' Formats with zero padding, so day 7 of month 2 comes out as yyyy-02-07 with
                    ' the row's year in front.
                    strFechaVencimiento = CDate(comprobante.dtTerminosFormaPago.Rows(0)("FechaVencimiento")).ToString("yyyy-MM-dd")
                    lbooldtFechaVencimiento = True
                End If
            End If
        End If

        Try
            With writer

                If lbooldtFechaVencimiento Then
                    ' Written through p_WriteElementStringNulo rather than p_WriteElementString
                    ' used by the other blocks.
                    p_WriteElementStringNulo(writer, strFechaVencimiento, "cbc:ExpiryDate", "FechaVencimiento", "C")
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes cac:Integration with the emitting system and branch when either has content; a value
    ''' without content is left out.
    ''' </summary>
    Private Sub p_Genera_IntegracionExtension(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_IntegracionExtension"
        Try
            With writer
                ' OrElse skips the branch check when the system value already has content, since
                ' either one is enough to open the block.
                If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) OrElse p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then

                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:Integration")
                    If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) Then
                        p_WriteElementString(writer, comprobante.SistemaEmision, "cac:EmissionSystem", "SistemaEmision", "C")
                    End If
                    If p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then
                        p_WriteElementString(writer, comprobante.SucursalEmision, "cac:EmissionBranch", "SucursalEmision", "C")
                    End If
                    ' Closes cac:Integration and the two extension wrappers opened above.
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
    ''' Writes the email-authentication code prefixed by the Ruc argument. There is no Try here, so
    ''' errors reach the caller unwrapped even though _strGrupo is set.
    ''' </summary>
    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante, Ruc As String)
        _strGrupo = "p_Genera_AutenticacionCorreo"


        ' Both a missing AutenticacionCorreo object and an empty Codigo skip the block entirely.
        If comprobante.AutenticacionCorreo IsNot Nothing Then
            If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalEmailAuthentication")
                    If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                        ' The written value is Ruc, a hyphen, then Codigo. Ruc "123" and Codigo
                        ' "AB" give "123-AB". The Ruc argument is not checked, so an empty Ruc
                        ' still leaves the leading hyphen.
                        p_WriteElementString(writer, Ruc & "-" & comprobante.AutenticacionCorreo.Codigo, "cac:Code", "comprobante.AutenticacionCorreo.Codigo", "C")
                    End If

                    ' Closes the three elements opened above, leaving the writer at the depth it
                    ' had on entry.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If
        End If

    End Sub

End Class

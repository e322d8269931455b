' Writes optional UBL extension blocks into an invoice XML through a shared XmlTextWriter, with
' one procedure for each kind of data held by ENComprobante. Each procedure first checks its part
' of the comprobante with the ModUtil checks. Only when at least one relevant value passes does it
' open ext:UBLExtension, ext:ExtensionContent and a block element, write the filled children
' through ModUtil helpers, and then close exactly what it opened. Every block is written wherever
' the writer currently stands, so the order in which these procedures are called sets the order of
' the blocks in the output. Each procedure stores its own name in the shared _strGrupo field
' before doing any work, and most of them rethrow failures as "|Proc;name Motivo;message".
Option Explicit On

Imports System
Imports System.Xml
Partial Public Class GeneraXML_2_1

#Region "Variables Globales"
#End Region

#Region "Comprobante"

    ''' <summary>
    ''' Writes one ext:UBLExtension holding evdaria:AdditionalInformationhealth, at the writer's
    ''' current position. Nothing is written when Salud is Nothing or the test at 26 is false.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        ' _strGrupo is a field shared by every procedure here. It is set before Try so the Catch
        ' can name this procedure, and the next procedure that runs overwrites it.
        _strGrupo = "p_Genera_Salud"

        Try
            'creamos el nodo de salud
            If comprobante.Salud IsNot Nothing Then
                ' Inside this With, the condition uses short member names. The writes further down
                ' reach the same object through comprobante.Salud.
                With comprobante.Salud

                    ' The negated chain of AndAlso is true as soon as any one of the listed fields
                    ' has a value, so the block opens when at least one of them, or
                    ' CodigoAsegurado, is filled.
                    If Not (ModUtil.p_ValidaNuloVacio_Cadena(.CartaGarantia) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Empresa) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.OAM) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.OrdenAtencion) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Paciente) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Poliza) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Titular) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Vigencia) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Concepto) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Liquidacion) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Habitacion) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Codigo) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.OrdenServicio) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Expediente) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.ModalidadPago) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.VigenciaOa) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.TotalBruto) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.PagoPaciente) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.CopagoVariable) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Cobertura) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Aseguradora) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Historia) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Coaseguro) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Medico) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Consultorio) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Usuario) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.Transaccion) = False AndAlso
                           ModUtil.p_ValidaNuloVacio_Cadena(.FechaCita) = False) _
                           OrElse
                           ModUtil.p_ValidaNuloVacio_Cadena(.CodigoAsegurado) Then
                        ' From here on, each .Write call goes to writer. The ModUtil helpers get
                        ' the same writer and append at its current position, so what they write
                        ' lands inside whichever element is open at that moment.
                        With writer
                            ' These three starts must be matched by the three closes at 180-182,
                            ' in reverse order. Every element written in between becomes a child
                            ' of evdaria:AdditionalInformationhealth.
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:AdditionalInformationhealth")

                            ' Business, Patient, Holder and Insurance are opened here, and
                            ' p_WriteCData supplies their content. Most other fields go through
                            ' p_WriteElementString, which takes the element name as an argument.
                            ' The string after the value names the source field in each call of
                            ' this procedure.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Empresa) Then
                                .WriteStartElement("evdaria:Business")
                                ModUtil.p_WriteCData(writer, comprobante.Salud.Empresa, "Empresa", "C")
                                .WriteEndElement()
                            End If

                            ' Each field is checked again on its own. The opening test only
                            ' guaranteed that at least one field was filled, so any field that
                            ' fails here simply produces no element.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Paciente) Then
                                .WriteStartElement("evdaria:Patient")
                                ModUtil.p_WriteCData(writer, comprobante.Salud.Paciente, "Paciente", "C")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Titular) Then
                                .WriteStartElement("evdaria:Holder")
                                ModUtil.p_WriteCData(writer, comprobante.Salud.Titular, "Titular", "C")
                                .WriteEndElement()
                            End If


                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.CartaGarantia) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.CartaGarantia, "evdaria:Guarantee", "CartaGarantia", "C")
                            End If

                            ' Child order follows the order of these If blocks, not the order of
                            ' the opening condition. For example, with Poliza and Empresa both
                            ' filled, evdaria:Business is written before evdaria:Policy.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Poliza) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Poliza, "evdaria:Policy", "Poliza", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.OAM) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.OAM, "evdaria:Oam", "OAM", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenAtencion) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.OrdenAtencion, "evdaria:CareOrder", "OrdenAtencion", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Vigencia) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Vigencia, "evdaria:Validity", "Vigencia", "C")
                            End If

                            ' Insurance uses the same start, p_WriteCData, end pattern as
                            ' Business, so its value is written by a different helper from the
                            ' neighbouring Historia and Coaseguro.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Aseguradora) Then
                                .WriteStartElement("evdaria:Insurance")
                                ModUtil.p_WriteCData(writer, comprobante.Salud.Aseguradora, "Aseguradora", "C")
                                .WriteEndElement()
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Historia) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Historia, "evdaria:ClinicHistory", "Historia", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Coaseguro) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Coaseguro, "evdaria:Coinsurance", "Coaseguro", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Medico) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Medico, "evdaria:Doctor", "Medico", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Consultorio) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Consultorio, "evdaria:Office", "Consultorio", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Usuario) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Usuario, "evdaria:User", "Usuario", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Transaccion) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Transaccion, "evdaria:Transaction", "Transaccion", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Liquidacion) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Liquidacion, "evdaria:Liquidation", "Liquidacion", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Concepto) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Concepto, "evdaria:Description", "Concepto", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Habitacion) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Habitacion, "evdaria:Room", "Habitacion", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Codigo) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Codigo, "evdaria:Code", "Codigo", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenServicio) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.OrdenServicio, "evdaria:ServiceOrder", "OrdenServicio", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Expediente) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Expediente, "evdaria:FileNumber", "Expediente", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.ModalidadPago) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.ModalidadPago, "evdaria:PaymentMethod", "ModalidadPago", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.VigenciaOa) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.VigenciaOa, "evdaria:PermanenceOrderAttention", "VigenciaOa", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.TotalBruto) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.TotalBruto, "evdaria:TotalGrossAmount", "TotalBruto", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.PagoPaciente) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.PagoPaciente, "evdaria:PatientPaymentAmount", "PagoPaciente", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.CopagoVariable) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.CopagoVariable, "evdaria:VariableCopayment", "CopagoVariable", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Cobertura) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.Cobertura, "evdaria:Coberage", "Cobertura", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.FechaCita) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.FechaCita, "evdaria:AppointmentDate", "FechaCita", "C")
                            End If

                            ' With CodigoAsegurado as the only filled field, the output is the
                            ' three wrapper elements holding a single evdaria:SecuredCode.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) Then
                                ModUtil.p_WriteElementString(writer, comprobante.Salud.CodigoAsegurado, "evdaria:SecuredCode", "CodigoAsegurado", "C")
                            End If


                            ' These three closes end AdditionalInformationhealth, ExtensionContent
                            ' and UBLExtension, pairing with the three starts. They run however
                            ' many children were written, so the writer leaves at the same depth
                            ' it entered.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If

                End With
            End If

        Catch ex As Exception
            ' Only the message of the caught exception is carried into the new one, after the name
            ' kept in _strGrupo. A failure inside a ModUtil helper therefore reads as
            ' "|Proc;p_Genera_Salud Motivo;" followed by that message.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes evdaria:CommercialFields only when ConstanciaProduce or Etanol has a value.
    ''' </summary>
    Private Sub p_Genera_Comercial(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Comercial"

        Try
            ' When CamposComerciales is Nothing, nothing is written. The With below serves only
            ' the two checks.
            If comprobante.CamposComerciales IsNot Nothing Then
                With comprobante.CamposComerciales

                    ' Or, unlike OrElse, runs both checks every time. The result is the same
                    ' either way.
                    If ModUtil.p_ValidaNuloVacio_Cadena(.ConstanciaProduce) Or
                           ModUtil.p_ValidaNuloVacio_Cadena(.Etanol) Then
                        With writer
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:CommercialFields")
                            ' Both fields are checked again, so with only Etanol filled the block
                            ' holds just evdaria:ProofEthanol.
                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CamposComerciales.ConstanciaProduce) Then
                                ModUtil.p_WriteElementString(writer, comprobante.CamposComerciales.ConstanciaProduce, "evdaria:ProofProduce", "ConstanciaProduce", "C")
                            End If

                            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.CamposComerciales.Etanol) Then
                                ModUtil.p_WriteElementString(writer, comprobante.CamposComerciales.Etanol, "evdaria:ProofEthanol", "Etanol", "C")
                            End If

                            ' These close CommercialFields, ExtensionContent and UBLExtension, in
                            ' reverse order of their starts.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If

                End With
            End If

        Catch ex As Exception
            ' This uses the same wrapping as the other procedures: the name from _strGrupo, then
            ' the original message after "Motivo;".
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one evdaria:Linea per account-grid row that has at least one filled field. The block
    ''' is skipped when the list is Nothing, empty, or every row is blank.
    ''' </summary>
    Private Sub p_Genera_GrillaComercial(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComercial"

        ' esVacio starts True and flips only when the filter below keeps at least one row. A list
        ' made entirely of blank rows therefore writes nothing.
        Dim esVacio As Boolean = True
        Try
            With writer

                ' Nothing and a zero Count are both ruled out before Where runs, so the filter
                ' never runs on a missing list.
                If comprobante.ComprobanteGrillaCuenta IsNot Nothing Then
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then


                        ' This new list is replaced by the result of ToList below. Only the
                        ' filtered rows are ever iterated.
                        Dim ListaTextoMostrar As New List(Of ENComprobanteGrillaCuenta)

                        ' A row is kept when any of its five fields passes p_ValidaNuloVacio. Rows
                        ' where all five fail are dropped here and produce no evdaria:Linea.
                        ListaTextoMostrar = comprobante.ComprobanteGrillaCuenta.Where(Function(eTexto) ModUtil.p_ValidaNuloVacio(eTexto.Descripcion) = True _
                                                                                      OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor1) = True _
                OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor2) = True _
                OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor3) = True _
                OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor4) = True _
                                                                                     ).ToList()

                        ' For example, with three rows where the second has all five fields
                        ' failing p_ValidaNuloVacio, the count is 2. esVacio becomes False, and
                        ' two evdaria:Linea elements are written, in the original row order.
                        If ListaTextoMostrar.Count > 0 Then
                            esVacio = False
                        End If

                        If esVacio = False Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:AdditionalInformationGrillaCuenta")

                            ' Each kept row always gets its own evdaria:Linea. Inside it, a field
                            ' is written only if it also passes p_ValidaNuloVacio_Cadena, which is
                            ' a different check from the filter above.
                            For Each eTexto In ListaTextoMostrar
                                ' evdaria:Linea is opened for every kept row. If a row passed the
                                ' filter but fails each p_ValidaNuloVacio_Cadena check below, its
                                ' evdaria:Linea is written with no children.
                                .WriteStartElement("evdaria:Linea")
                                If ModUtil.p_ValidaNuloVacio_Cadena(eTexto.Descripcion) Then
                                    ' ToString turns each field into the string that
                                    ' p_WriteElementString takes, whatever the field's own type.
                                    ModUtil.p_WriteElementString(writer, eTexto.Descripcion.ToString(), "evdaria:Description", "Descripcion", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eTexto.Valor1) Then
                                    ModUtil.p_WriteElementString(writer, eTexto.Valor1.ToString(), "evdaria:Value1", "Descripcion", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eTexto.Valor2) Then
                                    ModUtil.p_WriteElementString(writer, eTexto.Valor2.ToString(), "evdaria:Value2", "Descripcion", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eTexto.Valor3) Then
                                    ModUtil.p_WriteElementString(writer, eTexto.Valor3.ToString(), "evdaria:Value3", "Descripcion", "C")
                                End If
                                If ModUtil.p_ValidaNuloVacio_Cadena(eTexto.Valor4) Then
                                    ModUtil.p_WriteElementString(writer, eTexto.Valor4.ToString(), "evdaria:Value4", "Descripcion", "C")
                                End If
                                ' This close must stay inside the loop, so that each row becomes a
                                ' sibling evdaria:Linea rather than nesting inside the previous
                                ' one.
                                .WriteEndElement()
                            Next
                            ' These three close AdditionalInformationGrillaCuenta,
                            ' ExtensionContent and UBLExtension, after the last row.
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
    ''' Writes each non-blank discount note as its own evdaria:Note, inside a single
    ''' evdaria:TotalAllowanceNote.
    ''' </summary>
    Private Sub p_Genera_GlosaDescuento(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_GlosaDescuento"

        ' As in the grid procedure, esVacio flips to False only when at least one note survives
        ' the filter.
        Dim esVacio As Boolean = True
        Try
            With writer

                If comprobante.GlosaDescuentos IsNot Nothing Then
                    If comprobante.GlosaDescuentos.Count > 0 Then


                        Dim ListaTextoMostrar As New List(Of String)

                        ' Where keeps input order. With five notes of which two fail
                        ' p_ValidaNuloVacio, three notes remain, and each one is checked again
                        ' below.
                        ListaTextoMostrar = comprobante.GlosaDescuentos.Where(Function(eTexto) ModUtil.p_ValidaNuloVacio(eTexto) = True
                                                                             ).ToList()

                        If ListaTextoMostrar.Count > 0 Then
                            esVacio = False
                        End If

                        If esVacio = False Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:TotalAllowanceNote")

                            For Each eTexto In ListaTextoMostrar
                                ' This second check uses p_ValidaNuloVacio_Cadena. A note that
                                ' passed the filter but fails here is skipped, so
                                ' TotalAllowanceNote can hold fewer evdaria:Note elements than the
                                ' filtered list has.
                                If ModUtil.p_ValidaNuloVacio_Cadena(eTexto) Then
                                    ModUtil.p_WriteElementString(writer, eTexto.ToString(), "evdaria:Note", "GlosaDescuentos", "C")
                                End If
                            Next
                            ' These close TotalAllowanceNote, ExtensionContent and UBLExtension,
                            ' so the writer returns to the depth it had on entry.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If
                End If

            End With
        Catch ex As Exception
            ' Only the message and the procedure name carry over into the rethrown exception.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes student data as evdaria:Education, inside evdaria:AdditionalInformationEducation,
    ''' when any of seven fields passes p_ValidaNuloVacio_Cadena. Each field is then written only if
    ''' it passes that check again.
    ''' </summary>
    Private Sub p_Genera_Educacion(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_Educacion"

        Dim esVacio As Boolean = True
        Try
            With writer

                If comprobante.Educacion IsNot Nothing Then
                    ' Or runs all seven checks before deciding, and any single True opens the
                    ' block. With only NombreAlumno filled, the output is the wrappers holding one
                    ' evdaria:AlumnName.
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True _
                    Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True _
                    Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True _
                    Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True _
                    Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True _
                    Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True _
                    Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True Then


                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationEducation")

                        ' Education adds an extra level below the block element, so its children
                        ' sit two levels below ExtensionContent, unlike the children in the other
                        ' blocks.
                        .WriteStartElement("evdaria:Education")

                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Educacion.CodAlumno.ToString(), "evdaria:AlumnCode", "CodAlumno", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Educacion.Facultad.ToString(), "evdaria:Faculty", "Facultad", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Educacion.Sede.ToString(), "evdaria:Sede", "Sede", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) Then
                            ' Ciclo and NumeroCuota are written as evdaria:Level and
                            ' evdaria:QuotaNumber. The label passed after them is the same
                            ' "Descripcion" for both.
                            ModUtil.p_WriteElementString(writer, comprobante.Educacion.Ciclo.ToString(), "evdaria:Level", "Descripcion", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Educacion.NumeroCuota.ToString(), "evdaria:QuotaNumber", "Descripcion", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Educacion.NombreAlumno.ToString(), "evdaria:AlumnName", "NombreAlumno", "C")
                        End If
                        If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) Then
                            ModUtil.p_WriteElementString(writer, comprobante.Educacion.CarreraAcademica.ToString(), "evdaria:AcademicCareer", "CarreraAcademica", "C")
                        End If


                        ' Four closes are needed here, not three, because evdaria:Education sits
                        ' inside the block. They close Education, AdditionalInformationEducation,
                        ' ExtensionContent and UBLExtension in that order. Dropping one would
                        ' leave the next sibling nested inside this block.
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
    ''' Writes the extra amount in words as a single evdaria:Letter. The block is skipped when
    ''' MontoLetrasAdicional is Nothing or fails the check.
    ''' </summary>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        ' The name is set before Try, so the Catch below reports this procedure.
        _strGrupo = "p_Genera_MontoLetrasAdicional"
        Try
            With writer
                ' Both tests must pass: first that the value is not Nothing, then the ModUtil
                ' string check.
                If comprobante.MontoLetrasAdicional IsNot Nothing Then
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalAmountLetters")
                        ' The whole value goes into a single evdaria:Letter, with no splitting,
                        ' inside AdditionalAmountLetters.
                        ModUtil.p_WriteElementString(writer, comprobante.MontoLetrasAdicional, "evdaria:Letter", "MontoLetrasAdicional", "c")
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            ' This wraps the error with the procedure name, as the other procedures do.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

#Region "Generales"
    ''' <summary>
    ''' Writes the issuing system and branch under evdaria:Integration. Either value alone is enough
    ''' to open the block.
    ''' </summary>
    Private Sub p_Genera_IntegracionExtension(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante)
        ' The name is recorded for the error message below.
        _strGrupo = "p_Genera_IntegracionExtension"

        Try
            With writer
                ' OrElse checks SucursalEmision only when SistemaEmision fails. Either one passing
                ' opens the block.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:Integration")
                    ' Each value is checked again, so with only SucursalEmision filled the block
                    ' holds just evdaria:EmissionBranch.
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) Then
                        ModUtil.p_WriteElementString(writer, comprobante.SistemaEmision, "evdaria:EmissionSystem", "SistemaEmision", "C")
                    End If
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then
                        ModUtil.p_WriteElementString(writer, comprobante.SucursalEmision, "evdaria:EmissionBranch", "SucursalEmision", "C")
                    End If
                    ' These close Integration, ExtensionContent and UBLExtension, in reverse order
                    ' of their starts.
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
    ''' Writes an email-authentication code as evdaria:Code, prefixed with the Ruc argument and a
    ''' hyphen, when AutenticacionCorreo is present and its Codigo passes the check. There is no Try
    ''' here, so an exception leaves unchanged, without the "|Proc;" prefix, even though _strGrupo
    ''' is set.
    ''' </summary>
    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As System.Xml.XmlTextWriter, comprobante As ENComprobante, Ruc As String)
        _strGrupo = "p_Genera_AutenticacionCorreo"
        If comprobante.AutenticacionCorreo IsNot Nothing Then
            ' Without a Codigo that passes, nothing at all is written, not even the wrapper
            ' elements.
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then


                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalEmailAuthentication")
                    If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                        ' With Ruc "123" and Codigo "X9", the value written is "123-X9". Ruc is
                        ' not checked, and in VB a Nothing Ruc concatenates as an empty string,
                        ' giving "-X9".
                        ModUtil.p_WriteElementString(writer, Ruc & "-" & comprobante.AutenticacionCorreo.Codigo, "evdaria:Code", "comprobante.AutenticacionCorreo.Codigo", "C")
                    End If
                    ' These close AdditionalEmailAuthentication, ExtensionContent and
                    ' UBLExtension, matching the three starts above.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With

            End If
        End If
    End Sub

#End Region

End Class

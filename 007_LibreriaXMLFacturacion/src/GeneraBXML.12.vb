' Writes optional sections of an XML invoice into a caller-supplied XmlTextWriter, with one
' private method per section, all reading from the same ENComprobante. Most methods follow one
' pattern: test the relevant fields with a guard helper, and only if one passes, open an
' ext:UBLExtension / ext:ExtensionContent wrapper and a section element, write one child per
' passing field, then close exactly the elements they opened. p_Genera_OrderReference differs by
' writing cac:OrderReference without the extension wrapper. Each method first stores its own name
' in the shared field _strGrupo, and seven of the eight rethrow failures as a new Exception whose
' message carries that name. Every method writes at the writer's current position, so callers must
' invoke them where these elements belong.
Imports System.Xml
Imports Libreria.ModUtil

Imports System.Xml.Serialization
Imports Libreria.XML.Facturacion.clFirmadorXml
Imports Libreria.XML.Facturacion.Serializacion

Partial Public Class GeneraBXML

#Region "Salud"
    ''' <summary>
    ''' Writes the health-sector block. The guard tests twenty-nine Salud fields, and each of them
    ''' has its own child writer below, so whenever the wrapper opens, at least one child follows
    ''' it. Children appear in the order of the If blocks below, which is not the order of the
    ''' guard; moving a block changes element order in the output. Nothing is written when Salud is
    ''' Nothing or when no field passes p_ValidaNuloVacio_Cadena.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is shared by all the section methods, so it must be set before any writing for
        ' the catch below to report this method rather than whichever one ran last.
        _strGrupo = "p_Genera_Salud"
        Try
            If Not (comprobante.Salud Is Nothing) Then
                With comprobante.Salud
                    ' OrElse stops at the first field that passes, so a single passing field is
                    ' enough to open the block. For example, with only Medico accepted by the
                    ' guard, the output is the three wrapper elements holding a single cbc:Doctor.
                    If p_ValidaNuloVacio_Cadena(.CartaGarantia) OrElse p_ValidaNuloVacio_Cadena(.Empresa) OrElse p_ValidaNuloVacio_Cadena(.OAM) OrElse p_ValidaNuloVacio_Cadena(.OrdenAtencion) OrElse p_ValidaNuloVacio_Cadena(.Paciente) OrElse p_ValidaNuloVacio_Cadena(.Poliza) OrElse p_ValidaNuloVacio_Cadena(.Titular) OrElse p_ValidaNuloVacio_Cadena(.Vigencia) OrElse p_ValidaNuloVacio_Cadena(.Concepto) OrElse p_ValidaNuloVacio_Cadena(.Liquidacion) OrElse p_ValidaNuloVacio_Cadena(.Habitacion) OrElse p_ValidaNuloVacio_Cadena(.Codigo) OrElse p_ValidaNuloVacio_Cadena(.FechaCita) OrElse p_ValidaNuloVacio_Cadena(.CodigoAsegurado) _
                        OrElse p_ValidaNuloVacio_Cadena(.Aseguradora) OrElse p_ValidaNuloVacio_Cadena(.Historia) OrElse p_ValidaNuloVacio_Cadena(.Coaseguro) OrElse p_ValidaNuloVacio_Cadena(.Medico) OrElse p_ValidaNuloVacio_Cadena(.Consultorio) OrElse p_ValidaNuloVacio_Cadena(.Usuario) OrElse p_ValidaNuloVacio_Cadena(.Transaccion) _
                        OrElse p_ValidaNuloVacio_Cadena(.OrdenServicio) OrElse p_ValidaNuloVacio_Cadena(.Expediente) OrElse p_ValidaNuloVacio_Cadena(.ModalidadPago) OrElse p_ValidaNuloVacio_Cadena(.VigenciaOa) OrElse p_ValidaNuloVacio_Cadena(.TotalBruto) OrElse p_ValidaNuloVacio_Cadena(.PagoPaciente) OrElse p_ValidaNuloVacio_Cadena(.CopagoVariable) OrElse p_ValidaNuloVacio_Cadena(.Cobertura) Then
                        With writer
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("cac:AdditionalInformationhealth")
                            ' Empresa, Paciente, Titular and Aseguradora are written by opening
                            ' the element here and passing the value to p_WriteCData, while the
                            ' other fields go through p_WriteElementString, which receives the
                            ' element name itself.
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
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) Then
                                p_WriteElementString(writer, comprobante.Salud.CodigoAsegurado, "cbc:SecuredCode", "CodigoAsegurado", "C")
                            End If
                            ' These three closes match the three opens above (UBLExtension,
                            ' ExtensionContent, AdditionalInformationhealth), innermost first;
                            ' dropping one would leave sections written later nested inside this
                            ' block.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If
                End With
            End If
        Catch ex As Exception
            ' Only the message text of the caught error is carried into the new exception,
            ' prefixed with "|Proc;" and the method name, e.g. "|Proc;p_Genera_Salud Motivo;"
            ' followed by the original message; every catch in this file uses this same format.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region
#Region "Agregado por el Cliente"
    ''' <summary>
    ''' Writes cac:OrderReference with the purchase order number as cbc:ID, directly at the writer's
    ''' position rather than inside a UBLExtension.
    ''' </summary>
    Private Sub p_Genera_OrderReference(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_OrderReference"
        Dim blnTieneOrdenCompra As Boolean = False
        ' The Nothing test must come before Trim, because calling Trim on Nothing would throw.
        If Not comprobante.NroOrdenCompra Is Nothing Then
            ' A value made only of spaces trims to "" and leaves blnTieneOrdenCompra False, so no
            ' cac:OrderReference is opened for it.
            If comprobante.NroOrdenCompra.Trim <> "" Then
                blnTieneOrdenCompra = True
            End If
        End If
        Try
            With writer
                If blnTieneOrdenCompra = True Then
                    .WriteStartElement("cac:OrderReference")
                    If p_ValidaNuloVacio_Cadena(comprobante.NroOrdenCompra) Then
                        ' p_WriteElementStringNulo is used here instead of p_WriteElementString;
                        ' the open and close of cac:OrderReference sit outside this inner guard,
                        ' so they always come as a pair.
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
    ''' Writes the account-grid block, where each kept row of ComprobanteGrillaCuenta becomes a
    ''' sac:Linea with up to five children. Example: with three rows, one of which passes
    ''' p_ValidaNuloVacio on none of Descripcion and Valor1 to Valor4, the filter keeps two rows and
    ''' two sac:Linea elements are written; if it keeps none, nothing at all is written.
    ''' </summary>
    Private Sub p_Genera_GrillaComercial(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComercial"
        Dim sinFilasGrillaCuenta As Boolean = True
        Try
            With writer
                ' Nothing is tested before Count, since reading Count on a Nothing collection
                ' would throw.
                If Not comprobante.ComprobanteGrillaCuenta Is Nothing Then
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then
                        Dim LstComprobanteGrillaCuenta As New List(Of ENComprobanteGrillaCuenta)
                        ' The filter keeps a row when p_ValidaNuloVacio accepts any of its five
                        ' columns, preserving the original row order; ToList replaces the empty
                        ' list created on the line above.
                        LstComprobanteGrillaCuenta = comprobante.ComprobanteGrillaCuenta.Where(Function(eTexto) p_ValidaNuloVacio(eTexto.Descripcion) OrElse p_ValidaNuloVacio(eTexto.Valor1) OrElse p_ValidaNuloVacio(eTexto.Valor2) OrElse p_ValidaNuloVacio(eTexto.Valor3) OrElse p_ValidaNuloVacio(eTexto.Valor4)).ToList
                        ' sinFilasGrillaCuenta becoming False means at least one
                        ' usable row exists.
                        If LstComprobanteGrillaCuenta.Count > 0 Then sinFilasGrillaCuenta = False
                        If sinFilasGrillaCuenta = False Then
                            writer.WriteStartElement("ext:UBLExtension")
                            writer.WriteStartElement("ext:ExtensionContent")
                            writer.WriteStartElement("cac:AdditionalInformationGrillaCuenta")

                            ' Each column is tested again with p_ValidaNuloVacio_Cadena, so
                            ' rejected columns are omitted rather than written empty; the Value1
                            ' to Value4 element names follow the column position even when earlier
                            ' columns are skipped.
                            For Each objeto In LstComprobanteGrillaCuenta
                                writer.WriteStartElement("sac:Linea")

                                If p_ValidaNuloVacio_Cadena(objeto.Descripcion) Then p_WriteElementString(writer, objeto.Descripcion.ToString, "cbc:Description", "Descripcion", "C")
                                If p_ValidaNuloVacio_Cadena(objeto.Valor1) Then p_WriteElementString(writer, objeto.Valor1.ToString, "cbc:Value1", "Descripcion", "C")
                                If p_ValidaNuloVacio_Cadena(objeto.Valor2) Then p_WriteElementString(writer, objeto.Valor2.ToString, "cbc:Value2", "Descripcion", "C")
                                If p_ValidaNuloVacio_Cadena(objeto.Valor3) Then p_WriteElementString(writer, objeto.Valor3.ToString, "cbc:Value3", "Descripcion", "C")
                                If p_ValidaNuloVacio_Cadena(objeto.Valor4) Then p_WriteElementString(writer, objeto.Valor4.ToString, "cbc:Value4", "Descripcion", "C")
                                ' Closes the sac:Linea opened for this row; the three closes after
                                ' the loop match cac:AdditionalInformationGrillaCuenta,
                                ' ExtensionContent and UBLExtension.
                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes discount notes as cbc:Note children of sac:TotalAllowanceNote, one per string kept by
    ''' the p_ValidaNuloVacio filter, in list order. Example: a GlosaDescuentos list of four strings
    ''' where the filter keeps two yields one wrapper holding two cbc:Note elements; when it keeps
    ''' none, no wrapper is written.
    ''' </summary>
    Private Sub p_Genera_GlosaDescuento(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GlosaDescuento"
        Dim sinGlosas As Boolean = True
        Try
            With writer
                If Not comprobante.GlosaDescuentos Is Nothing Then
                    If comprobante.GlosaDescuentos.Count > 0 Then
                        Dim LstGlosaDescuento As New List(Of String)
                        LstGlosaDescuento = comprobante.GlosaDescuentos.Where(Function(eTexto) p_ValidaNuloVacio(eTexto)).ToList
                        ' sinGlosas becoming False means at least one note survived the
                        ' filter.
                        If LstGlosaDescuento.Count > 0 Then sinGlosas = False
                        If sinGlosas = False Then
                            writer.WriteStartElement("ext:UBLExtension")
                            writer.WriteStartElement("ext:ExtensionContent")
                            writer.WriteStartElement("sac:TotalAllowanceNote")
                            For Each objeto In LstGlosaDescuento
                                ' Each kept note is checked again with p_ValidaNuloVacio_Cadena
                                ' before it is written.
                                If p_ValidaNuloVacio_Cadena(objeto) Then p_WriteElementString(writer, objeto.ToString, "cbc:Note", "GlosaDescuentos", "C")
                            Next
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes student data as children of sac:Education, which sits inside
    ''' sac:AdditionalInformationEducation, so this block nests four levels deep and needs four
    ''' closing calls.
    ''' </summary>
    Private Sub p_Genera_Educacion(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Educacion"
        Dim EsNoVacio As Boolean = True
        Try
            With writer
                If Not comprobante.Educacion Is Nothing Then
                    ' Or, unlike OrElse, evaluates all seven checks even after one passes; the
                    ' result is the same and only the number of calls differs. With only Ciclo
                    ' passing, the output holds a single cbc:Level.
                    If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) Then
                        writer.WriteStartElement("ext:UBLExtension")
                        writer.WriteStartElement("ext:ExtensionContent")
                        writer.WriteStartElement("sac:AdditionalInformationEducation")
                        writer.WriteStartElement("sac:Education")
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) Then p_WriteElementString(writer, comprobante.Educacion.CodAlumno.ToString, "cbc:AlumnCode", "CodAlumno", "C")
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) Then p_WriteElementString(writer, comprobante.Educacion.Facultad.ToString, "cbc:Faculty", "Facultad", "C")
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) Then p_WriteElementString(writer, comprobante.Educacion.Sede.ToString, "cbc:Sede", "Sede", "C")
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) Then p_WriteElementString(writer, comprobante.Educacion.Ciclo.ToString, "cbc:Level", "Descripcion", "C")
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) Then p_WriteElementString(writer, comprobante.Educacion.NumeroCuota.ToString, "cbc:QuotaNumber", "Descripcion", "C")
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) Then p_WriteElementString(writer, comprobante.Educacion.NombreAlumno.ToString, "cbc:AlumnName", "NombreAlumno", "C")
                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) Then p_WriteElementString(writer, comprobante.Educacion.CarreraAcademica.ToString, "cbc:AcademicCareer", "CarreraAcademica", "C")
                        ' Four closes for the four opens, innermost first: Education,
                        ' AdditionalInformationEducation, ExtensionContent, UBLExtension.
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes MontoLetrasAdicional as a single cac:Letter inside cac:AdditionalAmountLetters; both
    ''' the Nothing test and the p_ValidaNuloVacio_Cadena test must pass for anything to be written.
    ''' </summary>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_MontoLetrasAdicional"
        Try
            With writer
                If Not comprobante.MontoLetrasAdicional Is Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) Then
                        writer.WriteStartElement("ext:UBLExtension")
                        writer.WriteStartElement("ext:ExtensionContent")
                        writer.WriteStartElement("cac:AdditionalAmountLetters")
                        p_WriteElementString(writer, comprobante.MontoLetrasAdicional, "cac:Letter", "MontoLetrasAdicional", "c")
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                    End If
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the issuing system and branch under cac:Integration. Either value alone opens the
    ''' block, and EmissionSystem always precedes EmissionBranch when both are present.
    ''' </summary>
    Private Sub p_Genera_IntegracionExtension(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_IntegracionExtension"
        Try
            With writer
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
    ''' Writes an email authentication code as cac:Code, built by joining the Ruc parameter, a
    ''' hyphen and AutenticacionCorreo.Codigo; e.g. Ruc "R1" with Codigo "ABC" produces "R1-ABC".
    ''' This method has no Try, so any error from the writer or helpers propagates with its original
    ''' type and message, without the "|Proc;" prefix used by the other methods.
    ''' </summary>
    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal Ruc As String)
        _strGrupo = "p_Genera_AutenticacionCorreo"
        If Not comprobante.AutenticacionCorreo Is Nothing Then
            If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalEmailAuthentication")
                    ' The three closes below match the UBLExtension, ExtensionContent and
                    ' AdditionalEmailAuthentication opened just above.
                    If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then p_WriteElementString(writer, Ruc & "-" & comprobante.AutenticacionCorreo.Codigo, "cac:Code", "comprobante.AutenticacionCorreo.Codigo", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes perception data from the first entry of ComprobanteMontosAdicionalesPercepcion only;
    ''' entries after index 0 are never read. The block opens when CodigoRegimen passes
    ''' p_ValidaNuloVacio_Cadena or when TasaAplicada is above zero.
    ''' </summary>
    Private Sub p_Genera_AdicionalPercepcion(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdicionalPercepcion"
        Try
            With writer
                If Not comprobante.ComprobanteMontosAdicionalesPercepcion Is Nothing Then
                    If comprobante.ComprobanteMontosAdicionalesPercepcion.Count > 0 Then
                        ' The checks run in order — the collection is not Nothing, Count is above
                        ' zero, then element 0 is not Nothing — so indexing with (0) never runs on
                        ' a Nothing or empty collection.
                        If Not comprobante.ComprobanteMontosAdicionalesPercepcion(0) Is Nothing Then
                            ' Example: with CodigoRegimen rejected by p_ValidaNuloVacio_Cadena and
                            ' a TasaAplicada of 2, the output is a sac:AdditionalPerception
                            ' holding only sac:AppliedRate. A rate of zero or below is omitted, so
                            ' such a rate with a rejected code writes nothing at all.
                            If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteMontosAdicionalesPercepcion(0).CodigoRegimen) OrElse comprobante.ComprobanteMontosAdicionalesPercepcion(0).TasaAplicada > 0 Then
                                writer.WriteStartElement("ext:UBLExtension")
                                writer.WriteStartElement("ext:ExtensionContent")
                                writer.WriteStartElement("sac:AdditionalPerception")
                                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteMontosAdicionalesPercepcion(0).CodigoRegimen) Then
                                    p_WriteElementString(writer, comprobante.ComprobanteMontosAdicionalesPercepcion(0).CodigoRegimen, "sac:RegimeCode", "CodigoRegimen", "C")
                                End If
                                If comprobante.ComprobanteMontosAdicionalesPercepcion(0).TasaAplicada > 0 Then
                                    ' CStr turns the numeric rate into the text that is written,
                                    ' e.g. 2 becomes "2".
                                    p_WriteElementString(writer, CStr(comprobante.ComprobanteMontosAdicionalesPercepcion(0).TasaAplicada), "sac:AppliedRate", "TasaAplicada", "C")
                                End If
                                writer.WriteEndElement()
                                writer.WriteEndElement()
                                writer.WriteEndElement()
                            End If
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

End Class

' Writes optional blocks into an XML document held by an XmlTextWriter, taking their values from
' an ENComprobante. Each method checks its own data and writes nothing when that data is absent.
' When data is present, most methods open ext:UBLExtension, ext:ExtensionContent and an evdaria
' wrapper, write children through the shared p_Write helpers, and close exactly the elements they
' opened, so the writer ends at the depth where it started. p_Genera_OrderReference instead writes
' cac:OrderReference directly at the current level. Every method records its name in the shared
' field _strGrupo and rethrows any failure with that name in the message.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System
Imports Libreria.XML.Facturacion.ModUtil

Partial Public Class GeneraNCXML_2_1

#Region "Facturacion Extension/Extensiones"

    ''' <summary>
    ''' Writes the health-care details as one UBLExtension containing
    ''' evdaria:AdditionalInformationhealth. It writes nothing when Salud is Nothing or none of the
    ''' gating fields has a value.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        ' Set first so the catch block below can report this routine. The field is shared with the
        ' other methods here, and each one overwrites it on entry, so it names whichever routine
        ' started last.
        _strGrupo = "p_Genera_Salud"

        ' If a helper or the writer throws, elements already opened stay unclosed, because the
        ' catch block rethrows without writing end elements. A Nothing comprobante also fails
        ' inside this Try, as a NullReferenceException on .Salud, and is reported in wrapped form.
        Try

            If Not comprobante.Salud Is Nothing Then
                With comprobante.Salud
                    ' The block opens only when at least one of these listed fields has a value,
                    ' and those are the only fields that can open it.
                    If p_ValidaNuloVacio_Cadena(.CartaGarantia) _
                        OrElse p_ValidaNuloVacio_Cadena(.Empresa) _
                        OrElse p_ValidaNuloVacio_Cadena(.OAM) _
                        OrElse p_ValidaNuloVacio_Cadena(.OrdenAtencion) _
                        OrElse p_ValidaNuloVacio_Cadena(.Paciente) _
                        OrElse p_ValidaNuloVacio_Cadena(.Poliza) _
                        OrElse p_ValidaNuloVacio_Cadena(.Titular) _
                        OrElse p_ValidaNuloVacio_Cadena(.Vigencia) _
                        OrElse p_ValidaNuloVacio_Cadena(.Concepto) _
                        OrElse p_ValidaNuloVacio_Cadena(.Liquidacion) _
                        OrElse p_ValidaNuloVacio_Cadena(.Habitacion) _
                        OrElse p_ValidaNuloVacio_Cadena(.Codigo) _
                        OrElse p_ValidaNuloVacio_Cadena(.OrdenServicio) _
                        OrElse p_ValidaNuloVacio_Cadena(.Expediente) _
                        OrElse p_ValidaNuloVacio_Cadena(.ModalidadPago) _
                        OrElse p_ValidaNuloVacio_Cadena(.VigenciaOa) _
                        OrElse p_ValidaNuloVacio_Cadena(.TotalBruto) _
                        OrElse p_ValidaNuloVacio_Cadena(.PagoPaciente) _
                        OrElse p_ValidaNuloVacio_Cadena(.CopagoVariable) _
                        OrElse p_ValidaNuloVacio_Cadena(.Cobertura) _
                        OrElse p_ValidaNuloVacio_Cadena(.Aseguradora) _
                        OrElse p_ValidaNuloVacio_Cadena(.Historia) _
                        OrElse p_ValidaNuloVacio_Cadena(.Coaseguro) _
                        OrElse p_ValidaNuloVacio_Cadena(.Medico) _
                        OrElse p_ValidaNuloVacio_Cadena(.Consultorio) _
                        OrElse p_ValidaNuloVacio_Cadena(.Usuario) _
                        OrElse p_ValidaNuloVacio_Cadena(.Transaccion) _
                        OrElse p_ValidaNuloVacio_Cadena(.FechaCita) _
                        OrElse p_ValidaNuloVacio_Cadena(.CodigoAsegurado) Then
                        ' Every gating field has its own child below, and each is checked again
                        ' with the same helper before it is written, so for the same values an
                        ' opened block holds at least one child. Children come out in the order of
                        ' the blocks below, not the order of the gate: Empresa, Paciente and
                        ' Titular are written before CartaGarantia, even though CartaGarantia is
                        ' tested first.
                        With writer
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:AdditionalInformationhealth")

                            ' Empresa, Paciente, Titular and Aseguradora follow this pattern: the
                            ' element is opened and closed here, and p_WriteCData writes its
                            ' content in between. The other fields go through
                            ' p_WriteElementString, which receives the element name itself and
                            ' needs no start and end calls around it.
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Empresa) Then
                                .WriteStartElement("evdaria:Business")
                                p_WriteCData(writer, comprobante.Salud.Empresa, "Empresa", "C")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Paciente) Then
                                .WriteStartElement("evdaria:Patient")
                                p_WriteCData(writer, comprobante.Salud.Paciente, "Paciente", "C")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Titular) Then
                                .WriteStartElement("evdaria:Holder")
                                p_WriteCData(writer, comprobante.Salud.Titular, "Titular", "C")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CartaGarantia) Then
                                p_WriteElementString(writer, comprobante.Salud.CartaGarantia, "evdaria:Guarantee", "CartaGarantia", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Poliza) Then
                                p_WriteElementString(writer, comprobante.Salud.Poliza, "evdaria:Policy", "Poliza", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OAM) Then
                                p_WriteElementString(writer, comprobante.Salud.OAM, "evdaria:Oam", "OAM", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenAtencion) Then
                                p_WriteElementString(writer, comprobante.Salud.OrdenAtencion, "evdaria:CareOrder", "OrdenAtencion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Vigencia) Then
                                p_WriteElementString(writer, comprobante.Salud.Vigencia, "evdaria:Validity", "Vigencia", "C")
                            End If

                            ' Aseguradora is tested near the end of the gate but written here,
                            ' between Validity and ClinicHistory, so moving this block changes the
                            ' element order in the output.
                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Aseguradora) Then
                                .WriteStartElement("evdaria:Insurance")
                                p_WriteCData(writer, comprobante.Salud.Aseguradora, "Aseguradora", "C")
                                .WriteEndElement()
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Historia) Then
                                p_WriteElementString(writer, comprobante.Salud.Historia, "evdaria:ClinicHistory", "Historia", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Coaseguro) Then
                                p_WriteElementString(writer, comprobante.Salud.Coaseguro, "evdaria:Coinsurance", "Coaseguro", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Medico) Then
                                p_WriteElementString(writer, comprobante.Salud.Medico, "evdaria:Doctor", "Medico", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Consultorio) Then
                                p_WriteElementString(writer, comprobante.Salud.Consultorio, "evdaria:Office", "Consultorio", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Usuario) Then
                                p_WriteElementString(writer, comprobante.Salud.Usuario, "evdaria:User", "Usuario", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Transaccion) Then
                                p_WriteElementString(writer, comprobante.Salud.Transaccion, "evdaria:Transaction", "Transaccion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Liquidacion) Then
                                p_WriteElementString(writer, comprobante.Salud.Liquidacion, "evdaria:Liquidation", "Liquidacion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Concepto) Then
                                p_WriteElementString(writer, comprobante.Salud.Concepto, "evdaria:Description", "Concepto", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Habitacion) Then
                                p_WriteElementString(writer, comprobante.Salud.Habitacion, "evdaria:Room", "Habitacion", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Codigo) Then
                                p_WriteElementString(writer, comprobante.Salud.Codigo, "evdaria:Code", "Codigo", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenServicio) Then
                                p_WriteElementString(writer, comprobante.Salud.OrdenServicio, "evdaria:ServiceOrder", "OrdenServicio", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Expediente) Then
                                p_WriteElementString(writer, comprobante.Salud.Expediente, "evdaria:FileNumber", "Expediente", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.ModalidadPago) Then
                                p_WriteElementString(writer, comprobante.Salud.ModalidadPago, "evdaria:PaymentMethod", "ModalidadPago", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.VigenciaOa) Then
                                p_WriteElementString(writer, comprobante.Salud.VigenciaOa, "evdaria:PermanenceOrderAttention", "VigenciaOa", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.TotalBruto) Then
                                p_WriteElementString(writer, comprobante.Salud.TotalBruto, "evdaria:TotalGrossAmount", "TotalBruto", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.PagoPaciente) Then
                                p_WriteElementString(writer, comprobante.Salud.PagoPaciente, "evdaria:PatientPaymentAmount", "PagoPaciente", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CopagoVariable) Then
                                p_WriteElementString(writer, comprobante.Salud.CopagoVariable, "evdaria:VariableCopayment", "CopagoVariable", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.Cobertura) Then
                                p_WriteElementString(writer, comprobante.Salud.Cobertura, "evdaria:Coberage", "Cobertura", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.FechaCita) Then
                                p_WriteElementString(writer, comprobante.Salud.FechaCita, "evdaria:AppointmentDate", "FechaCita", "C")
                            End If

                            If p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) Then
                                p_WriteElementString(writer, comprobante.Salud.CodigoAsegurado, "evdaria:SecuredCode", "CodigoAsegurado", "C")
                            End If

                            ' These three calls close AdditionalInformationhealth,
                            ' ExtensionContent and UBLExtension, in that order. Dropping one would
                            ' leave the writer a level too deep, and whatever the caller writes
                            ' next would nest inside this block.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End With
                    End If
                End With
            End If

        Catch ex As Exception
            ' Only the message text is carried over, with no inner exception. For example, if
            ' ex.Message is "X", the thrown message is "|Proc;p_Genera_Salud Motivo;X".
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

    ''' <summary>
    ''' Writes cac:OrderReference holding a cbc:ID taken from NroOrdenCompra, directly at the
    ''' writer's current level and without the ext:UBLExtension wrapper the other methods use. The
    ''' emptiness test runs before the Try block, so a Nothing comprobante throws a
    ''' NullReferenceException that is not wrapped with the routine name.
    ''' </summary>
    Private Sub p_Genera_OrderReference(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_OrderReference"

        Dim l_booContinuar As Boolean = False

        If Not comprobante.NroOrdenCompra Is Nothing Then
            ' A value made only of spaces, such as "   ", trims to "" and writes nothing. Trim is
            ' used only for this test; the untrimmed value is what gets passed on to cbc:ID.
            If comprobante.NroOrdenCompra.Trim <> "" Then
                l_booContinuar = True
            End If
        End If


        Try
            With writer

                ' The outer element depends only on the Trim test above. The inner cbc:ID also
                ' depends on p_ValidaNuloVacio_Cadena and is written through
                ' p_WriteElementStringNulo, not the p_WriteElementString used elsewhere.
                If l_booContinuar = True Then
                    .WriteStartElement("cac:OrderReference")
                    If p_ValidaNuloVacio_Cadena(comprobante.NroOrdenCompra) Then
                        p_WriteElementStringNulo(writer, comprobante.NroOrdenCompra, "cbc:ID", "OrdenCompra", "C")
                    End If
                    .WriteEndElement()
                End If
            End With
        Catch ex As Exception
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

    ''' <summary>
    ''' Writes the account grid as one UBLExtension holding one evdaria:Linea per row that has any
    ''' value. A null or empty list writes nothing.
    ''' </summary>
    Private Sub p_Genera_GrillaComercial(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_GrillaComercial"

        ' Starts as True, meaning there is nothing to write, and turns False only when the filter
        ' below keeps at least one row.
        Dim l_booNuloVacio As Boolean = True

        Try

            With writer

                If Not comprobante.ComprobanteGrillaCuenta Is Nothing Then
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then

                        Dim l_lstTextoAdicional As New List(Of ENComprobanteGrillaCuenta)

                        ' A row is kept when any of its five fields passes the check. Rows where
                        ' all five fail are dropped before anything is written, so they never
                        ' produce an empty evdaria:Linea.
                        l_lstTextoAdicional = (From eTexto As ENComprobanteGrillaCuenta In comprobante.ComprobanteGrillaCuenta _
                                               Where (p_ValidaNuloVacio(eTexto.Descripcion) = True _
                                                     OrElse p_ValidaNuloVacio(eTexto.Valor1) = True _
                                                     OrElse p_ValidaNuloVacio(eTexto.Valor2) = True _
                                                     OrElse p_ValidaNuloVacio(eTexto.Valor3) = True _
                                                     OrElse p_ValidaNuloVacio(eTexto.Valor4) = True)).ToList

                        ' The count after filtering decides, not the raw list count. A list of
                        ' three rows whose five fields all fail the check writes nothing at all.
                        If l_lstTextoAdicional.Count > 0 Then l_booNuloVacio = False

                        If l_booNuloVacio = False Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:AdditionalInformationGrillaCuenta")

                            ' Kept rows are written in their original list order, one evdaria:Linea
                            ' per row. Inside a row, each value is still checked separately, so a
                            ' row may carry only some of the five children.
                            For Each lTexto As ENComprobanteGrillaCuenta In l_lstTextoAdicional

                                .WriteStartElement("evdaria:Linea")

                                ' The filter above uses p_ValidaNuloVacio, while these per-value
                                ' checks use p_ValidaNuloVacio_Cadena, so the two tests are
                                ' separate helpers. For example, a row with an empty Descripcion
                                ' and a Valor2 of "10" passes the filter. If the second helper
                                ' also accepts "10", the row comes out as an evdaria:Linea holding
                                ' only evdaria:Value2.
                                If p_ValidaNuloVacio_Cadena(lTexto.Descripcion) = True Then
                                    ' The label argument is "Descripcion" for all five children,
                                    ' including Value1 to Value4, so it does not tell those values
                                    ' apart in whatever the helper does with it.
                                    p_WriteElementString(writer, lTexto.Descripcion.ToString, "evdaria:Description", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(lTexto.Valor1) = True Then
                                    p_WriteElementString(writer, lTexto.Valor1.ToString, "evdaria:Value1", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(lTexto.Valor2) = True Then
                                    p_WriteElementString(writer, lTexto.Valor2.ToString, "evdaria:Value2", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(lTexto.Valor3) = True Then
                                    p_WriteElementString(writer, lTexto.Valor3.ToString, "evdaria:Value3", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(lTexto.Valor4) = True Then
                                    p_WriteElementString(writer, lTexto.Valor4.ToString, "evdaria:Value4", "Descripcion", "C")
                                End If

                                .WriteEndElement()

                            Next

                            ' These three end calls close AdditionalInformationGrillaCuenta,
                            ' ExtensionContent and UBLExtension. Each evdaria:Linea was already
                            ' closed inside the loop.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If

                    End If
                End If

            End With
        Catch ex As Exception
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

    ''' <summary>
    ''' Writes one UBLExtension with a evdaria:AdditionalMonetaryTotal for each additional amount coded
    ''' "3001". It writes nothing when no such amount exists.
    ''' </summary>
    Private Sub p_Genera_Recargo(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_Recargo"

        ' Set to True only when at least one entry has a Codigo equal to "3001". It is the only
        ' gate for the wrapper below.
        Dim hayMontosOtros As Boolean = False
        Dim lstrSalida As New List(Of ENComprobanteMontosAdicionalesOtros)

        Try

            With writer
                If Not comprobante.ComprobanteMontosAdicionalesOtros Is Nothing Then
                    If comprobante.ComprobanteMontosAdicionalesOtros.Count > 0 Then
                        ' The match is an exact string comparison, so a code with spaces such as "
                        ' 3001" is not kept. Kept entries stay in list order: codes "3001",
                        ' "2001", "3001" leave two entries, the first and the third.
                        lstrSalida = (From eTexto As ENComprobanteMontosAdicionalesOtros In comprobante.ComprobanteMontosAdicionalesOtros _
                                     Where eTexto.Codigo = "3001").ToList

                        If lstrSalida.Count > 0 Then hayMontosOtros = True
                    End If
                End If

                ' The wrapper is opened before each entry's Monto is checked. If every kept entry
                ' has a negative Monto, evdaria:AdditionalInformationCharge is written with no
                ' children.
                If hayMontosOtros Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformationCharge")

                    If Not lstrSalida Is Nothing Then
                        If lstrSalida.Count > 0 Then
                            For i As Integer = 0 To lstrSalida.Count - 1
                                ' Each entry that passes the code filter must have a non-empty
                                ' Codigo and a Monto of zero or more. Only then is its element
                                ' written, with its ID and PayableAmount.
                                If p_ValidaNuloVacio_Cadena(lstrSalida.Item(i).Codigo) And lstrSalida.Item(i).Monto >= 0 Then
                                    .WriteStartElement("evdaria:AdditionalMonetaryTotal")

                                    p_WriteElementString(writer, lstrSalida.Item(i).Codigo, "evdaria:ID", "Codigo3001", "C")

                                    .WriteStartElement("evdaria:PayableAmount")
                                    ' The currencyID comes from the document's Moneda and is the
                                    ' same for every entry, whatever the entry itself holds.
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    ' Math.Round to two places rounds midpoints to the even digit
                                    ' by default, so a Monto of 0.125 becomes 0.12. The "#0.00"
                                    ' format then keeps at least one integer digit and exactly two
                                    ' decimals: 0.12 gives "0.12", 7.5 gives "7.50", and 1234.5678
                                    ' gives "1234.57" with no group separator. The decimal
                                    ' separator follows the current culture.
                                    p_WriteValues(writer, Math.Round(lstrSalida.Item(i).Monto, 2).ToString("#0.00"), "Monto3001", "M")
                                    .WriteEndElement()

                                    .WriteEndElement()
                                End If
                            Next
                        End If
                    End If

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                End If
            End With

        Catch ex As Exception
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

    ''' <summary>
    ''' Writes a separate ext:UBLExtension for each ENFondoGarantia item, each holding one
    ''' evdaria:GuaranteeFund, instead of grouping all items in one extension. A Nothing or empty
    ''' list writes nothing.
    ''' </summary>
    Private Sub p_Genera_FondoGarantia(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_FondoGarantia"

        Try
            With writer
                If Not comprobante.FondoGarantia Is Nothing Then
                    If comprobante.FondoGarantia.Count > 0 Then
                        For Each lFondoGarantia As ENFondoGarantia In comprobante.FondoGarantia
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:GuaranteeFund")

                            ' No per-field check is made. PayableAmount, TotalAmount and Percent
                            ' are written for every item from Monto, TotalPagar and Porcentaje
                            ' exactly as they are, whatever their values. All three calls pass
                            ' "Monto" as the label argument.
                            p_WriteElementString(writer, lFondoGarantia.Monto, "evdaria:PayableAmount", "Monto", "C")
                            p_WriteElementString(writer, lFondoGarantia.TotalPagar, "evdaria:TotalAmount", "Monto", "C")
                            p_WriteElementString(writer, lFondoGarantia.Porcentaje, "evdaria:Percent", "Monto", "C")

                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        Next
                    End If
                End If
            End With

        Catch ex As Exception
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

    ''' <summary>
    ''' Writes the education details inside evdaria:Education within evdaria:AdditionalInformationEducation.
    ''' It writes nothing when Educacion is Nothing or all seven fields are empty.
    ''' </summary>
    Private Sub p_Genera_Educacion(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_Educacion"

        Dim l_booNuloVacio As Boolean = True

        Try

            With writer
                If Not comprobante.Educacion Is Nothing Then

                    ' Or is used rather than OrElse, so all seven tests run even after one passes.
                    ' For example, if only NumeroCuota is "3", the block opens and
                    ' evdaria:Education holds only evdaria:QuotaNumber.
                    If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True _
                        Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True _
                        Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True _
                        Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True _
                        Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True _
                        Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True _
                        Or p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationEducation")

                        ' This extra level sits between the wrapper and the children, which is why
                        ' this method needs four end calls where the others need three.
                        .WriteStartElement("evdaria:Education")

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True Then
                            p_WriteElementString(writer, comprobante.Educacion.CodAlumno.ToString, "evdaria:AlumnCode", "CodAlumno", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True Then
                            p_WriteElementString(writer, comprobante.Educacion.Facultad.ToString, "evdaria:Faculty", "Facultad", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True Then
                            p_WriteElementString(writer, comprobante.Educacion.Sede.ToString, "evdaria:Sede", "Sede", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True Then
                            ' Ciclo and NumeroCuota pass "Descripcion" as the label argument
                            ' instead of their own field names, unlike the other five children
                            ' here.
                            p_WriteElementString(writer, comprobante.Educacion.Ciclo.ToString, "evdaria:Level", "Descripcion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True Then
                            p_WriteElementString(writer, comprobante.Educacion.NumeroCuota.ToString, "evdaria:QuotaNumber", "Descripcion", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True Then
                            p_WriteElementString(writer, comprobante.Educacion.NombreAlumno.ToString, "evdaria:AlumnName", "NombreAlumno", "C")
                        End If

                        If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True Then
                            p_WriteElementString(writer, comprobante.Educacion.CarreraAcademica.ToString, "evdaria:AcademicCareer", "CarreraAcademica", "C")
                        End If

                        ' This first end closes evdaria:Education. The next three close
                        ' AdditionalInformationEducation, ExtensionContent and UBLExtension.
                        .WriteEndElement()

                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If

                End If
            End With

        Catch ex As Exception
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

    ''' <summary>
    ''' Writes the additional amount in words as a single evdaria:Letter. It writes nothing when the
    ''' text is Nothing or empty.
    ''' </summary>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_MontoLetrasAdicional"

        Try
            With writer

                ' The Nothing check comes before the helper call, so a Nothing value never reaches
                ' p_ValidaNuloVacio_Cadena.
                If Not comprobante.MontoLetrasAdicional Is Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalAmountLetters")
                        ' The last argument here is a lowercase "c", while the other calls in this
                        ' class pass an uppercase "C". The helper receives it exactly as given.
                        p_WriteElementString(writer, comprobante.MontoLetrasAdicional, "evdaria:Letter", "MontoLetrasAdicional", "c")
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                    End If
                End If
            End With

        Catch ex As Exception
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

    ''' <summary>
    ''' Writes the issuing system and branch under evdaria:Integration. The wrapper is opened when
    ''' either value is present, and each child is then written only if its own value is present.
    ''' </summary>
    Private Sub p_Genera_IntegracionExtension(ByRef writer As System.Xml.XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_IntegracionExtension"

        Try

            With writer
                ' For example, a SistemaEmision of "ERP" with an empty SucursalEmision writes
                ' evdaria:Integration holding only evdaria:EmissionSystem. Here comprobante is
                ' first used inside the Try, so a Nothing comprobante is reported as a wrapped
                ' exception that names this routine.
                If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) OrElse p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:Integration")
                    If p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) Then p_WriteElementString(writer, comprobante.SistemaEmision, "evdaria:EmissionSystem", "SistemaEmision", "C")
                    If p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision) Then p_WriteElementString(writer, comprobante.SucursalEmision, "evdaria:EmissionBranch", "SucursalEmision", "C")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
            End With

        Catch ex As Exception
            Dim LoExcept = New System.Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
            Throw LoExcept
        End Try

    End Sub

#End Region

End Class

' Writes optional extension blocks into a UBL-style invoice through the XmlTextWriter the caller
' passes in: health-insurance details, an account grid, discount notes, education data, an extra
' amount in words, emission system and branch, and an email authentication code, plus a
' cac:OrderReference for the purchase order number. Each method reads one part of the
' ENComprobante and writes nothing when that part is absent or fails the ModUtil checks. Otherwise
' the extension methods open ext:UBLExtension, ext:ExtensionContent and their own evdaria element,
' write the children through ModUtil helpers, and close what they opened, leaving the writer at
' the depth they found. Most methods first store their own name in the class-level field _strGrupo
' and rethrow any failure as a new exception whose message carries that name.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Libreria.XML.Facturacion.LibreriaSunatFact

Partial Public Class GeneraBXML_2_1

    ''' <summary>
    ''' Writes the health block from comprobante.Salud. Nothing is written when Salud is Nothing or
    ''' when no field passes p_ValidaNuloVacio_Cadena. Otherwise each passing field becomes one
    ''' child, in the fixed order of the code below rather than the order of the guard. For example,
    ''' with only Paciente and Poliza set, the output is UBLExtension, ExtensionContent and
    ''' AdditionalInformationhealth holding evdaria:Patient and then evdaria:Policy. Because writer
    ''' is ByRef, whatever is assigned back to it from w_writer is also what the caller holds
    ''' afterwards.
    ''' </summary>
    Private Sub p_Genera_Salud(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is a class-level field, not a local, so it keeps whichever method name was
        ' stored last; the catch block below reads it to label the error.
        _strGrupo = "p_Genera_Salud"
        Try
            ' Salud is tested for Nothing first because the With block below reads its members
            ' directly.
            If (comprobante.Salud IsNot Nothing) Then
                ' Every field tested in the guard is also written in the body, so whenever the
                ' guard passes, at least one child follows inside AdditionalInformationhealth. A
                ' new field has to be added to both the guard and the body to keep that.
                With comprobante.Salud
                    ' The block is written only when at least one of the fields below passes
                    ' the check.
                    If (ModUtil.p_ValidaNuloVacio_Cadena(.CartaGarantia) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Empresa) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.OAM) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.OrdenAtencion) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Paciente) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Poliza) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Titular) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Vigencia) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Concepto) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Liquidacion) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Habitacion) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Codigo) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.FechaCita) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.CodigoAsegurado) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Aseguradora) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Historia) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Coaseguro) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Medico) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Consultorio) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Usuario) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Transaccion) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.OrdenServicio) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Expediente) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.ModalidadPago) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.VigenciaOa) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.TotalBruto) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.PagoPaciente) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.CopagoVariable) = True OrElse
                        ModUtil.p_ValidaNuloVacio_Cadena(.Cobertura) = True
                        ) Then

                        ' Opens three nested elements: ext:UBLExtension, ext:ExtensionContent and
                        ' evdaria:AdditionalInformationhealth. The three WriteEndElement calls at
                        ' the end close them innermost first, leaving the writer at the depth it
                        ' was given. Any start added or removed here needs a matching end.
                        With writer

                            ' Inicio Nodo Linea
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")

                            '---INICIO NODO INFORMACION ADICIONAL
                            .WriteStartElement("evdaria:AdditionalInformationhealth")

                            ' w_writer is typed Object and is the argument handed to the ModUtil
                            ' write helpers; each use copies writer into it, calls the helper,
                            ' then assigns it back to writer.
                            Dim w_writer As Object

                            ' Empresa, Paciente, Titular and Aseguradora use a different pattern
                            ' from the rest. For these, this method opens and closes the element
                            ' itself and p_WriteCData writes only what goes between, whereas
                            ' p_WriteElementString is handed the element name and writes the whole
                            ' element.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Empresa) = True) Then
                                .WriteStartElement("evdaria:Business")
                                w_writer = writer
                                ModUtil.p_WriteCData(w_writer, comprobante.Salud.Empresa, "Empresa", "C")
                                writer = w_writer
                                ' Closes evdaria:Business; it sits inside the If, so a field that
                                ' fails its check leaves no empty element behind.
                                .WriteEndElement()
                            End If
                            ' Same open, content, close sequence as Business, for the patient
                            ' under evdaria:Patient.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Paciente) = True) Then
                                .WriteStartElement("evdaria:Patient")
                                w_writer = writer
                                ModUtil.p_WriteCData(w_writer, comprobante.Salud.Paciente, "Paciente", "C")
                                writer = w_writer
                                .WriteEndElement()
                            End If

                            ' Titular goes under evdaria:Holder using the same p_WriteCData
                            ' sequence.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Titular) = True) Then
                                .WriteStartElement("evdaria:Holder")
                                w_writer = writer
                                ModUtil.p_WriteCData(w_writer, comprobante.Salud.Titular, "Titular", "C")
                                writer = w_writer
                                .WriteEndElement()
                            End If

                            ' From here most fields use p_WriteElementString, which receives the
                            ' full prefixed element name, here evdaria:Guarantee, as its third
                            ' argument, followed by a label and the code "C".
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.CartaGarantia) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.CartaGarantia, "evdaria:Guarantee", "CartaGarantia", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Poliza) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Poliza, "evdaria:Policy", "Poliza", "C")
                                writer = w_writer
                            End If

                            ' Element names in this method are fixed strings, so renaming an
                            ' entity property does not change the XML; OAM, for instance, always
                            ' goes out as evdaria:Oam.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.OAM) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.OAM, "evdaria:Oam", "OAM", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenAtencion) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.OrdenAtencion, "evdaria:CareOrder", "OrdenAtencion", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Vigencia) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Vigencia, "evdaria:Validity", "Vigencia", "C")
                                writer = w_writer
                            End If

                            ' Aseguradora goes back to the p_WriteCData sequence even though it
                            ' sits among element-string fields, so its element is opened and
                            ' closed here.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Aseguradora) = True) Then
                                .WriteStartElement("evdaria:Insurance")
                                w_writer = writer
                                ModUtil.p_WriteCData(w_writer, comprobante.Salud.Aseguradora, "Aseguradora", "C")
                                writer = w_writer
                                .WriteEndElement()
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Historia) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Historia, "evdaria:ClinicHistory", "Historia", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Coaseguro) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Coaseguro, "evdaria:Coinsurance", "Coaseguro", "C")
                                writer = w_writer
                            End If
                            ' Each remaining field repeats the same guarded step: check the value,
                            ' copy writer into w_writer, write one element, copy back. A field
                            ' that fails its check produces no element at all, because the helper
                            ' is never called for it.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Medico) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Medico, "evdaria:Doctor", "Medico", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Consultorio) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Consultorio, "evdaria:Office", "Consultorio", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Usuario) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Usuario, "evdaria:User", "Usuario", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Transaccion) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Transaccion, "evdaria:Transaction", "Transaccion", "C")
                                writer = w_writer
                            End If
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Liquidacion) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Liquidacion, "evdaria:Liquidation", "Liquidacion", "C")
                                writer = w_writer
                            End If

                            ' Concepto is written as evdaria:Description, and Historia earlier as
                            ' evdaria:ClinicHistory. The XML names do not mirror the property
                            ' names, so match output to input here rather than by name.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Concepto) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Concepto, "evdaria:Description", "Concepto", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Habitacion) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Habitacion, "evdaria:Room", "Habitacion", "C")
                                writer = w_writer
                            End If
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Codigo) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Codigo, "evdaria:Code", "Codigo", "C")
                                writer = w_writer
                            End If
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.OrdenServicio) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.OrdenServicio, "evdaria:ServiceOrder", "OrdenServicio", "C")
                                writer = w_writer
                            End If
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Expediente) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Expediente, "evdaria:FileNumber", "Expediente", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.ModalidadPago) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.ModalidadPago, "evdaria:PaymentMethod", "ModalidadPago", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.VigenciaOa) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.VigenciaOa, "evdaria:PermanenceOrderAttention", "VigenciaOa", "C")
                                writer = w_writer
                            End If
                            ' TotalBruto, PagoPaciente and CopagoVariable are handed over as the
                            ' text the entity holds, with the same "C" code as the other fields;
                            ' this method does no numeric formatting of its own.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.TotalBruto) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.TotalBruto, "evdaria:TotalGrossAmount", "TotalBruto", "C")
                                writer = w_writer
                            End If
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.PagoPaciente) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.PagoPaciente, "evdaria:PatientPaymentAmount", "PagoPaciente", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.CopagoVariable) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.CopagoVariable, "evdaria:VariableCopayment", "CopagoVariable", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.Cobertura) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.Cobertura, "evdaria:Coberage", "Cobertura", "C")
                                writer = w_writer
                            End If

                            ' FechaCita and CodigoAsegurado are tested early in the guard but
                            ' written last; moving a block within this sequence changes the
                            ' element order in the output.
                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.FechaCita) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.FechaCita, "evdaria:AppointmentDate", "FechaCita", "C")
                                writer = w_writer
                            End If

                            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Salud.CodigoAsegurado) = True) Then
                                w_writer = writer
                                ModUtil.p_WriteElementString(w_writer, comprobante.Salud.CodigoAsegurado, "evdaria:SecuredCode", "CodigoAsegurado", "C")
                                writer = w_writer
                            End If

                            ' Closes evdaria:AdditionalInformationhealth; the two calls after it
                            ' close ext:ExtensionContent and then ext:UBLExtension.
                            .WriteEndElement()
                            '---FIN NODO INFORMACION ADICIONAL

                            'FIN Nodo Linea
                            .WriteEndElement()
                            ' Closes ext:UBLExtension, returning the writer to the depth it had on
                            ' entry.
                            .WriteEndElement()

                        End With

                    End If
                End With
            End If
        Catch ex As Exception
            ' Only ex.Message is carried into the new exception, as "|Proc;p_Genera_Salud Motivo;"
            ' followed by that message; the original exception is not attached, so its type and
            ' stack trace are lost.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    '<Ticket N°I20-000113>
    Private Sub p_Genera_OrderReference(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' Unlike the other methods, this one writes cac:OrderReference at the writer's current
        ' position, not inside ext:UBLExtension, so the point where the caller invokes it decides
        ' where the element lands.
        _strGrupo = "p_Genera_OrderReference"
        ' existencia becomes true only when NroOrdenCompra is not Nothing and is not blank after
        ' Trim. For example, a value of three spaces trims away and nothing is written, while "
        ' 4500 " passes.
        Dim existencia = False
        ' The Nothing test must come before Trim, which would throw on Nothing. This check also
        ' runs before the Try, so an error here would not get the _strGrupo prefix.
        If (comprobante.NroOrdenCompra IsNot Nothing) Then
            If (comprobante.NroOrdenCompra.Trim <> "") Then
                existencia = True
            End If
        End If

        Try
            With writer
                If (existencia) Then

                    '---INICIO--nodo default
                    .WriteStartElement("cac:OrderReference")

                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.NroOrdenCompra) = True) Then
                        ' p_WriteElementStringNulo is used here instead of p_WriteElementString.
                        ' The untrimmed NroOrdenCompra is what gets passed, so any surrounding
                        ' spaces reach the helper.
                        ModUtil.p_WriteElementStringNulo(writer, comprobante.NroOrdenCompra, "cbc:ID", "OrdenCompra", "C")
                    End If

                    ' Closes cac:OrderReference; this method opens only one level, so a single end
                    ' call balances it.
                    .WriteEndElement() 'fin de default
                    '---FIN--nodo NroOrdenCompra
                End If

            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    '<Ticket N°I20-000079>
    Private Sub p_Genera_GrillaComercial(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Writes the account grid from ComprobanteGrillaCuenta as one evdaria:Linea per row that
        ' has any content, all inside its own extension block.
        _strGrupo = "p_Genera_GrillaComercial"
        ' condicion starts True and flips to False once at least one row survives the filter; the
        ' block is written only in that case.
        Dim condicion As Boolean = True

        Try
            With writer
                If (comprobante.ComprobanteGrillaCuenta IsNot Nothing) Then
                    ' A Nothing list and an empty list both end without output; the Nothing test
                    ' comes first because reading Count on Nothing would throw.
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then
                        Dim lista As New List(Of ENComprobanteGrillaCuenta)
                        ' The filter uses p_ValidaNuloVacio, while each field below is tested with
                        ' p_ValidaNuloVacio_Cadena. A row is kept when any of Descripcion or
                        ' Valor1 to Valor4 passes, and the rows keep their order. For example, row
                        ' A with only Descripcion, row B with nothing and row C with only Valor2
                        ' give lista = A, C.
                        lista = comprobante.ComprobanteGrillaCuenta.Where(Function(eTexto) ModUtil.p_ValidaNuloVacio(eTexto.Descripcion) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor1) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor2) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor3) OrElse ModUtil.p_ValidaNuloVacio(eTexto.Valor4)).ToList

                        If lista.Count > 0 Then
                            condicion = False
                        End If

                        If Not condicion Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            ' AdditionalInformationGrillaCuenta is the third opened level; the
                            ' three end calls after the loop close it and its two parents.
                            .WriteStartElement("evdaria:AdditionalInformationGrillaCuenta")

                            ' Writes one evdaria:Linea per kept row, in the order of the source
                            ' list.
                            For Each Texto As ENComprobanteGrillaCuenta In lista
                                ' Each kept row gets its own evdaria:Linea. Continuing the
                                ' example, A yields a Linea holding evdaria:Description and C a
                                ' Linea holding evdaria:Value2.
                                .WriteStartElement("evdaria:Linea")

                                If (ModUtil.p_ValidaNuloVacio_Cadena(Texto.Descripcion) = True) Then
                                    ' Fields are written in the fixed order Description, then
                                    ' Value1 to Value4, each converted with ToString; a field that
                                    ' fails its check is left out of the Linea.
                                    ModUtil.p_WriteElementString(writer, Texto.Descripcion.ToString, "evdaria:Description", "Descripcion", "C")
                                End If
                                If (ModUtil.p_ValidaNuloVacio_Cadena(Texto.Valor1) = True) Then
                                    ModUtil.p_WriteElementString(writer, Texto.Valor1.ToString, "evdaria:Value1", "Descripcion", "C")
                                End If
                                If (ModUtil.p_ValidaNuloVacio_Cadena(Texto.Valor2) = True) Then
                                    ModUtil.p_WriteElementString(writer, Texto.Valor2.ToString, "evdaria:Value2", "Descripcion", "C")
                                End If
                                If (ModUtil.p_ValidaNuloVacio_Cadena(Texto.Valor3) = True) Then
                                    ModUtil.p_WriteElementString(writer, Texto.Valor3.ToString, "evdaria:Value3", "Descripcion", "C")
                                End If
                                If (ModUtil.p_ValidaNuloVacio_Cadena(Texto.Valor4) = True) Then
                                    ModUtil.p_WriteElementString(writer, Texto.Valor4.ToString, "evdaria:Value4", "Descripcion", "C")
                                End If

                                ' Closes the current evdaria:Linea before the next row starts, so
                                ' rows sit side by side and never nest.
                                .WriteEndElement()
                            Next

                            ' Closes AdditionalInformationGrillaCuenta, then ExtensionContent,
                            ' then UBLExtension.
                            .WriteEndElement()
                            .WriteEndElement()
                            .WriteEndElement()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            ' Errors are relabelled with this method's name through _strGrupo, in the same format
            ' as the other methods.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    '<Ticket N°I20-000087>
    Private Sub p_Genera_GlosaDescuento(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Writes discount notes from GlosaDescuentos, one evdaria:Note per usable string, under
        ' evdaria:TotalAllowanceNote in its own extension block.
        _strGrupo = "p_Genera_GlosaDescuento"
        Dim condicion As Boolean = True

        Try
            With writer
                If (comprobante.GlosaDescuentos IsNot Nothing) Then
                    ' A Nothing or empty collection writes nothing; Nothing is checked first, so
                    ' Count is never read on it.
                    If comprobante.GlosaDescuentos.Count > 0 Then

                        Dim lista As New List(Of String)
                        ' Only strings passing p_ValidaNuloVacio are kept, in their original
                        ' order. Each one becomes a single evdaria:Note.
                        lista = comprobante.GlosaDescuentos.Where(Function(eTexto) ModUtil.p_ValidaNuloVacio(eTexto)).ToList

                        ' If every entry is filtered out, condicion stays True and no empty
                        ' TotalAllowanceNote is opened. With the entries "Nota A", Nothing and
                        ' "Nota B", and the filter dropping Nothing, two Notes are written in that
                        ' order.
                        If lista.Count > 0 Then
                            condicion = False
                        End If

                        If Not condicion Then
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("evdaria:TotalAllowanceNote")
                            For Each Texto As String In lista
                                ' Each kept string is tested again with p_ValidaNuloVacio_Cadena
                                ' before it is written, so only strings passing both checks become
                                ' Notes.
                                If (ModUtil.p_ValidaNuloVacio_Cadena(Texto) = True) Then
                                    ModUtil.p_WriteElementString(writer, Texto.ToString, "evdaria:Note", "GlosaDescuentos", "C")
                                End If
                            Next
                            ' The three end calls close TotalAllowanceNote, ExtensionContent and
                            ' UBLExtension, matching the three starts above.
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

    Private Sub p_Genera_Educacion(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Writes student data from comprobante.Educacion under evdaria:Education, which sits one
        ' level deeper than the children of the other blocks.
        _strGrupo = "p_Genera_Educacion"
        Dim condicion As Boolean = True

        Try
            With writer
                ' With Educacion Nothing, nothing is written and the guard below is never
                ' evaluated.
                If (comprobante.Educacion IsNot Nothing) Then
                    Dim w_writer As Object

                    ' Or, unlike OrElse, evaluates all seven checks before deciding, and the
                    ' result is still true when any field passes. Each field named in the guard is
                    ' also written below, so a passing guard yields at least one child inside
                    ' evdaria:Education.
                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True _
                        Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True _
                        Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True _
                        Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True _
                        Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True _
                        Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True _
                        Or ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True) Then

                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalInformationEducation")

                        ' evdaria:Education adds a fourth nesting level, so four WriteEndElement
                        ' calls are needed to close this block.
                        .WriteStartElement("evdaria:Education")

                        ' Children follow a fixed order: AlumnCode, Faculty, Sede, Level,
                        ' QuotaNumber, AlumnName, AcademicCareer. With only Facultad and
                        ' NombreAlumno set, Education holds Faculty and then AlumnName.
                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) = True) Then
                            w_writer = writer
                            ' ToString is applied to each value before it reaches the helper,
                            ' after the value has passed the check above.
                            ModUtil.p_WriteElementString(w_writer, comprobante.Educacion.CodAlumno.ToString(), "evdaria:AlumnCode", "CodAlumno", "C")
                            writer = w_writer
                        End If

                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) = True) Then
                            w_writer = writer
                            ModUtil.p_WriteElementString(w_writer, comprobante.Educacion.Facultad.ToString(), "evdaria:Faculty", "Facultad", "C")
                            writer = w_writer
                        End If

                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) = True) Then
                            w_writer = writer
                            ModUtil.p_WriteElementString(w_writer, comprobante.Educacion.Sede.ToString(), "evdaria:Sede", "Sede", "C")
                            writer = w_writer
                        End If
                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) = True) Then
                            w_writer = writer
                            ModUtil.p_WriteElementString(w_writer, comprobante.Educacion.Ciclo.ToString(), "evdaria:Level", "Descripcion", "C")
                            writer = w_writer
                        End If
                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) = True) Then
                            w_writer = writer
                            ModUtil.p_WriteElementString(w_writer, comprobante.Educacion.NumeroCuota.ToString(), "evdaria:QuotaNumber", "Descripcion", "C")
                            writer = w_writer
                        End If
                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) = True) Then
                            w_writer = writer
                            ModUtil.p_WriteElementString(w_writer, comprobante.Educacion.NombreAlumno.ToString(), "evdaria:AlumnName", "NombreAlumno", "C")
                            writer = w_writer
                        End If
                        If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) = True) Then
                            w_writer = writer
                            ModUtil.p_WriteElementString(w_writer, comprobante.Educacion.CarreraAcademica.ToString(), "evdaria:AcademicCareer", "CarreraAcademica", "C")
                            writer = w_writer
                        End If

                        ' Closes evdaria:Education; the next three close
                        ' AdditionalInformationEducation, ExtensionContent and UBLExtension.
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

    '<Ticket N°I20-000142>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Writes the amount in words as a single evdaria:Letter inside its own extension, only
        ' when MontoLetrasAdicional is set and passes the check.
        _strGrupo = "p_Genera_MontoLetrasAdicional"

        Try
            With writer
                ' The Nothing test and the helper check together decide whether anything is
                ' written; when either fails, no extension element is opened.
                If (comprobante.MontoLetrasAdicional IsNot Nothing) Then
                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) = True) Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("evdaria:AdditionalAmountLetters")
                        ModUtil.p_WriteElementString(writer, comprobante.MontoLetrasAdicional, "evdaria:Letter", "MontoLetrasAdicional", "c")
                        ' The three end calls match the three starts above, closing
                        ' AdditionalAmountLetters, ExtensionContent and UBLExtension in that
                        ' order.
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

    ' <Ticket N°I20-000106>
    Private Sub p_Genera_IntegracionExtension(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        ' Writes the emission system and branch under evdaria:Integration inside one extension
        ' block.
        _strGrupo = "p_Genera_IntegracionExtension"

        Try
            With writer
                ' The block opens when either value passes. Each child is then tested on its own,
                ' so with only SucursalEmision set, Integration holds just evdaria:EmissionBranch.
                If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision) OrElse ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision)) Then

                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:Integration")

                    Dim w_writer As Object

                    ' When both values are present, EmissionSystem is written before
                    ' EmissionBranch.
                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SistemaEmision)) Then
                        w_writer = writer
                        ModUtil.p_WriteElementString(w_writer, comprobante.SistemaEmision, "evdaria:EmissionSystem", "SistemaEmision", "C")
                        writer = w_writer
                    End If

                    If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.SucursalEmision)) Then
                        w_writer = writer
                        ModUtil.p_WriteElementString(w_writer, comprobante.SucursalEmision, "evdaria:EmissionBranch", "SucursalEmision", "C")
                        writer = w_writer
                    End If

                    ' Closes Integration, ExtensionContent and UBLExtension, balancing the three
                    ' starts above.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                End If
            End With
        Catch ex As Exception
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    '<Ticket N°I20-000091>
    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal Ruc As String)
        ' Writes an email authentication code prefixed with the Ruc argument. This method has no
        ' Try, so its failures leave without the "|Proc;" label the other methods add.
        _strGrupo = "p_Genera_AutenticacionCorreo"

        ' With AutenticacionCorreo Nothing, the method writes nothing.
        If Not comprobante.AutenticacionCorreo Is Nothing Then
            ' Leaving here, before any start call, keeps a failing Codigo from producing an
            ' extension block with no code inside.
            If (ModUtil.p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) = False) Then
                Exit Sub
            End If


            With writer
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("evdaria:AdditionalEmailAuthentication")
                ' This repeats the check that already passed above. The value joins Ruc and Codigo
                ' with a hyphen, so Ruc "111" and Codigo "A7" give "111-A7", written as
                ' evdaria:Code.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) = True Then ModUtil.p_WriteElementString(writer, Ruc & "-" & comprobante.AutenticacionCorreo.Codigo, "evdaria:Code", "comprobante.AutenticacionCorreo.Codigo", "C")
                ' Closes AdditionalEmailAuthentication, and the next two calls close
                ' ExtensionContent and UBLExtension.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        End If
    End Sub

End Class

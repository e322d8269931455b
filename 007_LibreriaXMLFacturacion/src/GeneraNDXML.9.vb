' Writes optional blocks of an XML document through an XmlTextWriter that callers pass in. Each
' method reads one part of an ENComprobante and writes nothing when that part is absent or empty.
' Otherwise it opens its elements and closes them in reverse order, so the writer ends at the
' depth where it started. Because output lands inside whatever element is open at call time, the
' order in which callers invoke these methods fixes the order of the blocks. Each method first
' stores its own name in the class field _strGrupo so that its Catch can rethrow errors as
' "|Proc;<name> Motivo;<message>"; the new Exception keeps only the message, not the original type
' or stack trace as an InnerException.
#Region "Librerias utilizadas"
Imports System.Xml
Imports System.Xml.Serialization
Imports log4net
Imports System.Security.Cryptography.X509Certificates
#End Region

Partial Public Class GeneraNDXML

    ''' <summary>
    ''' Writes cac:OrderReference, holding the purchase order number as cbc:ID, or nothing at all
    ''' when NroOrdenCompra is Nothing or only whitespace.
    ''' </summary>
    Private Sub p_Genera_OrderReference(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_OrderReference"
        Dim contieneOrderReference As Boolean = False
        ' The Nothing test must come before Trim, which would otherwise throw; a value of "   "
        ' trims to "" and leaves the flag False.
        If comprobante.NroOrdenCompra IsNot Nothing Then
            If comprobante.NroOrdenCompra.Trim() <> "" Then
                contieneOrderReference = True
            End If
        End If

        Try

            With writer
                If contieneOrderReference Then ' inserta solo si contiene datos
                    .WriteStartElement("cac:OrderReference")
                    ' If p_ValidaNuloVacio_Cadena rejects the value, an empty cac:OrderReference
                    ' is still opened and closed, because the flag was already set by the Trim
                    ' test.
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
    ''' Writes one extension holding a sac:Linea for each grid row that carries data, with each
    ''' non-empty field as its own element.
    ''' </summary>
    Private Sub p_Genera_GrillaComercial(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_GrillaComercial"

        Dim sinDatos As Boolean = True

        Try

            With writer
                If comprobante.ComprobanteGrillaCuenta IsNot Nothing Then
                    If comprobante.ComprobanteGrillaCuenta.Count > 0 Then

                        Dim lListaEncontrado = New List(Of ENComprobanteGrillaCuenta)()
                        ' By De Morgan's law, the condition keeps a row when at least one of
                        ' Descripcion, Valor1, Valor2, Valor3 or Valor4 passes p_ValidaNuloVacio.
                        ' For example, a row with only Valor4 set is kept and written as a
                        ' sac:Linea with just cbc:Value4, while a row with all five fields empty
                        ' is dropped.
                        lListaEncontrado = comprobante.ComprobanteGrillaCuenta.Where(Function(eTexto)
                                                                                         Return Not ((Not p_ValidaNuloVacio(eTexto.Descripcion)) AndAlso (Not p_ValidaNuloVacio(eTexto.Valor1)) AndAlso (Not p_ValidaNuloVacio(eTexto.Valor2)) AndAlso (Not p_ValidaNuloVacio(eTexto.Valor3))) OrElse p_ValidaNuloVacio(eTexto.Valor4)
                                                                                     End Function).ToList()

                        ' sinDatos starts True and is cleared only when rows remain, so False here
                        ' means the section is written.
                        If lListaEncontrado.Count > 0 Then sinDatos = False

                        If sinDatos = False Then

                            ' These three opened elements are closed by the three WriteEndElement
                            ' calls after the loop; the innermost one is closed first.
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("cac:AdditionalInformationGrillaCuenta")

                            For Each item In lListaEncontrado

                                .WriteStartElement("sac:Linea")

                                ' Each field is written only if it passes
                                ' p_ValidaNuloVacio_Cadena, which is a different helper from the
                                ' one the filter used, so a kept row writes only the fields that
                                ' pass this second test.
                                If p_ValidaNuloVacio_Cadena(item.Descripcion) Then
                                    p_WriteElementString(writer, item.Descripcion.ToString(), "cbc:Description", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(item.Valor1) Then
                                    p_WriteElementString(writer, item.Valor1.ToString(), "cbc:Value1", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(item.Valor2) Then
                                    p_WriteElementString(writer, item.Valor2.ToString(), "cbc:Value2", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(item.Valor3) Then
                                    p_WriteElementString(writer, item.Valor3.ToString(), "cbc:Value3", "Descripcion", "C")
                                End If

                                If p_ValidaNuloVacio_Cadena(item.Valor4) Then
                                    p_WriteElementString(writer, item.Valor4.ToString(), "cbc:Value4", "Descripcion", "C")
                                End If

                                ' Closes this row's sac:Linea; without this call the next row
                                ' would be nested inside it.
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
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one charge extension when there are header charges (Indicador = 1) or additional
    ''' amounts coded "3001". All "3001" totals are written first, then the allowance/charge
    ''' entries.
    ''' </summary>
    Private Sub p_Genera_Recargo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Recargo"

        Try
            With writer
                Dim lDato As Boolean = False
                Dim listaCargos As New List(Of ENDescuentoCargoCabecera)

                If comprobante.DescuentoCargoCabecera IsNot Nothing Then
                    If comprobante.DescuentoCargoCabecera.Count > 0 Then

                        ' Only header entries with Indicador equal to 1 are taken; an entry with
                        ' Indicador 0, for example, is left out of this block.
                        listaCargos = comprobante.DescuentoCargoCabecera.Where(Function(eTexto)
                                                                                   Return eTexto.Indicador = 1
                                                                               End Function).ToList()

                        If listaCargos.Count > 0 Then lDato = True

                    End If
                End If

                Dim listaOtrosCargos As New List(Of ENComprobanteMontosAdicionalesOtros)

                If comprobante.ComprobanteMontosAdicionalesOtros IsNot Nothing Then
                    If comprobante.ComprobanteMontosAdicionalesOtros.Count > 0 Then
                        ' Only entries whose Codigo equals "3001" are taken. No trimming is done
                        ' before the comparison.
                        listaOtrosCargos = comprobante.ComprobanteMontosAdicionalesOtros.Where(Function(eTexto)
                                                                                                   Return eTexto.Codigo = "3001"
                                                                                               End Function).ToList()

                        If listaOtrosCargos.Count > 0 Then lDato = True


                    End If
                End If


                ' Either list on its own is enough to open the block; when both are empty, nothing
                ' is written.
                If lDato Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalInformationCharge")


                    If listaOtrosCargos IsNot Nothing Then
                        If listaOtrosCargos.Count > 0 Then
                            For IndiceOtrosCargo As Integer = 0 To listaOtrosCargos.Count - 1
                                .WriteStartElement("sac:AdditionalMonetaryTotal")

                                ' The sac:AdditionalMonetaryTotal element is opened for every
                                ' entry, so an entry with a rejected code or a negative Monto
                                ' leaves an empty element. A zero Monto passes and prints as
                                ' "0.00".
                                If p_ValidaNuloVacio_Cadena(listaOtrosCargos(IndiceOtrosCargo).Codigo) And listaOtrosCargos(IndiceOtrosCargo).Monto >= 0 Then
                                    p_WriteElementString(writer, listaOtrosCargos(IndiceOtrosCargo).Codigo, "cbc:ID", "Codigo3001", "C")


                                    .WriteStartElement("cbc:PayableAmount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    ' The amount is rounded to two decimals and then formatted
                                    ' with "#0.00", so 7 becomes "7.00" and 3.1 becomes "3.10".
                                    ' The currencyID is always taken from comprobante.Moneda.
                                    p_WriteValues(writer, Math.Round(listaOtrosCargos(IndiceOtrosCargo).Monto, 2).ToString("#0.00"), "Monto3001", "M")
                                    .WriteEndElement()

                                End If

                                .WriteEndElement()
                            Next
                        End If
                    End If


                    If listaCargos IsNot Nothing Then
                        If listaCargos.Count > 0 Then
                            For indiceCargos As Integer = 0 To listaCargos.Count - 1
                                ' Same pattern as above: cac:AllowanceCharge is always opened and
                                ' closed, but it gets content only when Descripcion passes and
                                ' Monto is at least 0.
                                .WriteStartElement("cac:AllowanceCharge")

                                If p_ValidaNuloVacio_Cadena(listaCargos(indiceCargos).Descripcion) And listaCargos(indiceCargos).Monto >= 0 Then
                                    ' Every entry that reaches this point came through the
                                    ' Indicador = 1 filter, so cbc:ChargeIndicator is written as
                                    ' "true".
                                    If listaCargos(indiceCargos).Indicador = 1 Then
                                        p_WriteElementString(writer, "true", "cbc:ChargeIndicator", "Indicador", "C")
                                    Else
                                        p_WriteElementString(writer, "false", "cbc:ChargeIndicator", "Indicador", "C")
                                    End If

                                    p_WriteElementString(writer, listaCargos(indiceCargos).Descripcion, "cbc:AllowanceChargeReason", "Descripcion", "C")

                                    .WriteStartElement("cbc:Amount")
                                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                                    p_WriteValues(writer, Math.Round(listaCargos(indiceCargos).Monto, 2).ToString("#0.00"), "Monto3001", "M")
                                    .WriteEndElement()

                                End If

                                .WriteEndElement()

                            Next

                        End If
                    End If

                    ' Closes cac:AdditionalInformationCharge, then ext:ExtensionContent, then
                    ' ext:UBLExtension.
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
    ''' Unlike the other blocks, each guarantee fund entry gets its own complete ext:UBLExtension,
    ''' so a list of three entries produces three separate extensions.
    ''' </summary>
    Private Sub p_Genera_FondoGarantia(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_FondoGarantia"

        Try

            With writer
                If comprobante.FondoGarantia IsNot Nothing Then
                    If comprobante.FondoGarantia.Count > 0 Then
                        For Each eFondoGarantia As ENFondoGarantia In comprobante.FondoGarantia
                            .WriteStartElement("ext:UBLExtension")
                            .WriteStartElement("ext:ExtensionContent")
                            .WriteStartElement("sac:GuaranteeFund")

                            ' Monto, TotalPagar and Porcentaje go to p_WriteElementString as they
                            ' are, without the rounding and "#0.00" formatting used for charges.
                            p_WriteElementString(writer, eFondoGarantia.Monto, "cbc:PayableAmount", "Monto", "C")
                            p_WriteElementString(writer, eFondoGarantia.TotalPagar, "cbc:TotalAmount", "Monto", "C")
                            p_WriteElementString(writer, eFondoGarantia.Porcentaje, "cbc:Percent", "Monto", "C")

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
    ''' Writes the education block when at least one of the seven Educacion fields passes
    ''' p_ValidaNuloVacio_Cadena; inside sac:Education, each passing field becomes its own element.
    ''' </summary>
    Private Sub p_Genera_Educacion(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_Educacion"

        Dim ldato As Boolean = True
        Try

            With writer
                If comprobante.Educacion IsNot Nothing Then
                    ' Or (rather than OrElse) evaluates all seven checks. The Nothing test above
                    ' is required because each check reads a property of comprobante.Educacion.
                    If p_ValidaNuloVacio_Cadena(comprobante.Educacion.CodAlumno) Or
                                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.Facultad) Or
                                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.Sede) Or
                                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.Ciclo) Or
                                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.NumeroCuota) Or
                                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.NombreAlumno) Or
                                    p_ValidaNuloVacio_Cadena(comprobante.Educacion.CarreraAcademica) Then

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

                        ' This first close ends sac:Education; the next three close
                        ' sac:AdditionalInformationEducation, ext:ExtensionContent and
                        ' ext:UBLExtension in that order.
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
    ''' Writes MontoLetrasAdicional as cac:Letter inside its own extension, but only when it is not
    ''' Nothing and passes p_ValidaNuloVacio_Cadena.
    ''' </summary>
    Private Sub p_Genera_MontoLetrasAdicional(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_MontoLetrasAdicional"
        Try

            With writer
                If comprobante.MontoLetrasAdicional IsNot Nothing Then
                    If p_ValidaNuloVacio_Cadena(comprobante.MontoLetrasAdicional) Then
                        .WriteStartElement("ext:UBLExtension")
                        .WriteStartElement("ext:ExtensionContent")
                        .WriteStartElement("cac:AdditionalAmountLetters")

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
    ''' Writes one sac:AdditionalProperty for each property coded "1000". There is no
    ''' ext:UBLExtension wrapper, so these elements nest inside whatever element the writer has open
    ''' at call time.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(ByRef writer As XmlTextWriter, ByVal listaComprobantePropiedadesAdicionales As List(Of ENComprobantePropiedadesAdicionales), ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_DatosComprobante_PropiedadesAdicionales"
        Dim lDato As Boolean = False

        Try
            ' The parameter list only decides whether any work is done; the entries themselves are
            ' read from comprobante.ComprobantePropiedadesAdicionales. So an empty parameter list
            ' writes nothing, even if the comprobante holds "1000" entries.
            If listaComprobantePropiedadesAdicionales IsNot Nothing Then
                If listaComprobantePropiedadesAdicionales.Count > 0 Then

                    Dim listaPropiedadesAdicionales As New List(Of ENComprobantePropiedadesAdicionales)
                    listaPropiedadesAdicionales = comprobante.ComprobantePropiedadesAdicionales.Where(Function(eTexto)
                                                                                                          Return eTexto.Codigo = "1000"
                                                                                                      End Function).ToList()


                    If listaPropiedadesAdicionales.Count > 0 Then lDato = True

                    If lDato Then
                        ' Duplicates are not merged: two entries coded "1000" each produce their
                        ' own sac:AdditionalProperty element.
                        For Each beanTexto As ENComprobantePropiedadesAdicionales In listaPropiedadesAdicionales

                            With writer

                                ' An element is written only when both Codigo and Valor pass; the
                                ' values are trimmed on output, so a Valor of "  ABC " is written
                                ' as "ABC".
                                If p_ValidaNuloVacio_Cadena(beanTexto.Codigo) And p_ValidaNuloVacio_Cadena(beanTexto.Valor) Then
                                    .WriteStartElement("sac:AdditionalProperty")

                                    If p_ValidaNuloVacio_Cadena(beanTexto.Codigo) Then
                                        p_WriteElementString(writer, beanTexto.Codigo.Trim(), "cbc:ID", "Codigo", "C")
                                    End If

                                    If p_ValidaNuloVacio_Cadena(beanTexto.Valor) Then
                                        p_WriteElementString(writer, beanTexto.Valor.Trim(), "cbc:Value", "Valor", "C")
                                    End If


                                    .WriteEndElement()

                                End If

                            End With

                        Next

                    End If
                End If
            End If

        Catch ex As Exception
            ' Unlike the other methods, the message here starts with "|Grupo;", and the group name
            ' lacks the "_SUNAT" suffix of the method name.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cac:Integration when either SistemaEmision or SucursalEmision passes the check; each
    ''' field that passes becomes its own element.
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
    ''' Writes cac:Code as the Ruc and the Codigo joined by a hyphen, so Ruc "123" with Codigo "X9"
    ''' gives "123-X9". This method has no Try, so its errors propagate as raised, without the
    ''' |Proc; message format.
    ''' </summary>
    Private Sub p_Genera_AutenticacionCorreo(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal Ruc As String)
        _strGrupo = "p_Genera_AutenticacionCorreo"

        If comprobante.AutenticacionCorreo IsNot Nothing Then
            If (p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo)) Then
                With writer
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("cac:AdditionalEmailAuthentication")

                    If p_ValidaNuloVacio_Cadena(comprobante.AutenticacionCorreo.Codigo) Then
                        p_WriteElementString(writer, (Ruc & "-" & comprobante.AutenticacionCorreo.Codigo), "cac:Code", "comprobante.AutenticacionCorreo.Codigo", "C")
                    End If

                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()

                End With
            End If
        End If
    End Sub

End Class

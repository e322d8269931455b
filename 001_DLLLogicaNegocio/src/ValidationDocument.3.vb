' Checks an electronic billing payload held in a Libreria.XML.Facturacion.General object and
' returns True only when every rule for its document type holds. The issuing company is checked
' first for every type, looked up through oLNEmpresa.ListarEmpresa; when it is found, its
' certificate user and decrypted passwords are written onto ObjGeneral as a side effect. Then the
' rule set for the TipoDocumento passed runs: invoices and boletas, credit and debit notes (both
' only when VersionUbl is "2.0"), boleta summaries, or voiding communications. Each failure is
' recorded through AddError and checking continues, so one call can report many problems; only a
' few structural gaps end the call early.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports Newtonsoft.Json

Partial Public Class ValidationDocument

    ''' <summary>
    ''' ObjGeneral must not be Nothing, since the first step reads its oENEmpresa. It is both read
    ''' and written here. TipoDocumento decides which document rule set runs, and the company rules
    ''' run whatever its value.
    ''' </summary>
    Private Function GenerateMessage(ByVal ObjGeneral As Libreria.XML.Facturacion.General, ByVal TipoDocumento As Libreria.XML.Facturacion.ModGeneral.TipoDocumento, ByVal Activos As DLL_EntidadNegocio.ENMaestrosActivos) As Boolean
        Dim blnAllCheck, blnCheckDenominacion, blnCheckCantidad, blnCheckFechaEmision, blnCheckSerie As Boolean
        Dim blnCheckProveedor, blnCheckTipoDoc, blnCheckNumDoc, blnCheckRazonSocial, blnCheckRuc As Boolean
        Dim blnCheckImporteTotal As Boolean
        Dim blnCheckgravada, blnChecknogravada, blnCheckexonerada, blnCheckgratuita, blnCheckExportacion, blnCheckICBPER As Boolean
        Dim dtbEmisorAutorizado As DataTable

        ' blnAllCheck is the result. It starts True and each failed check sets it False next to an
        ' AddError call, so every problem found is recorded rather than stopping at the first. The
        ' gravada, nogravada and exonerada flags start True and are cleared when the matching tax
        ' code is seen; one still True after a scan means that category was absent.
        blnAllCheck = True
        blnCheckCantidad = True
        blnCheckDenominacion = True
        blnCheckFechaEmision = True
        blnCheckSerie = True
        blnCheckProveedor = True
        blnCheckTipoDoc = True
        blnCheckNumDoc = True
        blnCheckRazonSocial = True
        blnCheckRuc = True
        blnCheckImporteTotal = True
        blnCheckgravada = True
        blnChecknogravada = True
        blnCheckexonerada = True
        blnCheckgratuita = True
        blnCheckICBPER = True
        blnCheckExportacion = True
        Dim strMensaje As String = String.Empty
        With ObjGeneral

            'VALIDO EMPRESA'
            'EL USUARIO DEBE ENVIAR OBLIGATORIAMENTE(LOS SIGUIENTES DATOS):'
            'Razon Social
            'RUC - debe existir registrado

            If IsNothing(ObjGeneral.oENEmpresa) Then
                blnAllCheck = False
                ' Within this method, code "02" is used only here. A missing company skips the
                ' other company checks, but the document checks below still run.
                AddError("02", "Empresa", "ValidationDocument", "No existe informacion de la Empresa")
            Else
                ' A Nothing Ruc gets its own message. An empty string is not Nothing, so it falls
                ' to the IsNumeric test, which rejects it with the format message.
                If IsNothing(ObjGeneral.oENEmpresa.Ruc) Then
                    blnAllCheck = False
                    AddError("05", "Empresa", "ValidationDocument", "No se ha cargado el RUC de la empresa.")
                Else
                    ' IsNumeric accepts any text that converts to a number, so a value with a sign
                    ' or a decimal point passes this test as well as plain digits.
                    If IsNumeric(ObjGeneral.oENEmpresa.Ruc) Then
                        ' ListarEmpresa looks the RUC up and returns a table. Zero rows means the
                        ' issuer is not registered; when there are several rows, only the first is
                        ' read.
                        dtbEmisorAutorizado = oLNEmpresa.ListarEmpresa(ObjGeneral.oENEmpresa.Ruc)
                        If dtbEmisorAutorizado.Rows.Count < 1 Then
                            blnAllCheck = False
                            AddError("05", "Empresa", "ValidationDocument", "La Empresa no se encuentra registrada.")
                        Else
                            ' On a successful lookup, the certificate user and the two passwords,
                            ' run through fstr_Desencriptar, are copied onto ObjGeneral. A DBNull
                            ' column gives an empty string from ToString before decryption.
                            ObjGeneral.UsuarioCertificado = dtbEmisorAutorizado.Rows(0)("UsuarioCertificado").ToString
                            ObjGeneral.ContrasenaCertificado = fstr_Desencriptar(dtbEmisorAutorizado.Rows(0)("ContrasenaCertificado").ToString())
                            ObjGeneral.ContrasenaRepositorio = fstr_Desencriptar(dtbEmisorAutorizado.Rows(0)("ContrasenaRepositorio").ToString())

                            ' The company Razón Social is checked only once the company has been
                            ' found. The condition is true when RazonSocial is Nothing or empty,
                            ' because VB string comparison treats Nothing as equal to
                            ' String.Empty; a value made only of spaces passes.
                            If (ObjGeneral.oENEmpresa.RazonSocial <> String.Empty AndAlso Not ObjGeneral.oENEmpresa.RazonSocial Is Nothing) = False OrElse ObjGeneral.oENEmpresa.RazonSocial = "" Then
                                blnAllCheck = False
                                AddError("05", "Empresa", "ValidationDocument", "No se ha enviado la Razón Social de la Empresa")
                            End If
                        End If
                    Else
                        blnAllCheck = False
                        AddError("05", "Empresa", "ValidationDocument", "El Ruc de la Empresa no cumple con el Formato (Numérico).")
                    End If
                End If
            End If
            '------------------------------------------------------------------------------------------------------------------------------------------------------------

            'AQUI VALIDO EL COMPROBANTE'
            'VALIDO QUE TODOS LOS DATOS SE HAYAN ENVIADO
            If Not ObjGeneral.oENComprobante Is Nothing AndAlso Not ObjGeneral.oENComprobante.VersionUbl Is Nothing AndAlso ObjGeneral.oENComprobante.VersionUbl = "2.0" Then

                ' Invoice, boleta and note checks all sit inside a block that runs only when
                ' oENComprobante exists and its VersionUbl is exactly "2.0". For a missing
                ' comprobante or any other version, nothing in that block runs and no error is
                ' added, so the result then rests on the company checks alone.
                If TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.Invoice Or TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.Boleta Then

                    If IsNothing(ObjGeneral.oENComprobante) Then
                        blnAllCheck = False
                        AddError("01", "Comprobante", "ValidationDocument", "No se han enviado datos del Comprobante")
                    Else

                        ' FechaEmision is compared with Nothing, which means the default value of
                        ' its type, so an unset value counts as missing.
                        If ObjGeneral.oENComprobante.FechaEmision = Nothing Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Fecha de Emisión del Comprobante")
                        End If

                        ' Each customer and header string below counts as missing when it is
                        ' Nothing or empty; OrElse stops before the comparison when it is Nothing.
                        ' Whitespace-only values pass.
                        If IsNothing(ObjGeneral.oENComprobante.RazonSocial) OrElse ObjGeneral.oENComprobante.RazonSocial = "" Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Razón Social del Cliente")
                        End If

                        If IsNothing(ObjGeneral.oENComprobante.TipoComprobante) OrElse ObjGeneral.oENComprobante.TipoComprobante = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Tipo del Comprobante")
                        End If

                        If IsNothing(ObjGeneral.oENComprobante.Serie) OrElse ObjGeneral.oENComprobante.Serie = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Serie del Comprobante")
                        End If

                        If IsNothing(ObjGeneral.oENComprobante.Numero) OrElse ObjGeneral.oENComprobante.Numero = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Número del Comprobante")
                        End If

                        If IsNothing(ObjGeneral.oENComprobante.TipoDocumentoIdentidad) OrElse ObjGeneral.oENComprobante.TipoDocumentoIdentidad = "" Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Tipo de Documento de Identidad del Cliente")
                        End If

                        If IsNothing(ObjGeneral.oENComprobante.Ruc) OrElse ObjGeneral.oENComprobante.Ruc = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Ruc del Cliente")
                        End If

                        ' Moneda is tested through ToString, so any value that is not Nothing and
                        ' has non-empty text passes.
                        If IsNothing(ObjGeneral.oENComprobante.Moneda) OrElse ObjGeneral.oENComprobante.Moneda.ToString = "" Then

                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Moneda del Comprobante")
                        End If

                        '*----------------------------*
                        '*COMPROBANTES DE MONTOS ADICIONALES*
                        '*---------------------------------*
                        If IsNothing(ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios) Then
                            ' The obligatory additional amounts list drives the three-category
                            ' check at the end of this branch. A Nothing list stops here with one
                            ' error, while a list that is present always goes on to that check.
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se enviaron datos en los montos adicionales obligatorios")
                        Else
                            If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios.Count <= 0 Then
                                blnAllCheck = False
                                ' An empty list gets this error and then, since no code was seen,
                                ' also the gravadas error from the category check below: two
                                ' errors in all.
                                AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado Total valor de venta neto del Comprobante")
                            Else
                                ' Each entry needs a code and an amount. Codes 1001, 1002 and 1003
                                ' clear the gravada, no gravada and exonerada flags; any other
                                ' code is accepted without effect. Example: entries with codes
                                ' 1001 and 1003 leave only blnChecknogravada True.
                                For x = 0 To ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios.Count - 1
                                    ' Comparing with vbNullString is true for both Nothing and an
                                    ' empty string, so the Else branch never calls ToString on a
                                    ' Nothing code.
                                    If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios(x).Codigo = vbNullString Then
                                        blnAllCheck = False
                                        AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado El Codigo del valor de venta neto del Comprobante")
                                    Else
                                        If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios(x).Codigo.ToString.Equals("1001") Then
                                            blnCheckgravada = False
                                        ElseIf ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios(x).Codigo.ToString.Equals("1002") Then
                                            blnChecknogravada = False
                                        ElseIf ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios(x).Codigo.ToString.Equals("1003") Then
                                            blnCheckexonerada = False
                                        End If
                                    End If
                                    ' Monto is tested through its text form; empty text counts as
                                    ' not sent.
                                    If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesObligatorios(x).Monto.ToString = String.Empty Then
                                        blnAllCheck = False
                                        AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado El Monto del valor de venta neto del Comprobante")
                                    End If
                                Next
                                ' The other amounts and perception lists are optional, and Nothing
                                ' skips them. When present, every entry must have a code and an
                                ' amount, and the errors reuse the messages of the obligatory
                                ' list. Their codes never clear a category flag.
                                If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesOtros IsNot Nothing Then
                                    For x = 0 To ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesOtros.Count - 1
                                        If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesOtros(x).Codigo = vbNullString Then
                                            blnAllCheck = False
                                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado El Codigo del valor de venta neto del Comprobante")
                                        End If
                                        If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesOtros(x).Monto.ToString = String.Empty Then
                                            blnAllCheck = False
                                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado El Monto del valor de venta neto del Comprobante")

                                        End If
                                    Next

                                End If

                                If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesPercepcion IsNot Nothing Then
                                    For x = 0 To ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesPercepcion.Count - 1
                                        If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesPercepcion(x).Codigo = vbNullString Then
                                            blnAllCheck = False
                                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado El Codigo del valor de venta neto del Comprobante")
                                        End If
                                        ' Perception entries are checked on MontoPercepcion rather
                                        ' than Monto.
                                        If ObjGeneral.oENComprobante.ComprobanteMontosAdicionalesPercepcion(x).MontoPercepcion.ToString = String.Empty Then
                                            blnAllCheck = False
                                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado El Monto del valor de venta neto del Comprobante")

                                        End If
                                    Next

                                End If
                            End If
                            ' Because of the ElseIf chain, only the first category still missing
                            ' is reported, in the order gravadas, no gravadas, exoneradas.
                            ' Continuing the example with codes 1001 and 1003, this adds the no
                            ' gravadas error only. A list lacking all three reports gravadas
                            ' alone, and once 1001 is added the next call would report no
                            ' gravadas.
                            If blnCheckgravada Then
                                blnAllCheck = False
                                AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado Total valor de venta neto - operaciones gravadas")
                            ElseIf blnChecknogravada Then
                                blnAllCheck = False
                                AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado Total valor de venta neto - operaciones no gravadas")
                            ElseIf blnCheckexonerada Then
                                blnAllCheck = False
                                AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado Total valor de venta neto - operaciones exoneradas")
                            End If
                        End If


                        ' The detail list must be present and non-empty. Entries that are Nothing
                        ' are skipped without an error, so a list holding only Nothing entries
                        ' passes.
                        If IsNothing(ObjGeneral.oENComprobante.ComprobanteDetalle) Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado elementos del Detalle del Comprobante")
                        Else
                            If ObjGeneral.oENComprobante.ComprobanteDetalle.Count <= 0 Then
                                blnAllCheck = False
                                AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado elementos del Detalle del Comprobante")
                            Else
                                Dim intNumItems As Integer = 0
                                Dim strVariable As String = Nothing
                                For Cont = 0 To ObjGeneral.oENComprobante.ComprobanteDetalle.Count - 1
                                    If Not IsNothing(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont)) Then
                                        ' IIf evaluates both branches and returns Object. A zero
                                        ' Item maps to "", any other number to its text, and the
                                        ' Trim length test then flags the empty case. Example:
                                        ' Item 0 gives "", length 0, so an error; Item 3 gives
                                        ' "3", so no error. The numeric fields below follow the
                                        ' same pattern, so zero counts as not sent.
                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Item = 0, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Item)
                                        If strVariable.Trim.Length = 0 Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Item del Detalle del Comprobante")
                                        End If

                                        ' For string fields, the vbNullString comparison maps
                                        ' Nothing to "" before Trim, so Trim never runs on
                                        ' Nothing, and whitespace-only text is also reported as
                                        ' missing.
                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).UnidadComercial = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).UnidadComercial)
                                        If strVariable.Trim.Length = 0 Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado la Unidad de Medida del Detalle del Comprobante")
                                        End If

                                        ' A Cantidad of zero is treated as not sent; a negative
                                        ' quantity passes this test.
                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Cantidad = 0, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Cantidad)
                                        If strVariable.Trim.Length = 0 Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado la Cantidad del Detalle del Comprobante")
                                        End If

                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Descripcion = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Descripcion)
                                        If strVariable.Trim.Length = 0 Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado la Descripción del Detalle del Comprobante")
                                        End If

                                        ' ValorVentaUnitario is required only on lines whose
                                        ' Determinante is 1; other lines may leave it at zero. The
                                        ' price including IGV and the price type code below are
                                        ' required on every line.
                                        If ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Determinante = 1 Then

                                            strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).ValorVentaUnitario = 0, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).ValorVentaUnitario)
                                            If strVariable.Trim.Length = 0 Then
                                                blnAllCheck = False
                                                AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Valor de Venta Unitario del Detalle del Comprobante")
                                            End If

                                        End If

                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).ValorVentaUnitarioIncIgv = 0, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).ValorVentaUnitarioIncIgv)
                                        If strVariable.Trim.Length = 0 Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Valor de Venta Unitario Inc IGV del Detalle del Comprobante")
                                        End If

                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).CodigoTipoPrecio = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).CodigoTipoPrecio)
                                        If strVariable.Trim.Length = 0 Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Código de Tipo de Precio del Detalle del Comprobante")
                                        End If

                                        If ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Determinante > 1 Then
                                            intNumItems += 1
                                        End If

                                    End If
                                Next

                            End If
                        End If
                    End If

                End If

                ' Credit and debit notes share this branch. They differ only in whether the Serie
                ' of the referenced document is required and in the per-line amounts, both decided
                ' by TipoDocumento below.
                If TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.NotaCredito Or TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.NotaDebito Then

                    If IsNothing(ObjGeneral.oENComprobante) Then
                        blnAllCheck = False
                        AddError("01", "Comprobante", "ValidationDocument", "No se han enviado datos del Comprobante")
                    Else

                        ' The emission date is turned into text through IIf, with its default
                        ' value mapped to "". The test that follows treats "" as equal to Nothing
                        ' under VB string comparison.
                        Dim strVariable As String = IIf(ObjGeneral.oENComprobante.FechaEmision = Nothing, "", ObjGeneral.oENComprobante.FechaEmision)

                        'EL USUARIO DEBE ENVIAR OBLIGATORIAMENTE(LOS SIGUIENTES DATOS):'
                        'Fecha de Emisión
                        'Serie
                        'Número
                        'Ruc
                        'Razón Social
                        'Moneda

                        If strVariable = Nothing Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Fecha de Emisión del Comprobante")
                        End If

                        ' Each header string here counts as missing when it is Nothing or empty;
                        ' whitespace passes.
                        If ObjGeneral.oENComprobante.Serie = vbNullString OrElse ObjGeneral.oENComprobante.Serie = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Serie del Comprobante")
                        End If

                        If ObjGeneral.oENComprobante.Numero = vbNullString OrElse ObjGeneral.oENComprobante.Numero = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Número del Comprobante")
                        End If

                        If ObjGeneral.oENComprobante.TipoComprobante = vbNullString OrElse ObjGeneral.oENComprobante.TipoComprobante = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Tipo del Comprobante")
                        End If

                        If ObjGeneral.oENComprobante.Ruc = vbNullString OrElse ObjGeneral.oENComprobante.Ruc = "" Then
                            blnCheckSerie = False
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Ruc del Cliente")
                        End If

                        If ObjGeneral.oENComprobante.TipoDocumentoIdentidad = vbNullString OrElse ObjGeneral.oENComprobante.TipoDocumentoIdentidad = "" Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado el Tipo de Documento de Identidad del Cliente")
                        End If


                        If ObjGeneral.oENComprobante.RazonSocial = vbNullString OrElse ObjGeneral.oENComprobante.RazonSocial = "" Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Razón Social del Cliente")
                        End If

                        If ObjGeneral.oENComprobante.Moneda = vbNullString OrElse ObjGeneral.oENComprobante.Moneda = "" Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado la Moneda del Comprobante")
                        End If

                        If ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef Is Nothing Then
                        Else
                            ' A Nothing reference list skips the per-reference checks, and whether
                            ' that is allowed is decided by the motive check further down. An
                            ' empty list also skips them here, but since it is not Nothing it
                            ' later falls to the branch that requires motives.
                            If ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef.Count > 0 Then

                                For x = 0 To ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef.Count - 1
                                    If IsNothing(ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef(x)) Then
                                        ' A Nothing entry ends the method at once through Exit
                                        ' Function, which returns the Boolean default False. The
                                        ' remaining references, motives, details and later checks
                                        ' are not run, and only this one error is added.
                                        AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se lleno los arreglos de la referencia")
                                        Exit Function
                                    End If
                                    If Not TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.NotaDebito Then
                                        ' Only the first motivo is read. When the motivo list is
                                        ' Nothing or empty the Serie of the modified document is
                                        ' required. When that first code is "03" the Serie
                                        ' of the modified document is not required. Debit notes
                                        ' skip this check and need only the Numero below.
                                        If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos Is Nothing OrElse ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos.Count <= 0 OrElse Not ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos.ElementAt(0).CodigoMotivoEmision = "03" Then
                                            strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef(x).Serie = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef(x).Serie)
                                            If strVariable = vbNullString Then
                                                blnAllCheck = False
                                                AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado la Serie de Documento que se Modifica")
                                            End If
                                        End If
                                    End If

                                    ' Both note types need the Numero of every referenced
                                    ' document. Example: with two references where the second has
                                    ' Numero "", one error is added, for the second reference.
                                    strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef(x).Numero = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef(x).Numero)
                                    If strVariable = vbNullString Then
                                        blnAllCheck = False
                                        AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Número de Documento que se Modifica")
                                    End If

                                Next

                            End If
                        End If

                        ' Without a reference list, a note passes only if some motive has code
                        ' "03". Example: motives with codes "01" and "03" pass, while a single
                        ' "01" motive or a Nothing motive list gives the missing documents error.
                        ' An empty motive list that is not Nothing runs no loop, leaves OK False
                        ' and gets the same error.
                        If ObjGeneral.oENComprobante.ComprobanteNotaCreditoDocRef Is Nothing Then
                            Dim OK As Boolean = False
                            If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos IsNot Nothing Then
                                For q As Integer = 0 To ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos.Count - 1
                                    If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).CodigoMotivoEmision = "03" Then
                                        OK = True
                                        Exit For
                                    End If
                                Next
                                If OK = False Then
                                    blnAllCheck = False
                                    AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado información de los Documentos que se modifican")
                                End If

                            Else
                                blnAllCheck = False
                                AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado información de los Documentos que se modifican")
                            End If
                        Else

                            ' On this branch a Nothing or empty ComprobanteMotivosDocumentos
                            ' is reported as missing.
                            If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos Is Nothing OrElse ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos.Count <= 0 Then

                                blnAllCheck = False
                                AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado información de los Documentos que se modifican")
                            Else
                                ' Motives with code "03" are exempt from every check in this loop.
                                ' Every other motive needs NumeroDocRef, SerieDocRef, its own code
                                ' and at least one sustento with text.
                                For q As Integer = 0 To ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos.Count - 1
                                    If Not ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).CodigoMotivoEmision = "03" Then
                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).NumeroDocRef = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).NumeroDocRef)
                                        If strVariable = vbNullString Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteMotivosDocumentos", "ValidationDocument", "No se ha enviado el Numero de Documento de Referencia del Comprobante")
                                        End If

                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).SerieDocRef = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).SerieDocRef)
                                        If strVariable = vbNullString Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteMotivosDocumentos", "ValidationDocument", "No se ha enviado la Serie de Documento de Referencia del Comprobante")
                                        End If

                                        ' The code is checked even though the entry was picked by
                                        ' its code: a Nothing or empty code is not "03", so it
                                        ' reaches this test and is reported as missing.
                                        strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).CodigoMotivoEmision = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).CodigoMotivoEmision)
                                        If strVariable = vbNullString Then
                                            blnAllCheck = False
                                            AddError("05", "ComprobanteMotivosDocumentos", "ValidationDocument", "No se ha enviado el Código del Motivo de Emisión del Comprobante")
                                        End If

                                        ' A Nothing Sustentos list gets its own message; in the
                                        ' Else branch the list is known to exist.
                                        If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).Sustentos Is Nothing Then
                                            blnAllCheck = False
                                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado información de sustentos en ComprobanteMotivosDocumentos")
                                        Else

                                            If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).Sustentos Is Nothing Then
                                                blnAllCheck = False
                                                AddError("05", "Sustentos", "ValidationDocument", "No se ha especificado la descripción del Sustento del Motivo de Emisión del Comprobante")
                                            End If
                                            If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).Sustentos IsNot Nothing Then


                                                ' An empty Sustentos list is reported here, and the
                                                ' loop below then runs zero times.
                                                If ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).Sustentos.Count = 0 Then
                                                    blnAllCheck = False
                                                    AddError("05", "Sustentos", "ValidationDocument", "No se ha especificado la descripción del Sustento del Motivo de Emisión del Comprobante")
                                                End If
                                            End If

                                            ' Each sustento needs non-empty text. Nothing and ""
                                            ' are both reported; whitespace passes.
                                            For w As Integer = 0 To ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).Sustentos.Count - 1
                                                strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).Sustentos(w).Sustento = vbNullString, "", ObjGeneral.oENComprobante.ComprobanteMotivosDocumentos(q).Sustentos(w).Sustento)
                                                If strVariable = vbNullString Then
                                                    blnAllCheck = False
                                                    AddError("05", "Sustentos", "ValidationDocument", "No se ha especificado la descripción del Sustento del Motivo de Emisión del Comprobante")
                                                End If
                                            Next

                                        End If
                                    End If
                                Next

                            End If

                        End If

                        ' A Nothing ComprobanteDetalle is reported as missing, but unlike the
                        ' invoice branch its entries are not tested for Nothing, so they must be
                        ' non-null. Every line needs
                        ' a non-zero Item. Debit notes also need a non-zero ValorVentaUnitario and
                        ' Total, while credit notes need nothing else per line.
                        If ObjGeneral.oENComprobante.ComprobanteDetalle Is Nothing OrElse ObjGeneral.oENComprobante.ComprobanteDetalle.Count <= 0 Then
                            blnAllCheck = False
                            AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado elementos del Detalle del Comprobante")
                        Else
                            For Cont = 0 To ObjGeneral.oENComprobante.ComprobanteDetalle.Count - 1
                                ' A zero Item maps to "", which compares equal to vbNullString, so
                                ' zero is reported as missing.
                                strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Item = 0, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Item)
                                If strVariable = vbNullString Then
                                    blnAllCheck = False
                                    AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Item del Detalle del Comprobante")
                                End If


                                If TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.NotaDebito Then
                                    strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).ValorVentaUnitario = 0, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).ValorVentaUnitario)
                                    If strVariable = vbNullString Then
                                        blnAllCheck = False
                                        AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Valor de Venta Unitario del Detalle del Comprobante")
                                    End If

                                    ' A Total of zero counts as not sent, the same as a zero unit
                                    ' value.
                                    strVariable = IIf(ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Total = 0, "", ObjGeneral.oENComprobante.ComprobanteDetalle(Cont).Total)
                                    If strVariable = vbNullString Then
                                        blnAllCheck = False
                                        AddError("05", "ComprobanteDetalle", "ValidationDocument", "No se ha enviado el Valor de Venta por Item del Detalle del Comprobante")
                                    End If
                                End If


                            Next
                        End If
                    End If

                End If

            End If

            If TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.ResumenBoletas Then

                ' The summary and voiding branches sit outside the UBL version block, so they
                ' apply whatever oENComprobante holds. A Nothing summary header returns False at
                ' once and skips everything after it; company errors already added stay recorded.
                If IsNothing(ObjGeneral.oENConsolidadoBoletas) Then
                    blnAllCheck = False
                    AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha enviado datos de Resumen de Comprobantes")
                    Return blnAllCheck
                End If

                ' CodigoGenerado and FechaEmision count as missing when they are Nothing or empty.
                If ObjGeneral.oENConsolidadoBoletas.CodigoGenerado = vbNullString Then
                    blnAllCheck = False
                    AddError("01", "NumeradosNoEmitidosDetalle", "ValidationDocument", "No se ha enviado el Codigo de Resumen de Comprobantes")
                End If

                If ObjGeneral.oENConsolidadoBoletas.FechaEmision = vbNullString Then
                    blnAllCheck = False
                    AddError("01", "NumeradosNoEmitidosDetalle", "ValidationDocument", "No se ha enviado la fecha de emisión de Resumen de Comprobantes")
                End If

                ' ConsolidadoBoletasDetalle must not be Nothing here, because its Count is read
                ' directly. An empty list gets one error, and the loop below does not run.
                If ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle.Count <= 0 Then
                    blnAllCheck = False
                    AddError("01", "NumeradosNoEmitidosDetalle", "ValidationDocument", "No de han enviado datos de Items de Resumen de Comprobantes")
                End If

                For i As Integer = 0 To ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle.Count - 1

                    ' The flags are reset for each summary line, so, unlike the invoice branch,
                    ' every line on its own must carry tax codes 1001, 1002 and 1003. Example:
                    ' line one with all three and line two with only 1001 gives one no gravadas
                    ' error, for line two.
                    blnCheckgravada = True
                    blnChecknogravada = True
                    blnCheckexonerada = True

                    ' These fields are checked with IsNothing only, so an empty string passes, and
                    ' a field of a value type never fails this test.
                    If IsNothing(ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).CodigoTipoDocumento) Then
                        blnAllCheck = False
                        AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el codigo de tipo de documento del detalle del resumen de comprobantes")
                    End If


                    If IsNothing(ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).Serie) Then
                        blnAllCheck = False
                        AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado la serie del detalle del resumen de comprobantes")
                    End If

                    If IsNothing(ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).NumeroInicial) Then
                        blnAllCheck = False
                        AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el número correlativo Inicial del detalle del resumen de comprobantes")
                    End If

                    If IsNothing(ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).NumeroFinal) Then
                        blnAllCheck = False
                        AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el número correlativo Final del detalle del resumen de comprobantes")
                    End If

                    If IsNothing(ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).Importe) Then
                        blnAllCheck = False
                        AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el importe del detalle del resumen de comprobantes")
                    End If

                    ' Each line's impuestos list must exist, because its Count is read directly.
                    ' CodigoTributo is matched with String.Equals, an exact, case-sensitive
                    ' comparison.
                    For x = 0 To ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).ConsolidadoBoletasDetalleImpuestos.Count - 1
                        If ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).ConsolidadoBoletasDetalleImpuestos(x).CodigoTributo = vbNullString Then
                            blnAllCheck = False
                            AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado El Codigo del valor de venta neto del detalle del Resumen de Comprobantes")
                        Else
                            If ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).ConsolidadoBoletasDetalleImpuestos(x).CodigoTributo.Equals("1001") Then
                                blnCheckgravada = False
                            ElseIf ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).ConsolidadoBoletasDetalleImpuestos(x).CodigoTributo.Equals("1002") Then
                                blnChecknogravada = False
                            ElseIf ObjGeneral.oENConsolidadoBoletas.ConsolidadoBoletasDetalle(i).ConsolidadoBoletasDetalleImpuestos(x).CodigoTributo.Equals("1003") Then
                                blnCheckexonerada = False
                            End If
                        End If
                    Next

                    ' The same ElseIf order as for invoices applies, so only the first missing
                    ' category on each line is reported.
                    If blnCheckgravada Then
                        blnAllCheck = False
                        AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado Total valor de venta neto - operaciones gravadas")
                    ElseIf blnChecknogravada Then
                        blnAllCheck = False
                        AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado Total valor de venta neto - operaciones no gravadas")
                    ElseIf blnCheckexonerada Then
                        blnAllCheck = False
                        AddError("05", "Comprobante", "ValidationDocument", "No se ha enviado Total valor de venta neto - operaciones exoneradas")
                    End If

                Next

            End If


            If TipoDocumento = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.ComunicacionBaja Then

                'VALIDO QUE TODOS LOS DATOS SE HAYAN ENVIADO
                '-----------------------------------------------------------------------------------------

                'EL USUARIO DEBE ENVIAR OBLIGATORIAMENTE(LOS SIGUIENTES DATOS de la Comunicacion de Baja>Detalle):'
                'Serie de Comprobante
                'Correlativo del Comprobante
                'Motivo de Baja

                If IsNothing(ObjGeneral.oENNumeradosNoEmitidosCab) Then
                    ' A Nothing voiding header returns False immediately; nothing after it is
                    ' checked.
                    blnAllCheck = False
                    AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha enviado datos de Numerados No Emitidos")
                    Return blnAllCheck
                End If

                ' Codigo is checked with IsNothing only, so an empty code passes.
                If IsNothing(ObjGeneral.oENNumeradosNoEmitidosCab.Codigo) Then
                    blnAllCheck = False
                    AddError("01", "NumeradosNoEmitidosDetalle", "ValidationDocument", "No se ha enviado el Codigo de Numerados No Emitidos")
                End If

                ' NumeradosNoEmitidos must exist, because Count is read directly, and an empty
                ' list gets one error. Otherwise each entry needs Item, document type, serie,
                ' number and motive, each tested only against Nothing.
                If ObjGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count <= 0 Then
                    blnAllCheck = False
                    AddError("01", "NumeradosNoEmitidosDetalle", "ValidationDocument", "No de han enviado datos de Items de Numerados No Emitidos")
                Else
                    For i As Integer = 0 To ObjGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count - 1
                        If IsNothing(ObjGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).Item) Then
                            blnAllCheck = False
                            AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el Número de Item del detalle de Numerados no Emitidos")
                        End If

                        If IsNothing(ObjGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).CodigoTipoDocumento) Then
                            blnAllCheck = False
                            AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el Codigo Tipo Documento del detalle de Numerados no Emitidos")
                        End If
                        If IsNothing(ObjGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).SerieDocumento) Then
                            blnAllCheck = False
                            AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado la Serie del detalle de Numerados no Emitidos")
                        End If
                        If IsNothing(ObjGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).NumeroDocumento) Then
                            blnAllCheck = False
                            AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el Número del detalle de Numerados no Emitidos")
                        End If
                        If IsNothing(ObjGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).MotivoBaja) Then
                            blnAllCheck = False
                            AddError("05", "NumeradosNoEmitidos", "ValidationDocument", "No se ha especificado el Motivo de baja del detalle de Numerados no Emitidos")
                        End If

                    Next
                End If
            End If

        End With

        ' The result is True only if no check set blnAllCheck to False; the early returns and the
        ' Exit Function path give False.
        Return blnAllCheck

    End Function


End Class

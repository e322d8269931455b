' Turns invoice-registration data into readable text for troubleshooting. One method emails the
' fields of a grant request, another writes a summary with its detail lines and taxes to a .txt
' file, and another formats a web-service response as one line. FnMapeoSoap saves a raw SOAP
' message as a .log file, builds its name from whichever input object is filled, and passes that
' name through RutaEnCarpeta so the write stays inside the Proceso folder. Unset fields are
' printed as vNothing rather than skipped, so every dump keeps the same shape. A last method
' checks a series' first character against whether contingency documents are allowed.
Imports DLL_AccesoDatos
Imports DLL_LogicaNegocio
Imports DLL_EntidadNegocio
Imports System.IO

Partial Public Class LPMensajes

    ''' <summary>
    ''' Emails a dump of a grant request. It returns False without sending when either mail-setup
    ''' step fails. Otherwise it returns whatever EnvioCorreo returns, even when building the body
    ''' threw, because the Catch only appends the error text and falls through to the send.
    ''' </summary>
    Public Function MailRegistrarOtorgados(ByVal oENPeticionOtorgamiento As ENPeticionOtorgamiento) As Boolean
        Dim oConfig As New cConfig
        Dim Asunto As String = ""
        Dim Cuerpo As String = ""

        Try
            Dim nombreMetodo As String = "MailRegistrarOtorgados"
            Dim Correos As String
            ' A failed PrepararCorreo stops the method before any subject or body is built, so no
            ' mail goes out.
            If Not PrepararCorreo(oConfig, enuCorreosMaestro.MailRegistroOtorgados) Then
                Return False
            End If
            ' In Visual Basic, comparing a String to Nothing with = is true for both Nothing and
            ' an empty string, so either case leaves the subject suffix empty.
            If oENPeticionOtorgamiento.RucEmpresa = Nothing Then
                Asunto = ""
            Else
                If oENPeticionOtorgamiento.RucEmpresa.Length > 0 Then
                    Asunto = oENPeticionOtorgamiento.RucEmpresa.ToString
                Else
                    Asunto = ""
                End If
            End If
            ' The Ruc, or empty text, is handed to PrepareCorreosAdicionales along with the method
            ' name. Its failure also ends the method with False before the subject is finalized.
            Correos = Asunto
            If Not PrepareCorreosAdicionales(oConfig, nombreMetodo, Correos) Then
                Return False
            End If
            ' Example: Ruc R gives the subject Datos Mapeados - RegistrarOtorgados(R); with no Ruc
            ' the subject ends in ().
            Asunto = "Datos Mapeados - RegistrarOtorgados(" & Asunto & ")"

            Cuerpo = "ENRegistroOtorgar"
            If oENPeticionOtorgamiento.RucEmpresa = Nothing Then
                ' Unset values are written as vNothing instead of being left out, so every field
                ' always appears in the dump.
                Cuerpo += EspacioBlanco + ".Ruc:" + vNothing + vbCrLf
            Else
                Cuerpo += EspacioBlanco + ".Ruc:" + oENPeticionOtorgamiento.RucEmpresa.ToString + "<br>" + vbCrLf
            End If

            If Not oENPeticionOtorgamiento.ENComprobanteOtorgar Is Nothing Then
                For j As Integer = 0 To oENPeticionOtorgamiento.ENComprobanteOtorgar.Count - 1
                    ' Each comprobante gets a numbered header, such as [2/3] for the second of
                    ' three. A null entry prints a single Arreglo line instead of its fields.
                    Cuerpo += EspacioBlanco + "* ENRegistroOtorgar.ENComprobanteOtorgado [" + (j + 1).ToString + "/" & oENPeticionOtorgamiento.ENComprobanteOtorgar.Count & "]:<br>" + vbCrLf
                    If oENPeticionOtorgamiento.ENComprobanteOtorgar(j) Is Nothing Then
                        Cuerpo += EspacioBlanco + EspacioBlanco + " - Arreglo:" + vNothing + vbCrLf
                    Else
                        ' = Nothing tests against the property type's default value, so empty
                        ' text, or zero for a numeric property, is also printed as vNothing.
                        If oENPeticionOtorgamiento.ENComprobanteOtorgar(j).TipoComprobante = Nothing Then
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".TipoComprobante:" + vNothing + vbCrLf
                        Else
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".TipoComprobante:" + oENPeticionOtorgamiento.ENComprobanteOtorgar(j).TipoComprobante.ToString + "<br>" + vbCrLf
                        End If
                        If oENPeticionOtorgamiento.ENComprobanteOtorgar(j).Serie = Nothing Then
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".Serie:" + vNothing + vbCrLf
                        Else
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".Serie:" + oENPeticionOtorgamiento.ENComprobanteOtorgar(j).Serie.ToString + "<br>" + vbCrLf
                        End If
                        If oENPeticionOtorgamiento.ENComprobanteOtorgar(j).Numero = Nothing Then
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".Numero:" + vNothing + vbCrLf
                        Else
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".Numero:" + oENPeticionOtorgamiento.ENComprobanteOtorgar(j).Numero.ToString + "<br>" + vbCrLf
                        End If
                        ' fechaDefault serves as the unset-date marker; a date equal to it is
                        ' printed as vNothing.
                        If oENPeticionOtorgamiento.ENComprobanteOtorgar(j).FechaOtorgamiento = fechaDefault Then
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".FechaOtorgamiento:" + vNothing + vbCrLf
                        Else
                            Cuerpo += EspacioBlanco + EspacioBlanco + ".FechaOtorgamiento:" + oENPeticionOtorgamiento.ENComprobanteOtorgar(j).FechaOtorgamiento.ToString + "<br>" + vbCrLf
                        End If

                    End If
                Next
            End If
            ' The closing separator is reached only when no exception occurred while building the
            ' body.
            Cuerpo += "____________________________________<br>" + vbCrLf
        Catch ex As Exception
            ' Text built before the failure is kept and the error message is appended, so the mail
            ' still shows how far the dump got.
            Cuerpo += "<br>Catch: " + ex.Message
        End Try

        Return EnvioCorreo(oConfig, Asunto, Cuerpo)
    End Function

    ''' <summary>
    ''' Writes a text dump of a summary, its detail lines and each detail's taxes to Ruta\Mapeos,
    ''' and returns crear_archivo_plano's result. oResumen and its RucEmpresa must not be null. Both
    ''' feed the file name, which is built again inside the Catch, so a null there raises a new
    ''' exception out of the method.
    ''' </summary>
    Public Function Mapeo_RegistrarResumen(ByVal oResumen As ENResumen, ByVal Ruta As String, ByVal IdComprobanteCliente As Integer) As Boolean
        Dim CuerpoCE As String = ""
        Try
            CuerpoCE = "ENResumen"
            If oResumen.RucEmpresa = Nothing Then
                CuerpoCE += EspacioBlanco + ".RucEmpresa:" + vNothing + vbCrLf
            Else
                CuerpoCE += EspacioBlanco + ".RucEmpresa:" + oResumen.RucEmpresa.ToString + "<br>" + vbCrLf
            End If
            If oResumen.FechaEmision = fechaDefault Then
                CuerpoCE += EspacioBlanco + ".FechaEmision:" + vNothing + vbCrLf
            Else
                CuerpoCE += EspacioBlanco + ".FechaEmision:" + oResumen.FechaEmision.ToString + "<br>" + vbCrLf
            End If
            If oResumen.FechaGeneracion = fechaDefault Then
                CuerpoCE += EspacioBlanco + ".FechaGeneracion:" + vNothing + vbCrLf
            Else
                CuerpoCE += EspacioBlanco + ".FechaGeneracion:" + oResumen.FechaGeneracion.ToString + "<br>" + vbCrLf
            End If
            ' = Nothing compares Correlativo with its type's default value, either empty text or
            ' zero, and either case prints vNothing.
            If oResumen.Correlativo = Nothing Then
                CuerpoCE += EspacioBlanco + ".Correlativo:" + vNothing + vbCrLf
            Else
                CuerpoCE += EspacioBlanco + ".Correlativo:" + oResumen.Correlativo.ToString + "<br>" + vbCrLf
            End If
            If oResumen.ResumenDetalle IsNot Nothing Then
                For j As Integer = 0 To oResumen.ResumenDetalle.Count - 1
                    ' Detail j gets a header such as [1/4]. A null detail prints a single Arreglo
                    ' line and none of its amounts or taxes.
                    CuerpoCE += EspacioBlanco + "* ENResumen.ENResumenDetalle [" + (j + 1).ToString + "/" & oResumen.ResumenDetalle.Count & "]:<br>" + vbCrLf
                    If oResumen.ResumenDetalle(j) Is Nothing Then
                        CuerpoCE += EspacioBlanco + EspacioBlanco + " - Arreglo:" + vNothing + vbCrLf
                    Else
                        ' With shortens the repeated access to detail j. The printed label
                        ' TipoComprobante carries the value of TipoDocumento.
                        With oResumen.ResumenDetalle(j)
                            If .TipoDocumento = Nothing Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TipoComprobante:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TipoComprobante:" + .TipoDocumento.ToString + "<br>" + vbCrLf
                            End If
                            If .Serie = Nothing Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".Serie:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".Serie:" + .Serie.ToString + "<br>" + vbCrLf
                            End If
                            If .NumeroInicial = Nothing Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".NumeroInicial:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".NumeroInicial:" + .NumeroInicial.ToString + "<br>" + vbCrLf
                            End If
                            If .NumeroFinal = Nothing Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".NumeroFinal:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".NumeroFinal:" + .NumeroFinal.ToString + "<br>" + vbCrLf
                            End If

                            ' Amounts are compared with 0, so a real zero amount prints vNothing
                            ' just like an unset one, and a reader of the file cannot tell the two
                            ' apart.
                            If .TotalCargos = 0 Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalCargos:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalCargos:" + .TotalCargos.ToString + "<br>" + vbCrLf
                            End If

                            If .TotalGravadas = 0 Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalGravadas:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalGravadas:" + .TotalGravadas.ToString + "<br>" + vbCrLf
                            End If

                            If .TotalInafectas = 0 Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalInafectas:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalInafectas:" + .TotalInafectas.ToString + "<br>" + vbCrLf
                            End If

                            If .TotalExonerada = 0 Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalExonerada:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalExonerada:" + .TotalExonerada.ToString + "<br>" + vbCrLf
                            End If

                            If .TotalExportacion = 0 Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalExportacion:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalExportacion:" + .TotalExportacion.ToString + "<br>" + vbCrLf
                            End If
                            If .TotalGratuito = 0 Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalGratuito:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".TotalGratuito:" + .TotalGratuito.ToString + "<br>" + vbCrLf
                            End If

                            If .Total = 0 Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".Total:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".Total:" + .Total.ToString + "<br>" + vbCrLf
                            End If
                            If .Moneda = Nothing Then
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".Moneda:" + vNothing + vbCrLf
                            Else
                                CuerpoCE += EspacioBlanco + EspacioBlanco + ".Moneda:" + .Moneda.ToString + "<br>" + vbCrLf
                            End If

                            ' Taxes nest one level deeper. Their header lines keep one
                            ' EspacioBlanco while their fields get three, and a null tax entry
                            ' prints a single Arreglo line.
                            If .ResumenDetalleImpuesto IsNot Nothing Then
                                For k As Integer = 0 To .ResumenDetalleImpuesto.Count - 1
                                    CuerpoCE += EspacioBlanco + "* ENResumen.ENResumenDetalle [" + (k + 1).ToString + "/" & .ResumenDetalleImpuesto.Count & "]:<br>" + vbCrLf
                                    If .ResumenDetalleImpuesto(k) Is Nothing Then
                                        CuerpoCE += EspacioBlanco + EspacioBlanco + EspacioBlanco + " - Arreglo:" + vNothing + vbCrLf
                                    Else
                                        ' Inside this inner With the leading dot refers to tax k,
                                        ' not to the enclosing detail.
                                        With .ResumenDetalleImpuesto(k)
                                            If .CodigoTipoImpuesto = Nothing Then
                                                CuerpoCE += EspacioBlanco + EspacioBlanco + EspacioBlanco + ".CodigoTipoImpuesto:" + vNothing + vbCrLf
                                            Else
                                                CuerpoCE += EspacioBlanco + EspacioBlanco + EspacioBlanco + ".CodigoTipoImpuesto:" + .CodigoTipoImpuesto.ToString + "<br>" + vbCrLf
                                            End If
                                            If .ImporteExplicito = Nothing Then
                                                CuerpoCE += EspacioBlanco + EspacioBlanco + EspacioBlanco + ".ImporteExplicito:" + vNothing + vbCrLf
                                            Else
                                                CuerpoCE += EspacioBlanco + EspacioBlanco + EspacioBlanco + ".ImporteExplicito:" + .ImporteExplicito.ToString + "<br>" + vbCrLf
                                            End If
                                            If .ImporteTotal = Nothing Then
                                                CuerpoCE += EspacioBlanco + EspacioBlanco + EspacioBlanco + ".ImporteTotal:" + vNothing + vbCrLf
                                            Else
                                                CuerpoCE += EspacioBlanco + EspacioBlanco + EspacioBlanco + ".ImporteTotal:" + .ImporteTotal.ToString + "<br>" + vbCrLf
                                            End If
                                        End With
                                    End If
                                Next
                            End If
                        End With
                    End If
                Next
            End If
            CuerpoCE += "____________________________________<br>" + vbCrLf
            ' IdComprobanteCliente is an Integer, so = Nothing means 0 and prints [Nothing]; any
            ' other value, for example 15, prints [15].
            If IdComprobanteCliente = Nothing Then
                CuerpoCE += "IDComprobanteCliente [Nothing]<br>" + vbCrLf
            Else
                CuerpoCE += "IDComprobanteCliente [" + IdComprobanteCliente.ToString + "]<br>" + vbCrLf
            End If

            ' Example: Ruc R and Correlativo 7 give RC_R_<FechaGeneracion as yyyyMMdd>_7.txt,
            ' stored under Ruta plus \Mapeos. crear_archivo_plano also receives the Ruc.
            Dim NombreArchivoCE As String = "RC_" + oResumen.RucEmpresa.ToString + "_" + oResumen.FechaGeneracion.ToString("yyyyMMdd") + "_" & oResumen.Correlativo & ".txt"
            Return crear_archivo_plano(CuerpoCE.ToString, Ruta + "\Mapeos", NombreArchivoCE, oResumen.RucEmpresa.ToString)
        Catch ex As Exception
            CuerpoCE += "<br>Catch: " + ex.Message
            Dim NombreArchivoCE As String = "RC_" + oResumen.RucEmpresa.ToString + "_" + oResumen.FechaGeneracion.ToString("yyyyMMdd") + "_" & oResumen.Correlativo & ".txt"
            ' A failure writes to the same file name. The error message appears twice, once placed
            ' first and once after the partial dump, where the Catch appended it.
            Return crear_archivo_plano("<br>" + ex.Message + vbCrLf + CuerpoCE.ToString, Ruta + "\Mapeos", NombreArchivoCE, oResumen.RucEmpresa.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-line, comma-separated summary of a registration response for logging. Only the
    ''' barcode's byte count is printed, not its bytes. A null hash or barcode prints an empty
    ''' value, and for a null barcode the key also drops the word Longitud. Example: Cadena OK,
    ''' TipoCodigo 1, null hash, 3-byte barcode, id 5, Otorgar S give Cadena:OK ,TipoCodigo:1
    ''' ,CodigoHash: ,Longitud CodigoBarras:3 ,IdComprobanteCliente:5 ,Otorgar: S.
    ''' </summary>
    Public Function FnResponseWebSerivceRegistrar(cadena As String, TipoCodigo As Integer, CodigoHash As String, CodigoBarras() As Byte, IdComprobanteCliente As Integer, Otorgar As String) As String
        Dim cResponseWSRegistrar As String = ""
        cResponseWSRegistrar = String.Format("Cadena:{0} ", cadena)
        cResponseWSRegistrar += String.Format(",TipoCodigo:{0} ", TipoCodigo)
        If Not CodigoHash Is Nothing Then
            cResponseWSRegistrar += String.Format(",CodigoHash:{0} ", CodigoHash)
        Else
            cResponseWSRegistrar += String.Format(",CodigoHash:{0} ", "")
        End If

        If Not CodigoBarras Is Nothing Then
            cResponseWSRegistrar += String.Format(",Longitud CodigoBarras:{0} ", CodigoBarras.Length)
        Else
            cResponseWSRegistrar += String.Format(",CodigoBarras:{0} ", "")
        End If

        cResponseWSRegistrar += String.Format(",IdComprobanteCliente:{0} ", IdComprobanteCliente)
        cResponseWSRegistrar += String.Format(",Otorgar: {0}", Otorgar)

        Return cResponseWSRegistrar
    End Function

    ''' <summary>
    ''' Saves a raw SOAP message to RutaSoap\Proceso under a name derived from the input and returns
    ''' True once it is written. Any exception, including a missing RutaSoap setting or a rejected
    ''' file name, is reported through errorMensaje and gives False instead of propagating.
    ''' TipoIntegracion only prefixes the file name.
    ''' </summary>
    Public Function FnMapeoSoap(ByVal oGeneral As Libreria.XML.Facturacion.General, ByVal mensajeSoap As String, ByRef errorMensaje As String, Optional ByVal oENResumen As ENResumen = Nothing, Optional ByVal TipoIntegracion As String = "WS") As Boolean
        Try
            Dim tipoArchivo As Integer = 0
            Dim NameArchivo As String = ""
            Dim NameArchivoResumen As String = ""
            Dim NameArchivoComunicacion As String = ""

            ' The name for a single comprobante is the Ruc followed by each non-blank
            ' TipoComprobante, Serie and Numero, joined with hyphens, for example R-01-F001-123.
            ' Blank parts are skipped, so a missing Ruc leaves a leading hyphen.
            If Not oGeneral Is Nothing Then
                If Not oGeneral.oENEmpresa Is Nothing Then
                    If oGeneral.oENEmpresa.Ruc IsNot Nothing Then
                        If oGeneral.oENEmpresa.Ruc.ToString.Trim.Length > 0 Then
                            NameArchivo = oGeneral.oENEmpresa.Ruc
                            tipoArchivo = 1
                        End If
                    End If

                End If
                If Not oGeneral.oENComprobante Is Nothing Then
                    If Not oGeneral.oENComprobante.TipoComprobante Is Nothing Then
                        If oGeneral.oENComprobante.TipoComprobante.ToString.Trim.Length > 0 Then
                            NameArchivo += "-" + oGeneral.oENComprobante.TipoComprobante.ToString
                            tipoArchivo = 1
                        End If
                    End If
                    If Not oGeneral.oENComprobante.Serie Is Nothing Then
                        If oGeneral.oENComprobante.Serie.ToString.Trim.Length > 0 Then
                            NameArchivo += "-" + oGeneral.oENComprobante.Serie.ToString
                            tipoArchivo = 1
                        End If
                    End If
                    If Not oGeneral.oENComprobante.Numero Is Nothing Then
                        If oGeneral.oENComprobante.Numero.ToString.Trim.Length > 0 Then
                            NameArchivo += "-" + oGeneral.oENComprobante.Numero.ToString
                            tipoArchivo = 1
                        End If
                    End If
                End If
            End If

            ' A passed summary always sets tipoArchivo to 2, even without a Ruc, because the
            ' yyyyMMdd FechaGeneracion and the correlative are appended unconditionally.
            If Not oENResumen Is Nothing Then

                If Not oENResumen.RucEmpresa Is Nothing Then
                    NameArchivoResumen = oENResumen.RucEmpresa.ToString
                    tipoArchivo = 2
                End If
                NameArchivoResumen += "-" + oENResumen.FechaGeneracion.ToString("yyyyMMdd")
                tipoArchivo = 2
                NameArchivoResumen += "-" + oENResumen.Correlativo.ToString
                tipoArchivo = 2
            End If


            ' This name starts over from the Ruc. Only a non-null FechaEmision under
            ' oENNumeradosNoEmitidosCab switches the type to 3.
            NameArchivoComunicacion = ""
            If Not oGeneral Is Nothing Then
                If Not oGeneral.oENEmpresa Is Nothing Then
                    If Not oGeneral.oENEmpresa.Ruc Is Nothing Then
                        If oGeneral.oENEmpresa.Ruc.ToString.Trim.Length > 0 Then
                            NameArchivoComunicacion += oGeneral.oENEmpresa.Ruc
                        End If
                    End If
                End If
                If Not oGeneral.oENNumeradosNoEmitidosCab Is Nothing Then
                    If Not oGeneral.oENNumeradosNoEmitidosCab.FechaEmision Is Nothing Then
                        NameArchivoComunicacion += "-" + oGeneral.oENNumeradosNoEmitidosCab.FechaEmision.ToString
                        tipoArchivo = 3
                    End If
                End If
            End If

            ' The month, day and year parts are two digits each, so month 3 becomes 03. The
            ' millisecond of Now, from 0 to 999, is the only part that separates files written on
            ' the same day for the same document.
            Dim mes As String = Right("0" & Month(Now), 2)
            Dim dia As String = Right("0" & Day(Now), 2)
            Dim anio As String = Right(Year(Now), 2)
            Dim NombreArchivoSoap As String = ""

            ' tipoArchivo keeps the last value set above, so a FechaEmision under
            ' oENNumeradosNoEmitidosCab (3) beats a passed oENResumen (2), which beats the
            ' comprobante fields (1). If none were set, NombreArchivoSoap stays empty.
            ' RutaEnCarpeta then rejects the bare folder, and the method returns False.
            If tipoArchivo = 1 Then
                ' Example: WS_RG_R-01-F001-123_<yy>_<MM>_<dd>_<ms>.log. The RC and RA forms differ
                ' only in their marker and in the name part used.
                NombreArchivoSoap = String.Format("{0}_RG_{1}_{2}_{3}_{4}_{5}.log", TipoIntegracion, NameArchivo, anio, mes, dia, Now.Millisecond.ToString)
            ElseIf tipoArchivo = 2 Then
                NombreArchivoSoap = String.Format("{0}_RC_{1}_{2}_{3}_{4}_{5}.log", TipoIntegracion, NameArchivoResumen, anio, mes, dia, Now.Millisecond.ToString)
            ElseIf tipoArchivo = 3 Then
                NombreArchivoSoap = String.Format("{0}_RA_{1}_{2}_{3}_{4}_{5}.log", TipoIntegracion, NameArchivoComunicacion, anio, mes, dia, Now.Millisecond.ToString)
            End If

            ' Folder paths come from configuration rows read by RutaMapeoSoap, and each uses the
            ' first row's valor column. A missing table or an empty table leaves that path empty.
            Dim oCFacturacion As New DLL_LogicaNegocio.LNComprobante
            Dim RutaSoap As String = ""
            Dim RutaProcesaOk As String = ""
            Dim dtSoap As DataTable = oCFacturacion.RutaMapeoSoap("RutaSoap")
            Dim dtProcesaOk As DataTable = oCFacturacion.RutaMapeoSoap("RutaProcesaOk")

            If Not dtSoap Is Nothing Then
                If dtSoap.Rows.Count > 0 Then
                    RutaSoap = dtSoap.Rows(0).Item("valor").ToString
                End If
            End If
            If Not dtProcesaOk Is Nothing Then
                If dtProcesaOk.Rows.Count > 0 Then
                    RutaProcesaOk = dtProcesaOk.Rows(0).Item("valor").ToString
                End If
            End If

            If Not Directory.Exists(RutaProcesaOk + "\Mapeos") Then
                Directory.CreateDirectory(RutaProcesaOk + "\Mapeos")
            End If

            ' Folders are created on demand. An empty RutaSoap makes Directory.CreateDirectory
            ' throw, and the Catch turns that into False.
            If Not Directory.Exists(RutaSoap) Then
                Directory.CreateDirectory(RutaSoap)
            End If
            If Not Directory.Exists(RutaSoap + "\Proceso") Then
                Directory.CreateDirectory(RutaSoap + "\Proceso")
            End If
            If Not Directory.Exists(RutaSoap + "\Procesado") Then
                Directory.CreateDirectory(RutaSoap + "\Procesado")
            End If
            ' RutaEnCarpeta throws if the name would resolve outside Proceso. File.WriteAllText
            ' replaces any existing file with the same name.
            File.WriteAllText(RutaEnCarpeta(RutaSoap + "\Proceso", NombreArchivoSoap), mensajeSoap)

            Return True
        Catch ex As Exception
            errorMensaje = ex.Message.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the full path of nombreArchivo inside carpeta, or throws UnauthorizedAccessException
    ''' when the resolved path leaves it. The trailing separator on the base stops a sibling folder
    ''' whose name merely starts with the same text from matching, and the comparison ignores case.
    ''' Example: ..\x.log resolves to carpeta's parent and is rejected. A rooted name replaces
    ''' carpeta in Path.Combine, so it passes only if it already lies inside carpeta.
    ''' </summary>
    Private Function RutaEnCarpeta(ByVal carpeta As String, ByVal nombreArchivo As String) As String
        Dim baseCompleta As String = Path.GetFullPath(carpeta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar
        Dim rutaCompleta As String = Path.GetFullPath(Path.Combine(carpeta, nombreArchivo))
        If Not rutaCompleta.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("El nombre del archivo no es válido: " & nombreArchivo)
        End If
        Return rutaCompleta
    End Function

    ''' <summary>
    ''' Checks a series' first character against whether the issuer may emit contingency documents.
    ''' It returns True when the series is accepted, otherwise False with MensajeError set. With
    ''' Permitir, a series starting with F, B or a digit passes on that character alone. Without it,
    ''' F or B passes, a digit is refused, and any other start goes to a full-format pattern.
    ''' </summary>
    Public Function fnPermitirComprobanteContigencia(ByVal Ruc As String, ByVal Serie As String, ByVal Permitir As Boolean, ByRef MensajeError As String) As Boolean
        Dim Serieinicio As String = ""

        ' A null or empty series is refused before any rule is applied. The first character is
        ' upper-cased, so a lowercase f or b counts as F or B.
        If Not String.IsNullOrEmpty(Serie) Then
            If Serie.Length > 0 Then
                Serieinicio = Serie.Substring(0, 1).ToUpper
            End If
        Else
            MensajeError = "El tamaño de la serie del comprobante es de 4"
            Return False
        End If


        If Permitir Then
            If Serieinicio <> "F" AndAlso Serieinicio <> "B" Then
                ' IsNumeric on the single first character accepts a digit, which marks a
                ' contingency series.
                If Not (IsNumeric(Serieinicio)) Then
                    MensajeError = String.Format("La serie debe empezar con F o B para los comprobantes electrónicos, para los comprobantes de contingencia debe empezar con un número", Ruc)
                    Return False
                End If
            End If
        Else
            If Serieinicio <> "F" AndAlso Serieinicio <> "B" Then
                If IsNumeric(Serieinicio) Then
                    MensajeError = String.Format("La empresa emisora con Ruc {0} no está habilitada para generar comprobantes de contingencia.", Ruc)
                    Return False
                Else

                    Dim ovalidacion As New DLL_LogicaNegocio.ValidationDocument

                    ' The pattern requires F or B followed by exactly three letters or digits,
                    ' checked on the trimmed, upper-cased series. For example, F0A1 matches, while
                    ' X001 and F00 do not.
                    If Not ovalidacion.fbol_ValidaExpresion("^[FB]{1}[A-Z0-9]{3}$", Trim(Serie).ToUpper) Then
                        MensajeError = "La Serie:" & Serie & ": No tiene formato correcto, debe empezar con F o B y el resto tienen que ser caracteres alfanumericos (El tamaño de la serie es de 4 carácteres)."
                        Return False
                    End If

                End If
            End If
        End If

        Return True
    End Function

End Class

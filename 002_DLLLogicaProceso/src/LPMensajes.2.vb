' Turns request entities into text dumps with one ".Field:value<br>" line per field, then either
' hands them to mail code or saves them as plain text files. Each Mail function follows the same
' order on a fresh cConfig: PrepararCorreo, then PrepareCorreosAdicionales with the method name
' and the request's RUC, then the dump, then EnvioCorreo with the cConfig, a header text and the
' dump. If either preparation call returns False, the function returns False before EnvioCorreo is
' reached. Mapeo_RegistrarComunicacionBaja builds the same kind of dump and passes it to
' crear_archivo_plano. crear_archivo_plano stores the text under a per-RUC, per-day folder tree
' and numbers names that repeat.
Option Strict On
Option Explicit On
Imports System.Linq
Imports System.Web
Imports System.IO
Imports System.Xml
Imports DLL_AccesoDatos.cConfig
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports Newtonsoft.Json

Partial Public Class LPMensajes

#Region "Script General"

    ''' <summary>
    ''' Writes cadena to ruta\ruc\yyyy\MM\dd\nombre_archivo, taking the date parts from the local
    ''' clock, and returns True when the Try finishes. Any exception, such as a bad path, denied
    ''' access or a Nothing argument, is swallowed and reported only as False. Example: ruta "R",
    ''' ruc "123", nombre_archivo "A.txt", month 3 and day 5 give R\123\&lt;year&gt;\03\05\A.txt.
    ''' </summary>
    Public Function crear_archivo_plano(ByVal cadena As String, ByVal ruta As String, ByVal nombre_archivo As String, ByVal ruc As String) As Boolean

        ' Starts as False, so leaving the Try through the Catch returns False.
        Dim estado_ok As Boolean = False

        Try
            ' CreateDirectory creates any missing parent folders and does nothing when the folder
            ' already exists.
            If Not Directory.Exists(ruta) Then
                Directory.CreateDirectory(ruta)
            End If
            ' Month and day use two-digit patterns and the year uses four digits, so the folder
            ' names sort in date order. Uppercase "MM" is the month; lowercase "mm" would be
            ' minutes.
            Dim anio_ As String = Now.ToString("yyyy")
            Dim mes_ As String = Now.ToString("MM")
            Dim dia_ As String = Now.ToString("dd")
            Dim archivo_path_y_nombre As String = ""
            ' The backslash separator is hard-coded, and ruc becomes a folder name. A ruc with
            ' characters that are invalid in a folder name throws, and the Catch turns that into
            ' False.
            archivo_path_y_nombre = ruta + "\" + ruc + "\" + anio_ + "\" + mes_ + "\" + dia_ + "\" + nombre_archivo

            ' The levels are created one at a time: year under the ruc folder, then month, then
            ' day.
            If Not Directory.Exists(ruta + "\" + ruc + "\" + anio_) Then
                Directory.CreateDirectory(ruta + "\" + ruc + "\" + anio_)
            End If

            If Not Directory.Exists(ruta + "\" + ruc + "\" + anio_ + "\" + mes_) Then
                Directory.CreateDirectory(ruta + "\" + ruc + "\" + anio_ + "\" + mes_)
            End If

            If Not Directory.Exists(ruta + "\" + ruc + "\" + anio_ + "\" + mes_ + "\" + dia_) Then
                Directory.CreateDirectory(ruta + "\" + ruc + "\" + anio_ + "\" + mes_ + "\" + dia_)
            End If

            If Not Directory.Exists(ruta + "\" + ruc + "\" + anio_ + "\" + mes_ + "\\" + dia_) Then
                Directory.CreateDirectory(ruta + "\" + ruc + "\" + anio_ + "\" + mes_ + "\\" + dia_)
            End If


            ' Only the exact lowercase "<br>" is removed, and "&nbsp;" becomes a space on
            ' write. This turns the mail markup into plain text; any other tag stays in the
            ' file.
            cadena = cadena.Replace("<br>", "")
            ' For the first use of a name that day, the text is written directly. WriteAllText
            ' replaces an existing file, which is why the Else branch writes to a new numbered
            ' name instead of archivo_path_y_nombre.
            If Not File.Exists(archivo_path_y_nombre) Then
                File.WriteAllText(archivo_path_y_nombre, cadena.ToString.Replace("&nbsp;", " "))
            Else
                ' Counts every file in the day folder whose full path contains the name without
                ' ".txt". This is a substring test, so with the stem "A", the files A.txt and
                ' A_2.txt are counted, and so is AB.txt.
                Dim file_ As String() = Directory.GetFiles(ruta + "\" + ruc + "\" + anio_ + "\" + mes_ + "\" + dia_)
                Dim count_ As Integer = 0
                For i As Integer = 0 To file_.Count - 1
                    If file_(i).Contains(nombre_archivo.Replace(".txt", "")) Then
                        count_ += 1
                    End If
                Next
                ' The +1 turns the count into the next suffix. With only A.txt present, count_
                ' goes from 1 to 2 and the text goes to A_2.txt. With A.txt and A_2.txt present it
                ' becomes 3 and the text goes to A_3.txt.
                count_ += 1
                ' If this test fails, nothing is written, but estado_ok still becomes True below.
                If count_ > 1 Then
                    ' The numbered name strips every ".txt" from the full path and appends
                    ' "_N.txt". A name that had no ".txt", such as "B", therefore gets the
                    ' extension: "B_2.txt".
                    File.WriteAllText(archivo_path_y_nombre.ToString.Replace(".txt", "") + "_" + count_.ToString + ".txt", cadena.ToString.Replace("&nbsp;", " "))
                End If
            End If
            estado_ok = True

        Catch ex As Exception
            estado_ok = False
        End Try

        Return estado_ok
    End Function

#End Region

#Region "Servicio Comprimido"

#Region "Servicios Internos - Aplicaciones Externas"

    ''' <summary>
    ''' Only the entity's Ruc is used. It is passed to PrepareCorreosAdicionales and is also the
    ''' dump's single field. Returns False when either preparation call fails. Otherwise it returns
    ''' EnvioCorreo's result, including after an exception caught inside the Try.
    ''' </summary>
    Public Function MailRegistrar_Archivos_Adjuntos_Internos(ByVal oentidad As DLL_EntidadNegocio.ENSRegistrarAdjunto) As Boolean
        ' A new cConfig per call; the same instance must go through PrepararCorreo,
        ' PrepareCorreosAdicionales and EnvioCorreo in that order.
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        ' Valor first holds the RUC text and is later overwritten with the header passed to
        ' EnvioCorreo. Requerimiento accumulates the dump.
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            'Metodo
            Dim Method As String = "MailRegistrar_Archivos_Adjuntos_Internos"

            ' MailRegistroOtorgados is the mail kind passed by every Mail function in this file.
            If PrepararCorreo(KGlobal, enuCorreosMaestro.MailRegistroOtorgados) = False Then Return False

            ' In VB, a String compared with = Nothing is True for both Nothing and "". A missing
            ' or empty Ruc therefore leaves Valor as "", and the inner Length test only ever sees
            ' non-empty text.
            If oentidad.Ruc = Nothing Then
                Valor = ""
            Else
                If oentidad.Ruc.Length > 0 Then
                    Valor = oentidad.Ruc.ToString
                Else
                    Valor = ""
                End If
            End If
            ' AuxCorreo keeps the bare RUC because Valor is replaced with the header text further
            ' down.
            Dim AuxCorreo As String = Valor

            ' A False here ends the call without EnvioCorreo. An exception here goes to the Catch
            ' instead, and EnvioCorreo then receives Valor still holding only the RUC, because the
            ' header line has not run yet.
            If PrepareCorreosAdicionales(KGlobal, Method, AuxCorreo) = False Then Return False

            'Entidad principal
            Valor = "Datos Mapeados - Obtener_XML(" + Valor + ")"

            ' A missing value is written as vNothing with no "<br>", and a present value as the
            ' value plus "<br>". EspacioBlanco prefixes every field line.
            If oentidad.Ruc = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + oentidad.Ruc.ToString + "<br>" + vbCrLf
            End If

            ' The underscore line closes the entity block of the dump.
            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

        Catch ex As Exception
            ' The exception message is appended to whatever was built so far, and control falls
            ' through to EnvioCorreo, so a failure partway through the dump still reaches
            ' EnvioCorreo with a partial body.
            Requerimiento = Requerimiento & "<br>Catch: " & ex.Message

        End Try

        ' The function's result is EnvioCorreo's result, both on the normal path and after a
        ' caught exception.
        Return EnvioCorreo(KGlobal, Valor, Requerimiento)

    End Function

    ''' <summary>
    ''' Same sequence keyed by RucEmisor. The dump lists RucEmisor, RucReceptor, TipoComprobante and
    ''' Serie, then Numero, Item and TipoPeticion.
    ''' </summary>
    Public Function MailConsultarAdjunto(ByVal PeticionAdjunto As DLL_EntidadNegocio.ENPeticionAdjunto) As Boolean
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            'Metodo
            Dim Method As String = "MailConsultarAdjunto"

            If PrepararCorreo(KGlobal, enuCorreosMaestro.MailRegistroOtorgados) = False Then Return False

            If PeticionAdjunto.RucEmisor = Nothing Then
                Valor = ""
            Else
                If PeticionAdjunto.RucEmisor.Length > 0 Then
                    Valor = PeticionAdjunto.RucEmisor.ToString
                Else
                    Valor = ""
                End If
            End If
            Dim AuxCorreo As String = Valor

            If PrepareCorreosAdicionales(KGlobal, Method, AuxCorreo) = False Then Return False

            'Entidad principal
            Valor = "Datos Mapeados - ConsultarAdjunto(" + Valor + ")"

            ' RucEmisor is checked again because Valor no longer holds it once the header text has
            ' replaced it.
            If PeticionAdjunto.RucEmisor = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".RucEmisor:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".RucEmisor:" + PeticionAdjunto.RucEmisor.ToString + "<br>" + vbCrLf
            End If
            If PeticionAdjunto.RucReceptor = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".RucReceptor:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".RucReceptor:" + PeticionAdjunto.RucReceptor.ToString + "<br>" + vbCrLf
            End If

            If PeticionAdjunto.TipoComprobante = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".TipoComprobante:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".TipoComprobante:" + PeticionAdjunto.TipoComprobante.ToString + "<br>" + vbCrLf
            End If

            If PeticionAdjunto.Serie = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Serie:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Serie:" + PeticionAdjunto.Serie.ToString + "<br>" + vbCrLf
            End If

            ' These three fields are printed with ToString and no vNothing substitution, so a
            ' default value appears as its own text rather than as vNothing.
            Requerimiento = Requerimiento + EspacioBlanco + ".Numero:" + PeticionAdjunto.Numero.ToString + "<br>" + vbCrLf
            Requerimiento = Requerimiento + EspacioBlanco + ".Item:" + PeticionAdjunto.Item.ToString + "<br>" + vbCrLf
            Requerimiento = Requerimiento + EspacioBlanco + ".TipoPeticion:" + PeticionAdjunto.TipoPeticion.ToString + "<br>" + vbCrLf

            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

        Catch ex As Exception
            Requerimiento = Requerimiento & "<br>Catch: " & ex.Message

        End Try

        Return EnvioCorreo(KGlobal, Valor, Requerimiento)

    End Function

    ''' <summary>
    ''' Same sequence keyed by Ruc. The dump lists Ruc, Codigo, FechaConsulta and TipoPeticion.
    ''' </summary>
    Public Function MailConsultarComprobanteAdjunto(ByVal PeticionComprobanteAdjunto As DLL_EntidadNegocio.ENPeticionComprobanteAdjunto) As Boolean
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            'Metodo
            Dim Method As String = "MailConsultarComprobanteAdjunto"

            If PrepararCorreo(KGlobal, enuCorreosMaestro.MailRegistroOtorgados) = False Then Return False

            If PeticionComprobanteAdjunto.Ruc = Nothing Then
                Valor = ""
            Else
                If PeticionComprobanteAdjunto.Ruc.Length > 0 Then
                    Valor = PeticionComprobanteAdjunto.Ruc.ToString
                Else
                    Valor = ""
                End If
            End If
            Dim AuxCorreo As String = Valor

            If PrepareCorreosAdicionales(KGlobal, Method, AuxCorreo) = False Then Return False

            'Entidad principal
            Valor = "Datos Mapeados - ConsultarComprobanteAdjunto(" + Valor + ")"

            If PeticionComprobanteAdjunto.Ruc = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + PeticionComprobanteAdjunto.Ruc.ToString + "<br>" + vbCrLf
            End If

            If PeticionComprobanteAdjunto.Codigo = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Codigo:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Codigo:" + PeticionComprobanteAdjunto.Codigo.ToString + "<br>" + vbCrLf
            End If

            ' Dates are compared with fechaDefault rather than Nothing. A date equal to
            ' fechaDefault prints as vNothing; any other date prints through its ToString.
            If PeticionComprobanteAdjunto.FechaConsulta = fechaDefault Then
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaConsulta:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaConsulta:" + PeticionComprobanteAdjunto.FechaConsulta.ToString + "<br>" + vbCrLf
            End If

            ' Comparing with Nothing matches the type's default, so for a numeric TipoPeticion a
            ' value of 0 prints as vNothing.
            If PeticionComprobanteAdjunto.TipoPeticion = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".TipoPeticion:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".TipoPeticion:" + PeticionComprobanteAdjunto.TipoPeticion.ToString + "<br>" + vbCrLf
            End If

            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

        Catch ex As Exception
            Requerimiento = Requerimiento & "<br>Catch: " & ex.Message

        End Try

        Return EnvioCorreo(KGlobal, Valor, Requerimiento)

    End Function

#End Region

#Region "Servicios Externos - Aplicaciones Internas"
    ''' <summary>
    ''' Keyed by RucEmpresa, with the fields RucEmpresa, FechaPeticion and Codigo.
    ''' MailRecepcionarRespuestas takes the same entity type and builds the same layout.
    ''' </summary>
    Public Function MailConsultarComprobantesExternos(ByVal ENPeticionRpta As DLL_EntidadNegocio.ENPeticionRpta) As Boolean
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            'Metodo
            Dim Method As String = "MailConsultarComprobantesExternos"

            If PrepararCorreo(KGlobal, enuCorreosMaestro.MailRegistroOtorgados) = False Then Return False

            If ENPeticionRpta.RucEmpresa = Nothing Then
                Valor = ""
            Else
                If ENPeticionRpta.RucEmpresa.Length > 0 Then
                    Valor = ENPeticionRpta.RucEmpresa.ToString
                Else
                    Valor = ""
                End If
            End If
            Dim AuxCorreo As String = Valor

            If PrepareCorreosAdicionales(KGlobal, Method, AuxCorreo) = False Then Return False

            'Entidad principal
            Valor = "Datos Mapeados - ConsultarComprobantesExternos(" + Valor + ")"

            If ENPeticionRpta.RucEmpresa = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".RucEmpresa:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".RucEmpresa:" + ENPeticionRpta.RucEmpresa.ToString + "<br>" + vbCrLf
            End If


            If ENPeticionRpta.FechaPeticion = fechaDefault Then
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaPeticion:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaPeticion:" + ENPeticionRpta.FechaPeticion.ToString + "<br>" + vbCrLf
            End If
            If ENPeticionRpta.Codigo = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Codigo:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Codigo:" + ENPeticionRpta.Codigo.ToString + "<br>" + vbCrLf
            End If

            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

        Catch ex As Exception
            Requerimiento = Requerimiento & "<br>Catch: " & ex.Message

        End Try

        Return EnvioCorreo(KGlobal, Valor, Requerimiento)

    End Function

    ''' <summary>
    ''' Dumps RucEmpresa under the label ".Ruc", followed by CantidadComprobantes.
    ''' </summary>
    Public Function MailConsultarEstadoComprobante(ByVal ENPeticionEstadoComprobante As DLL_EntidadNegocio.ENPeticionEstadoComprobante) As Boolean
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            'Metodo
            Dim Method As String = "MailConsultarEstadoComprobante"

            If PrepararCorreo(KGlobal, enuCorreosMaestro.MailRegistroOtorgados) = False Then Return False

            If ENPeticionEstadoComprobante.RucEmpresa = Nothing Then
                Valor = ""
            Else
                If ENPeticionEstadoComprobante.RucEmpresa.Length > 0 Then
                    Valor = ENPeticionEstadoComprobante.RucEmpresa.ToString
                Else
                    Valor = ""
                End If
            End If
            Dim AuxCorreo As String = Valor

            If PrepareCorreosAdicionales(KGlobal, Method, AuxCorreo) = False Then Return False

            'Entidad principal
            Valor = "Datos Mapeados - ConsultarEstadoComprobante(" + Valor + ")"

            If ENPeticionEstadoComprobante.RucEmpresa = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + ENPeticionEstadoComprobante.RucEmpresa.ToString + "<br>" + vbCrLf
            End If

            ' A count of 0 prints as vNothing rather than "0", so a zero count and an unset one
            ' look the same in the dump.
            If ENPeticionEstadoComprobante.CantidadComprobantes = 0 Then
                Requerimiento = Requerimiento + EspacioBlanco + ".CantidadComprobantes:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".CantidadComprobantes:" + ENPeticionEstadoComprobante.CantidadComprobantes.ToString + "<br>" + vbCrLf
            End If

            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

        Catch ex As Exception
            Requerimiento = Requerimiento & "<br>Catch: " & ex.Message

        End Try

        Return EnvioCorreo(KGlobal, Valor, Requerimiento)

    End Function

    ''' <summary>
    ''' Besides RucEmpresa, dumps every entry of ListaConfirmacionComprobante, including three flags
    ''' per entry.
    ''' </summary>
    Public Function MailConfirmarEstado(ByVal oENPeticionConfirmacion As DLL_EntidadNegocio.ENPeticionConfirmacion) As Boolean
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            'Metodo
            Dim Method As String = "MailConsultarEstadoComprobante"

            If PrepararCorreo(KGlobal, enuCorreosMaestro.MailRegistroOtorgados) = False Then Return False

            If oENPeticionConfirmacion.RucEmpresa = Nothing Then
                Valor = ""
            Else
                If oENPeticionConfirmacion.RucEmpresa.Length > 0 Then
                    Valor = oENPeticionConfirmacion.RucEmpresa.ToString
                Else
                    Valor = ""
                End If
            End If
            Dim AuxCorreo As String = Valor

            If PrepareCorreosAdicionales(KGlobal, Method, AuxCorreo) = False Then Return False

            'Entidad principal
            Valor = "Datos Mapeados - ConsultarEstadoComprobante(" + Valor + ")"

            If oENPeticionConfirmacion.RucEmpresa = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Ruc:" + oENPeticionConfirmacion.RucEmpresa.ToString + "<br>" + vbCrLf
            End If

            ' "Is Nothing = False" reads as "is not Nothing". A Nothing list writes no entry
            ' lines, and so does an empty list.
            If oENPeticionConfirmacion.ListaConfirmacionComprobante Is Nothing = False Then
                For i As Integer = 0 To oENPeticionConfirmacion.ListaConfirmacionComprobante.Count - 1
                    ' Entries are numbered from 1, so the second of three prints "[2/3]";
                    ' Mapeo_RegistrarComunicacionBaja numbers from 0 instead.
                    Requerimiento = Requerimiento + EspacioBlanco + "ListaConfirmacionComprobante [" + CStr(i + 1) + "/" + CStr(oENPeticionConfirmacion.ListaConfirmacionComprobante.Count) + "]" + vNothing + vbCrLf
                    ' A Nothing entry prints "Grupo: Nothing" and the loop moves on, so the With
                    ' block never dereferences it.
                    If oENPeticionConfirmacion.ListaConfirmacionComprobante(i) Is Nothing = True Then
                        Requerimiento = Requerimiento + EspacioBlanco + "Grupo: Nothing" + vNothing + vbCrLf
                    Else
                        ' TipoComprobante and Serie are appended without CStr, which under Option
                        ' Strict means they are strings. Numero and IdComprobanteEmisor go through
                        ' CStr.
                        With oENPeticionConfirmacion.ListaConfirmacionComprobante(i)

                            If .TipoComprobante = Nothing Then
                                Requerimiento = Requerimiento + EspacioBlanco + ".TipoComprobante:" + vNothing + vbCrLf
                            Else
                                Requerimiento = Requerimiento + EspacioBlanco + ".TipoComprobante:" + .TipoComprobante + "<br>" + vbCrLf
                            End If
                            If .Serie = Nothing Then
                                Requerimiento = Requerimiento + EspacioBlanco + ".Serie:" + vNothing + vbCrLf
                            Else
                                Requerimiento = Requerimiento + EspacioBlanco + ".Serie:" + .Serie + "<br>" + vbCrLf
                            End If
                            ' If Numero or IdComprobanteEmisor is numeric, a value of 0 equals
                            ' Nothing and prints as vNothing.
                            If .Numero = Nothing Then
                                Requerimiento = Requerimiento + EspacioBlanco + ".Numero:" + vNothing + vbCrLf
                            Else
                                Requerimiento = Requerimiento + EspacioBlanco + ".Numero:" + CStr(.Numero) + "<br>" + vbCrLf
                            End If
                            If .IdComprobanteEmisor = Nothing Then
                                Requerimiento = Requerimiento + EspacioBlanco + ".IdComprobanteEmisor:" + vNothing + vbCrLf
                            Else
                                Requerimiento = Requerimiento + EspacioBlanco + ".IdComprobanteEmisor:" + CStr(.IdComprobanteEmisor) + "<br>" + vbCrLf
                            End If
                            ' Leido, Otorgado and Rechazo are always written, as TRUE or FALSE,
                            ' each line ending in "<br>".
                            If .Leido = False Then
                                Requerimiento = Requerimiento + EspacioBlanco + ".Leido:FALSE<br>" + vbCrLf
                            Else
                                Requerimiento = Requerimiento + EspacioBlanco + ".Leido:TRUE<br>" + vbCrLf
                            End If
                            If .Otorgado = False Then
                                Requerimiento = Requerimiento + EspacioBlanco + ".Otorgado:FALSE<br>" + vbCrLf
                            Else
                                Requerimiento = Requerimiento + EspacioBlanco + ".Otorgado:TRUE<br>" + vbCrLf
                            End If
                            If .Rechazo = False Then
                                Requerimiento = Requerimiento + EspacioBlanco + ".Rechazo:FALSE<br>" + vbCrLf
                            Else
                                Requerimiento = Requerimiento + EspacioBlanco + ".Rechazo:TRUE<br>" + vbCrLf
                            End If

                        End With
                    End If
                Next
            End If

            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

        Catch ex As Exception
            Requerimiento = Requerimiento & "<br>Catch: " & ex.Message

        End Try

        Return EnvioCorreo(KGlobal, Valor, Requerimiento)

    End Function

    ''' <summary>
    ''' Same entity type and field layout as MailConsultarComprobantesExternos; only the method name
    ''' and the header text differ.
    ''' </summary>
    Public Function MailRecepcionarRespuestas(ByVal ENPeticionRpta As DLL_EntidadNegocio.ENPeticionRpta) As Boolean
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            'Metodo
            Dim Method As String = "MailRecepcionarRespuestas"

            If PrepararCorreo(KGlobal, enuCorreosMaestro.MailRegistroOtorgados) = False Then Return False

            If ENPeticionRpta.RucEmpresa = Nothing Then
                Valor = ""
            Else
                If ENPeticionRpta.RucEmpresa.Length > 0 Then
                    Valor = ENPeticionRpta.RucEmpresa.ToString
                Else
                    Valor = ""
                End If
            End If
            Dim AuxCorreo As String = Valor

            If PrepareCorreosAdicionales(KGlobal, Method, AuxCorreo) = False Then Return False

            'Entidad principal
            Valor = "Datos Mapeados - RecepcionarRespuestas(" + Valor + ")"

            If ENPeticionRpta.RucEmpresa = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".RucEmpresa:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".RucEmpresa:" + ENPeticionRpta.RucEmpresa.ToString + "<br>" + vbCrLf
            End If


            If ENPeticionRpta.FechaPeticion = fechaDefault Then
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaPeticion:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaPeticion:" + ENPeticionRpta.FechaPeticion.ToString + "<br>" + vbCrLf
            End If
            If ENPeticionRpta.Codigo = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Codigo:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Codigo:" + ENPeticionRpta.Codigo.ToString + "<br>" + vbCrLf
            End If

            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

        Catch ex As Exception
            Requerimiento = Requerimiento & "<br>Catch: " & ex.Message

        End Try

        Return EnvioCorreo(KGlobal, Valor, Requerimiento)

    End Function

#End Region

#End Region

#Region "Servicio Normal"
    ''' <summary>
    ''' Does not mail. It dumps General.oENNumeradosNoEmitidosCab, its NumeradosNoEmitidos lines and
    ''' idcomprobantecliente, then writes the dump through crear_archivo_plano under ruta\Mapeos and
    ''' returns that call's result.
    ''' </summary>
    Public Function Mapeo_RegistrarComunicacionBaja(ByVal General As Libreria.XML.Facturacion.General, ByVal ruta As String, ByVal idcomprobantecliente As Integer, ByVal codigo As String) As Boolean
        Dim KGlobal As New DLL_AccesoDatos.cConfig
        Dim Valor As String = ""
        Dim Requerimiento As String = ""
        Try

            ' No mail preparation runs here; the dump begins with the header fields of
            ' oENNumeradosNoEmitidosCab.
            If General.oENNumeradosNoEmitidosCab.Empresa_RUC = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Empresa_RUC:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Empresa_RUC:" + General.oENNumeradosNoEmitidosCab.Empresa_RUC.ToString + "<br>" + vbCrLf
            End If

            If General.oENNumeradosNoEmitidosCab.Empresa_RazonSocial = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Empresa_RazonSocial:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Empresa_RazonSocial:" + General.oENNumeradosNoEmitidosCab.Empresa_RazonSocial.ToString + "<br>" + vbCrLf
            End If

            If General.oENNumeradosNoEmitidosCab.Empresa_TipoDocumento = Nothing Then
                Requerimiento = Requerimiento + EspacioBlanco + ".Empresa_TipoDocumento:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".Empresa_TipoDocumento:" + General.oENNumeradosNoEmitidosCab.Empresa_TipoDocumento.ToString + "<br>" + vbCrLf
            End If

            ' VB string equality treats Nothing as "", so a FechaEmision or FechaGeneracion that
            ' is either Nothing or "" prints as vNothing.
            If General.oENNumeradosNoEmitidosCab.FechaEmision = String.Empty Then
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaEmision:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaEmision:" + General.oENNumeradosNoEmitidosCab.FechaEmision.ToString + "<br>" + vbCrLf
            End If

            If General.oENNumeradosNoEmitidosCab.FechaGeneracion = String.Empty Then
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaGeneracion:" + vNothing + vbCrLf
            Else
                Requerimiento = Requerimiento + EspacioBlanco + ".FechaGeneracion:" + General.oENNumeradosNoEmitidosCab.FechaGeneracion.ToString + "<br>" + vbCrLf
            End If

            ' A Nothing list writes a single "[0/0]" line, while an empty list writes no line at
            ' all.
            If General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos Is Nothing = True Then
                Requerimiento = Requerimiento + EspacioBlanco + "ENComprobante.NumeradosNoEmitidos [0/0] <br>" + vbCrLf
            Else
                ' Lines are numbered from 0 here, so for two items the first prints "[0/2]" and
                ' the last "[1/2]".
                For i As Integer = 0 To General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count - 1
                    Requerimiento = Requerimiento + EspacioBlanco + "ENComprobante.NumeradosNoEmitidos [" + CStr(i) + "/" + CStr(General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count) + "] <br>" + vbCrLf
                    ' The comparison with Nothing catches "" for string fields and 0 for numeric
                    ' fields, and both print as vNothing.
                    If General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).Id = Nothing Then
                        Requerimiento = Requerimiento + EspacioBlanco + ".Id:" + vNothing + vbCrLf
                    Else
                        Requerimiento = Requerimiento + EspacioBlanco + ".Id:" + General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).Id.ToString + "<br>" + vbCrLf
                    End If


                    If General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).Item = Nothing Then
                        Requerimiento = Requerimiento + EspacioBlanco + ".Item:" + vNothing + vbCrLf
                    Else
                        Requerimiento = Requerimiento + EspacioBlanco + ".Item:" + General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).Item.ToString + "<br>" + vbCrLf
                    End If


                    If General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).MotivoBaja = Nothing Then
                        Requerimiento = Requerimiento + EspacioBlanco + ".MotivoBaja:" + vNothing + vbCrLf
                    Else
                        Requerimiento = Requerimiento + EspacioBlanco + ".MotivoBaja:" + General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).MotivoBaja.ToString + "<br>" + vbCrLf
                    End If

                    If General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).CodigoTipoDocumento = Nothing Then
                        Requerimiento = Requerimiento + EspacioBlanco + ".CodigoTipoDocumento:" + vNothing + vbCrLf
                    Else
                        Requerimiento = Requerimiento + EspacioBlanco + ".CodigoTipoDocumento:" + General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).CodigoTipoDocumento.ToString + "<br>" + vbCrLf
                    End If

                    If General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).SerieDocumento = Nothing Then
                        Requerimiento = Requerimiento + EspacioBlanco + ".SerieDocumento:" + vNothing + vbCrLf
                    Else
                        Requerimiento = Requerimiento + EspacioBlanco + ".SerieDocumento:" + General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).SerieDocumento.ToString + "<br>" + vbCrLf
                    End If
                    If General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).NumeroDocumento = Nothing Then
                        Requerimiento = Requerimiento + EspacioBlanco + ".NumeroDocumento:" + vNothing + vbCrLf
                    Else
                        Requerimiento = Requerimiento + EspacioBlanco + ".NumeroDocumento:" + General.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).NumeroDocumento.ToString + "<br>" + vbCrLf
                    End If

                Next

            End If
            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf
            ' idcomprobantecliente is an Integer, so = Nothing is the same as = 0. A value of 0
            ' prints "IDComprobanteCliente [Nothing]" and 15 prints "[15]".
            If idcomprobantecliente = Nothing Then
                Requerimiento = Requerimiento & "IDComprobanteCliente [Nothing]<br>" + vbCrLf
            Else
                Requerimiento = Requerimiento & "IDComprobanteCliente [" + idcomprobantecliente.ToString + "]<br>" + vbCrLf
            End If
            Requerimiento = Requerimiento & "____________________________________<br>" + vbCrLf

            ' Example: Ruc " 123 " trimmed to "123", FechaEmision "E" and codigo "C.xml" give the
            ' file "RA_123_E_C.txt". A second call with the same values on the same day is saved
            ' as "RA_123_E_C_2.txt".
            Dim nombre_archivo As String = "RA" + "_" + General.oENEmpresa.Ruc.ToString.Trim() + "_" + General.oENNumeradosNoEmitidosCab.FechaEmision
            ' crear_archivo_plano strips the "<br>" markers, and the vbCrLf breaks leave one field
            ' per line in the file.
            Return crear_archivo_plano(Requerimiento.ToString(), ruta + "\Mapeos", (nombre_archivo + "_" + codigo.Replace(".xml", ".txt")), General.oENEmpresa.Ruc.ToString())

        Catch ex As Exception

            ' On an exception the same file name is rebuilt and the message is written ahead of
            ' the partial dump, so a failed mapping still leaves a file. The return value is
            ' crear_archivo_plano's result.
            Dim nombre_archivo As String = "RA" + "_" + General.oENEmpresa.Ruc.ToString.Trim() + "_" + General.oENNumeradosNoEmitidosCab.FechaEmision
            Return crear_archivo_plano(ex.Message + "<br>" + vbCrLf + Requerimiento.ToString(), ruta + "\Mapeos", (nombre_archivo + "_" + codigo.Replace(".xml", ".txt")), General.oENEmpresa.Ruc.ToString())

        End Try

    End Function

#End Region

End Class

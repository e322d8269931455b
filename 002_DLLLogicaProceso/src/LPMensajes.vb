' Reads mail settings from XML files in the application's base directory, decrypted through
' ADComprobante, and sends HTML mail through the DLL_AccesoDatos classes. PrepararCorreo fills a
' cConfig passed ByRef and decides by send type whether mail may go out. PrepareCorreosAdicionales
' appends per-RUC recipients to CorreoCopia, so it must run after CorreoCopia is loaded.
' EnvioCorreo then sends to that CorreoCopia list.
Imports DLL_AccesoDatos
Imports System.Xml
Imports System.Xml.XPath
Partial Public Class LPMensajes
    'Declaraciones 
    Private fechaDefault As Date
    Private EspacioBlanco As String = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
    Private vNothing As String = "::Nothing<br>"

#Region "Metodos privados"

    'Envia correo electronico
    Private Function EnvioCorreo(ByVal cConfiguracion As cConfig, ByVal Asunto As String, ByVal Contenido As String) As Boolean
        Try
            Dim Mensaje As New DLL_AccesoDatos.cMensaje
            'Se envia el mensaje..

            With Mensaje
                .Servidor = cConfiguracion.IPServCorreo
                .De = New System.Net.Mail.MailAddress(cConfiguracion.CorreoOrigen)
                ' Recipients come from CorreoCopia, not CorreoDestino, so addresses appended by
                ' PrepareCorreosAdicionales are included.
                .Para = cConfiguracion.CorreoCopia
                .Asunto = Asunto
                .Adjunto = ""
                .Contenido = Contenido
                .IsHTML = True
            End With
            Dim Correo As New DLL_AccesoDatos.Correo
            Correo.EnviarMensaje(Mensaje)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    'Prepara logs correo
    Private Function PrepararCorreo(ByRef cConfiguracion As cConfig, ByVal Tipoenvio As Integer) As Boolean
        Try
            Dim ruta As String = AppDomain.CurrentDomain.BaseDirectory() & "\ConfiguracionCorreos.xml"
            ' When the file is missing, cConfiguracion keeps its incoming values and the type
            ' check below still runs on them.
            If IO.File.Exists(ruta) = True Then
                Dim dsDatos As New DataSet
                dsDatos.ReadXml(ruta)
                Dim _ClsUtil As New ADComprobante
                ' A failed decryption returns False before any setting is copied.
                If _ClsUtil.DesencriptarDatos_DataSet(dsDatos) = False Then Return False
                If dsDatos.Tables.Count > 0 Then
                    'INFORMACION DE CORREOS UTILIZADO PARA ALERTAS
                    With cConfiguracion
                        ' Only the first row of the first table is read; an empty table or a
                        ' missing column throws and ends in False.
                        .EnviarAlerta = CType(dsDatos.Tables(0).Rows(0).Item("EnviarAlerta"), Integer)
                        .IPServCorreo = CType(dsDatos.Tables(0).Rows(0).Item("IPServCorreo"), String)
                        .CorreoOrigen = CType(dsDatos.Tables(0).Rows(0).Item("CorreoOrigen"), String)
                        .CorreoCopia = CType(dsDatos.Tables(0).Rows(0).Item("CorreoCopia"), String)
                        .CorreoDestino = CType(dsDatos.Tables(0).Rows(0).Item("CorreoDestino"), String)

                        'CORREO - LOG
                        .correo_archivo_texto = CType(dsDatos.Tables(0).Rows(0).Item("Correo_Texto"), String)
                        .Ruta_log_correo = CType(dsDatos.Tables(0).Rows(0).Item("Ruta_log_correo"), String)
                    End With
                End If
            End If

            ' Type 1 requires EnviarAlerta to be "1", and type 2 requires correo_archivo_texto to
            ' be "1"; any other type passes with True.
            If Tipoenvio = 1 Then
                If cConfiguracion.EnviarAlerta <> "1" Then Return False
            ElseIf Tipoenvio = 2 Then
                If cConfiguracion.correo_archivo_texto <> "1" Then Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    'Prepara correos adicionales
    Private Function PrepareCorreosAdicionales(ByRef cConfiguracion As cConfig, ByVal Metodo As String, ByVal Ruc As String) As Boolean
        Try
            ' An empty RUC returns False and leaves the configuration unchanged.
            If Ruc = "" Then Return False

            Dim correos As String = ""

            'CORREOS ADICIONALES
            Dim ruta As String = AppDomain.CurrentDomain.BaseDirectory() & "\ConfiguracionCorreosAdicionales.xml"
            If IO.File.Exists(ruta) = True Then
                Dim dsDatos As New DataSet
                dsDatos.ReadXml(ruta)
                Dim _ClsUtil As New ADComprobante
                ' Here a failed decryption returns True, leaving CorreoCopia as it was.
                If _ClsUtil.DesencriptarDatos_DataSet(dsDatos) = False Then Return True
                If dsDatos.Tables.Count > 0 Then

                    For i As Integer = 0 To dsDatos.Tables.Count - 1
                        ' Only the first table whose name contains "R" plus the RUC is used; the
                        ' loop stops there even when the method column is absent.
                        If dsDatos.Tables(i).TableName.Contains("R" & Ruc) = True Then
                            If dsDatos.Tables(i).Columns.Contains(Metodo) = True Then
                                ' A flag of "1" takes the table's Correos list, "0" returns False,
                                ' and any other value adds nothing.
                                If CType(dsDatos.Tables(i).Rows(0).Item(Metodo), String) = "1" Then
                                    correos = ";" & CType(dsDatos.Tables(i).Rows(0).Item("Correos"), String)
                                ElseIf CType(dsDatos.Tables(i).Rows(0).Item(Metodo), String) = "0" Then
                                    Return False
                                End If
                            End If
                            Exit For
                        End If
                    Next
                End If

                With cConfiguracion
                    .CorreoCopia = .CorreoCopia & correos
                End With
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class

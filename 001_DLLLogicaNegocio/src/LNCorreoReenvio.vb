' Handles a request to resend a voucher by e-mail. It loads the database configuration, checks
' that the issuer's masters are active and that the caller is authenticated, validates the request
' fields, and then registers the resend through the data-access layer. The three validators run in
' a fixed order (presence, length, format), each returns Nothing when its checks pass, and the
' first failure is returned. Codes 1 to 18 identify field errors, 0 is success, and 99 covers
' missing input, master, authentication and unexpected failures.
Imports log4net
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports System.Globalization

Public Class LNCorreoReenvio

    ''' <summary>
    ''' Each instance gets its own logger, named after this class.
    ''' </summary>
    Dim log As ILog = LogManager.GetLogger(GetType(LNCorreoReenvio))

#Region "Longitudes"
    ''' <summary>
    ''' These limits apply after LimpiarCadena. RUC, voucher type, series and template code must
    ''' have exactly this length, the number has a maximum, and the subject and mail fields have a
    ''' size limit.
    ''' </summary>
    Const TRuc As Integer = 11
    Const TTipoComprobante As Integer = 2
    Const TSerie As Integer = 4
    Const TNumero As Integer = 8
    Const TCorreo As Integer = 1000
    Const TAsunto As Integer = 100
    Const TCodigoPlantilla As Integer = 3
#End Region

    ''' <summary>
    ''' Returns inside the Try skip the output log below, so "Parametros de salida" is logged only
    ''' for the registration result or a caught exception. Exceptions become code 99 with the
    ''' exception message.
    ''' </summary>
    Public Function ReenviarCorreo(enEntradaReenvio As ENEntradaReenvio) As ENSalidaReenvio

        log.Info("Proceso Iniciado")
        Dim conf As New ENxmlFACT
        Dim mensaje As String = ""
        conf.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"

        ' The culture change applies to the current thread and stays in effect after this call
        ' returns, so later date and number formatting on that thread is affected too.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        Dim respuesta As ENSalidaReenvio = Nothing

        Try

            ' Configuration is checked and loaded before the request itself is inspected.
            If Not (IO.File.Exists(conf.RutaXml)) Then
                LNModuloGeneral.Validacion("No se encuentra el archivo de configuración.")
            End If

            If Not (ADComprobante.CargarClase(conf, mensaje)) Then
                LNModuloGeneral.Validacion("Hubo un error al cargar el archivo de configuración.")
            End If

            If enEntradaReenvio Is Nothing Then
                Return New ENSalidaReenvio(99, "No se envió ningún parámetro.")
            End If

            Dim paramIn As String = ""

            ' A serialization failure only replaces the logged text with the error message; the
            ' request still goes on.
            Try
                paramIn = Newtonsoft.Json.JsonConvert.SerializeObject(enEntradaReenvio)
            Catch ex As Exception
                paramIn = ex.Message.ToString
            End Try

            log.Info(String.Format("Parametros de entradas {0}", paramIn))

            Dim objMaestroActivo As New LNMaestroActivo
            Dim objListMaestroActivo As New ENMaestrosActivos

            ' MaestrosActivados fills objListMaestroActivo and mensaje, and the same failure
            ' message goes to both the log and the caller.
            If Not objMaestroActivo.MaestrosActivados(enEntradaReenvio.RucEmisor, objListMaestroActivo, mensaje) Then
                log.Error(mensaje)
                Return New ENSalidaReenvio(99, mensaje)
            End If

            'Validar Autenticidad
            Dim mensajeCliente As String = ""
            ' On failure the returned description is whatever EstaAutenticado put in
            ' mensajeCliente. The message in mensaje goes only to the log.
            If Not LNModuloGeneral.EstaAutenticado(enEntradaReenvio.RucEmisor, enEntradaReenvio, mensaje, mensajeCliente) Then
                log.Error(mensaje)
                log.Info("Proceso terminado.")
                Return New ENSalidaReenvio(99, mensajeCliente)
            End If

            'Validar existencias
            respuesta = ValidarExistencias(enEntradaReenvio)
            ' A non-Nothing value is the first error found and is returned unchanged.
            If respuesta IsNot Nothing Then
                Return respuesta
            End If

            'Validar long
            respuesta = ValidarLongitudes(enEntradaReenvio)
            If respuesta IsNot Nothing Then
                Return respuesta
            End If

            'validar formato
            respuesta = ValidarFormato(enEntradaReenvio)
            If respuesta IsNot Nothing Then
                Return respuesta
            End If

            'Registrar
            respuesta = New ADCorreoReenvio().RegistrarCorreoReenvio(enEntradaReenvio)
            ' A Nothing result from registration counts as success. Any response the data layer
            ' returns is passed back as it is.
            If respuesta Is Nothing Then
                respuesta = New ENSalidaReenvio(0, "Proceso realizado satisfactoriamente.")
            End If

        Catch ex As Exception
            respuesta = New ENSalidaReenvio
            respuesta.Codigo = 99
            respuesta.Descripcion = ex.Message
            log.Error(ex.Message, ex)
        End Try

        Dim paramOut As String = ""

        Try
            paramOut = Newtonsoft.Json.JsonConvert.SerializeObject(respuesta)
        Catch ex As Exception
            paramOut = ex.Message.ToString
        End Try
        log.Info(String.Format("Parametros de salida {0}", paramOut))

        log.Info("Proceso terminado.")
        Return respuesta
    End Function

    ''' <summary>
    ''' Checks presence in the order RUC, type, series, number and mail, and reports only the first
    ''' missing field. Subject, copy addresses and template are not required here.
    ''' </summary>
    Public Function ValidarExistencias(enEntradaReenvio As ENEntradaReenvio) As ENSalidaReenvio
        With enEntradaReenvio
            If Utilitarios.EsCadenaVacia(.RucEmisor) Then
                Return New ENSalidaReenvio(1, "No se ha enviado el RUC emisor.")
            ElseIf Utilitarios.EsCadenaVacia(.TipoComprobante) Then
                Return New ENSalidaReenvio(3, "No se ha enviado el tipo de comprobante.")
            ElseIf Utilitarios.EsCadenaVacia(.Serie) Then
                Return New ENSalidaReenvio(4, "No se ha enviado la serie del comprobante.")
            ElseIf Utilitarios.EsCadenaVacia(.Numero) Then
                Return New ENSalidaReenvio(5, "No se ha enviado el número del comprobante.")
            ElseIf Utilitarios.EsCadenaVacia(.Correo) Then
                Return New ENSalidaReenvio(6, "No se ha enviado el correo.")
            Else
                Return Nothing
            End If
        End With
    End Function

    ''' <summary>
    ''' For example, a RUC that is 10 characters long after LimpiarCadena fails the exact check and
    ''' returns code 7 before any other field is looked at. The number uses a maximum, so "123"
    ''' passes while a 9-digit number gives code 10.
    ''' </summary>
    Public Function ValidarLongitudes(enEntradaReenvio As ENEntradaReenvio) As ENSalidaReenvio
        With enEntradaReenvio
            If Not Utilitarios.LongitudExacta(Utilitarios.LimpiarCadena(.RucEmisor), TRuc) Then
                Return New ENSalidaReenvio(7, String.Format("El RUC del emisor debe constar de {0} dígitos.", TRuc))
            ElseIf Not Utilitarios.LongitudExacta(Utilitarios.LimpiarCadena(.TipoComprobante), TTipoComprobante) Then
                Return New ENSalidaReenvio(8, String.Format("El tipo de comprobante debe contar de {0} caracteres.", TTipoComprobante))
            ElseIf Not Utilitarios.LongitudExacta(Utilitarios.LimpiarCadena(.Serie), TSerie) Then
                Return New ENSalidaReenvio(9, String.Format("La serie del comprobante debe constar de {0} caracteres.", TSerie))
            ElseIf Not Utilitarios.LongitudMaxima(Utilitarios.LimpiarCadena(.Numero), TNumero) Then
                Return New ENSalidaReenvio(10, String.Format("El número del comprobante debe constar como máximo de {0} dígitos.", TNumero))
            ElseIf Utilitarios.ExcedeTamanio(Utilitarios.LimpiarCadena(.Asunto), TAsunto) Then
                Return New ENSalidaReenvio(11, String.Format("El asunto del correo no debe exceder los {0} caracteres.", TAsunto))
            ElseIf Utilitarios.ExcedeTamanio(Utilitarios.LimpiarCadena(.Correo), TCorreo) Then
                Return New ENSalidaReenvio(15, String.Format("El valor de correo no debe exceder los {0} caracteres.", TCorreo))
            ElseIf Utilitarios.ExcedeTamanio(Utilitarios.LimpiarCadena(.CorreoCC), TCorreo) Then
                Return New ENSalidaReenvio(16, String.Format("El valor de correocc no debe exceder los {0} caracteres.", TCorreo))
            ElseIf Utilitarios.ExcedeTamanio(Utilitarios.LimpiarCadena(.CorreoCCO), TCorreo) Then
                Return New ENSalidaReenvio(17, String.Format("El valor de correocco no debe exceder los {0} caracteres.", TCorreo))
            ElseIf Not Utilitarios.LongitudExacta(Utilitarios.LimpiarCadena(.TipoPlantilla), TCodigoPlantilla, True) Then
                Return New ENSalidaReenvio(18, String.Format("El código del tipo de plantilla debe constar de {0} caracteres.", TCodigoPlantilla))
            Else
                Return Nothing
            End If
        End With
    End Function

    ''' <summary>
    ''' Codes 12, 13 and 14 map to the main, copy and blind-copy addresses, each checked after
    ''' LimpiarCadena, and the first one that fails FormatoCorreo is returned.
    ''' </summary>
    Public Function ValidarFormato(enEntradaReenvio As ENEntradaReenvio) As ENSalidaReenvio
        With enEntradaReenvio
            If Not Utilitarios.FormatoCorreo(Utilitarios.LimpiarCadena(.Correo)) Then
                Return New ENSalidaReenvio(12, "El formato del correo no es válido.")
            ElseIf Not Utilitarios.FormatoCorreo(Utilitarios.LimpiarCadena(.CorreoCC)) Then
                Return New ENSalidaReenvio(13, "El formato del correoCC no es válido.")
            ElseIf Not Utilitarios.FormatoCorreo(Utilitarios.LimpiarCadena(.CorreoCCO)) Then
                Return New ENSalidaReenvio(14, "El formato del correoCCO no es válido.")
            Else
                Return Nothing
            End If
        End With
    End Function

End Class

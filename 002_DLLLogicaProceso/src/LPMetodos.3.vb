' Registers a company's exchange rate after a chain of guard checks. Each failing check puts a
' message in the ByRef Cadena and returns False. The steps run in this order: the thread culture
' is fixed, the configuration file is located and loaded through ADComprobante.CargarClase, and
' the request is checked for null, active masters, authentication, integration type and the rate's
' range. Only then does oADTipoCambio.Registrar store the rate. The oENxmlFACT, oADTipoCambio and
' Log members belong to the class, so the configuration load has to happen before any data call.
Imports DLL_LogicaNegocio
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports System.IO
Imports System.Web
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Globalization
Imports System.Threading
Imports Libreria.XML.Facturacion
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Newtonsoft.Json
Partial Public Class LPMetodos

    Public Function RegistrarTipoCambio(ByVal oENEnvioTipoCambio As ENEnvioTipoCambio, _
                                        ByRef Cadena As String) As Boolean

        ' The culture is set to es-PE and its separators are then overridden, so numbers use "."
        ' for decimals and "," for groups and short dates read yyyy/MM/dd whatever the server's
        ' defaults are. The change stays on the current thread after this method returns.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")

        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        Dim _Cadena As String
        ' The configuration path is built from the application base directory, and a missing file
        ' stops the method before any database work.
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        Try
            If Not File.Exists(oENxmlFACT.RutaXml) Then
                Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return False
            End If

        Catch ex As Exception
            Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return False
        End Try

        If Not ADComprobante.CargarClase(oENxmlFACT, Cadena) Then
            Return False
        End If

        ' Parameters are logged before the null check, and CapturarParametros receives Nothing for
        ' every slot except the first.
        Log.Info(CapturarParametros(oENEnvioTipoCambio, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        Dim oLNMaestroActivo As LNMaestroActivo
        Dim oENMaestrosActivos As ENMaestrosActivos
        oLNMaestroActivo = New LNMaestroActivo
        oENMaestrosActivos = New ENMaestrosActivos

        If oENEnvioTipoCambio Is Nothing Then
            Cadena = "No se ha especificado los atributos de la entidad "
            Log.Error(Cadena)
            Return False
        End If

        ' A null Ruc is passed to the active-masters check as an empty string.
        If oLNMaestroActivo.MaestrosActivados(CStr(IIf(oENEnvioTipoCambio.Ruc Is Nothing, "", oENEnvioTipoCambio.Ruc)), oENMaestrosActivos, Cadena) = False Then
            Log.Error(Cadena)
            Return False
        End If

        Dim mensajeAutenticacion As String = ""


        ' On failure the caller receives mensajeAutenticacion, while the Cadena filled by the
        ' check is what gets logged.
        If (LNModuloGeneral.EstaAutenticado(oENEnvioTipoCambio.Ruc, oENEnvioTipoCambio, Cadena, mensajeAutenticacion) = False) Then
            Log.Error(Cadena)
            Log.Info("Proceso terminado.")
            Cadena = mensajeAutenticacion
            Return False
        End If

        ' The integration type is validated only when it is present and not blank after trimming.
        If oENEnvioTipoCambio.TipoIntegracion IsNot Nothing Then
            If oENEnvioTipoCambio.TipoIntegracion.ToString().Trim().Length > 0 Then
                Dim oLNConsultas As New LNComprobante
                Dim dtValidarTipoIntegracion As DataTable = oLNConsultas.ValidarTipoGeneracion(oENEnvioTipoCambio.TipoIntegracion.ToString().Trim())

                If dtValidarTipoIntegracion Is Nothing Then
                    _Cadena = String.Format("Empresa {0} no existe el tipo de integracion {1} en el tipo de cambio", oENEnvioTipoCambio.Ruc.ToString(), oENEnvioTipoCambio.TipoIntegracion.ToString().Trim())
                    Cadena = _Cadena
                    Log.Error(Cadena)
                    Return False
                End If

                ' Only the first cell of the first row is read, and Val turns it into a number, so
                ' "0" or non-numeric text rejects the type. A table with no rows lets it pass.
                If dtValidarTipoIntegracion.Rows.Count > 0 Then
                    If Val(dtValidarTipoIntegracion.Rows(0)(0).ToString()) = 0 Then
                        _Cadena = String.Format("Empresa {0} no existe el tipo de integracion {1} en el tipo de cambio", oENEnvioTipoCambio.Ruc.ToString(), oENEnvioTipoCambio.TipoIntegracion.ToString().Trim())
                        Cadena = _Cadena
                        Log.Error(Cadena)
                        Return False
                    End If
                End If
            End If
        End If

        Dim valor As Integer
        ' The rate must lie in the open range 0 to 100. For example, 3.75 reaches Registrar, 0 and
        ' -1 are rejected, and 100 is rejected by the greater-or-equal check.
        Dim Resultado As Boolean
        'Validacion de tipo de cambio usando decimales


        If oENEnvioTipoCambio.TipoCambio = 0 OrElse Convert.ToDouble(oENEnvioTipoCambio.TipoCambio) = 0 Then
            Cadena = (oENEnvioTipoCambio.Ruc.ToString() + " ,el tipo de cambio debe ser mayor a 0")
            Log.Error(Cadena)
            Return False
        ElseIf oENEnvioTipoCambio.TipoCambio < 0 Then
            Cadena = (oENEnvioTipoCambio.Ruc.ToString() + " ,el tipo de cambio no puede ser negativo")
            Log.Error(Cadena)
            Return False
        ElseIf oENEnvioTipoCambio.TipoCambio >= 100 Then
            Cadena = (oENEnvioTipoCambio.Ruc.ToString() + " ,el tipo de cambio no puede mayor o igual a 100")
            Log.Error(Cadena)
            Return False
        Else
            ' Registrar's return code chooses the outcome: 0 means a rate already exists for that
            ' date, -1 an unknown company, -2 an inactive or unregistered currency, -3 a disabled
            ' company. Any other value counts as success.
            valor = oADTipoCambio.Registrar(oENEnvioTipoCambio)

            Select Case valor
                Case 0
                    Cadena = "Ya existe registrado un tipo de cambio para la fecha indicada"
                    Resultado = False
                Case -1
                    Cadena = "La empresa especificada no existe en nuestra base de datos"
                    Resultado = False
                Case -2
                    Cadena = "La moneda especificada no se encuentra activa o registrada en la base de datos"
                    Resultado = False
                Case -3
                    Cadena = "La empresa se encuentra deshabilitada"
                    Resultado = False
                Case Else
                    Cadena = "Se registro el tipo de cambio correctamente"
                    Resultado = True
            End Select

            ' Success and failure messages are both logged at Info level before the result is
            ' returned.
            Log.Info(Cadena)
            Log.Info("Proceso terminado.")
            Return Resultado
        End If
    End Function

End Class

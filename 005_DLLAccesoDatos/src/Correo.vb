' Holds application settings and email message data, and sends email over SMTP. cConfig is a
' container of get/set properties with no logic of its own. cMensaje carries one message: a sender
' address, semicolon-separated recipient and copy lists, subject, body, an optional attachment
' path, the SMTP host and an HTML flag. Correo.EnviarMensaje takes a filled cMensaje, builds a
' MailMessage, sends it through an SmtpClient for that host, and disposes both before returning.
' WENComprobante exposes one shared byte array that any code in the program can read or replace.
Imports System.Net.Mail
''' <summary>
''' Every property reads and writes its backing field directly, with no validation, defaults or
''' conversion. Values such as TimeOut, Puerto and TimeOutSQL therefore stay as the strings they
''' were set to, and any parsing is left to the code that reads them. Until assigned, string fields
''' are Nothing and Intervalo and EnviarAlerta are 0.
''' </summary>
Public Class cConfig

    Private strRutaLog As String
    Private strRutaConex As String
    Private intIntervalo As Integer
    Private intEnviarAlerta As Integer
    Private strCorreoOrigen As String
    Private strCorreoCopia As String
    Private strCuentaBCPSoles As String
    Private strCuentaBCPDolares As String
    Private strCuentaContinentalSoles As String
    Private strCuentaContinentalDolares As String
    Private strCuentaInterbankSoles As String
    Private strCuentaInterbankDolares As String
    Private strCuentaBancoNacionSoles As String
    Private strCorreoDestino As String
    Private strAsunto As String
    Private strCuerpoCorreo As String
    Private strRutaArchivoErrorConexion As String
    Private strServidor As String
    Private strBaseDatos As String
    Private strUsuario As String
    Private strContrasenia As String
    Private strIPServCorreo As String
    Private strTimeOut As String
    Private strAuxiliar As String
    Private strPuerto As String
    ''' <summary>
    ''' Correos
    ''' </summary>
    Private strCorreoOrigenXML As String
    Private strCorreoDestinoXML As String
    Private strAsuntoXML As String
    Private strCuerpoCorreoXML As String
    ''' <summary>
    ''' Conexion de primer MSSQL
    ''' </summary>
    Private strServidorSQL As String
    Private strBaseDatosSQL As String
    Private strUsuarioSQL As String
    Private strContraseniaSQL As String
    Private strTimeOutSQL As String
    ''' <summary>
    ''' Nuevos parametros
    ''' </summary>
    Private _strcorreo_texto As String
    Private _Ruta_log_correo As String

    Public Property PropRutaLog() As String
        Get
            Return strRutaLog
        End Get
        Set(ByVal Value As String)
            strRutaLog = Value
        End Set
    End Property

    Public Property PropRutaConex() As String
        Get
            Return strRutaConex
        End Get
        Set(ByVal Value As String)
            strRutaConex = Value
        End Set
    End Property

    Public Property Intervalo() As Integer
        Get
            Return intIntervalo
        End Get
        Set(ByVal Value As Integer)
            intIntervalo = Value
        End Set
    End Property

    Public Property EnviarAlerta() As Integer
        Get
            Return intEnviarAlerta
        End Get
        Set(ByVal Value As Integer)
            intEnviarAlerta = Value
        End Set
    End Property

    Public Property CorreoOrigen() As String
        Get
            Return strCorreoOrigen
        End Get
        Set(ByVal Value As String)
            strCorreoOrigen = Value
        End Set
    End Property

    Public Property CorreoCopia() As String
        Get
            Return strCorreoCopia
        End Get
        Set(ByVal Value As String)
            strCorreoCopia = Value
        End Set
    End Property

    Public Property CuentaBCPSoles() As String
        Get
            Return strCuentaBCPSoles
        End Get
        Set(ByVal Value As String)
            strCuentaBCPSoles = Value
        End Set
    End Property

    Public Property CuentaBCPDolares() As String
        Get
            Return strCuentaBCPDolares
        End Get
        Set(ByVal Value As String)
            strCuentaBCPDolares = Value
        End Set
    End Property

    Public Property CuentaContinentalSoles() As String
        Get
            Return strCuentaContinentalSoles
        End Get
        Set(ByVal Value As String)
            strCuentaContinentalSoles = Value
        End Set
    End Property

    Public Property CuentaContinentalDolares() As String
        Get
            Return strCuentaContinentalDolares
        End Get
        Set(ByVal Value As String)
            strCuentaContinentalDolares = Value
        End Set
    End Property

    Public Property CuentaInterbankSoles() As String
        Get
            Return strCuentaInterbankSoles
        End Get
        Set(ByVal Value As String)
            strCuentaInterbankSoles = Value
        End Set
    End Property

    Public Property CuentaInterbankDolares() As String
        Get
            Return strCuentaInterbankDolares
        End Get
        Set(ByVal Value As String)
            strCuentaInterbankDolares = Value
        End Set
    End Property

    Public Property CuentaBancoNacionSoles() As String
        Get
            Return strCuentaBancoNacionSoles
        End Get
        Set(ByVal Value As String)
            strCuentaBancoNacionSoles = Value
        End Set
    End Property

    Public Property CorreoDestino() As String
        Get
            Return strCorreoDestino
        End Get
        Set(ByVal Value As String)
            strCorreoDestino = Value
        End Set
    End Property

    Public Property Asunto() As String
        Get
            Return strAsunto
        End Get
        Set(ByVal Value As String)
            strAsunto = Value
        End Set
    End Property

    Public Property CuerpoCorreo() As String
        Get
            Return strCuerpoCorreo
        End Get
        Set(ByVal Value As String)
            strCuerpoCorreo = Value
        End Set
    End Property

    Public Property RutaArchivoErrorConexion() As String
        Get
            Return strRutaArchivoErrorConexion
        End Get
        Set(ByVal Value As String)
            strRutaArchivoErrorConexion = Value
        End Set
    End Property

    Public Property Servidor() As String
        Get
            Return strServidor
        End Get
        Set(ByVal Value As String)
            strServidor = Value
        End Set
    End Property

    Public Property BaseDatos() As String
        Get
            Return strBaseDatos
        End Get
        Set(ByVal Value As String)
            strBaseDatos = Value
        End Set
    End Property

    Public Property Usuario() As String
        Get
            Return strUsuario
        End Get
        Set(ByVal Value As String)
            strUsuario = Value
        End Set
    End Property

    Public Property Contrasenia() As String
        Get
            Return strContrasenia
        End Get
        Set(ByVal Value As String)
            strContrasenia = Value
        End Set
    End Property

    Public Property IPServCorreo() As String
        Get
            Return strIPServCorreo
        End Get
        Set(ByVal Value As String)
            strIPServCorreo = Value
        End Set
    End Property

    Public Property TimeOut() As String
        Get
            Return strTimeOut
        End Get
        Set(ByVal Value As String)
            strTimeOut = Value
        End Set
    End Property

    Public Property Auxiliar() As String
        Get
            Return strAuxiliar
        End Get
        Set(ByVal Value As String)
            strAuxiliar = Value
        End Set
    End Property


    Public Property Puerto() As String
        Get
            Return strPuerto
        End Get
        Set(ByVal Value As String)
            strPuerto = Value
        End Set
    End Property

    ''' <summary>
    ''' Para el correo
    ''' </summary>

    Public Property CorreoOrigenXML() As String
        Get
            Return strCorreoOrigenXML
        End Get
        Set(ByVal Value As String)
            strCorreoOrigenXML = Value
        End Set
    End Property

    Public Property CorreoDestinoXML() As String
        Get
            Return strCorreoDestinoXML
        End Get
        Set(ByVal Value As String)
            strCorreoDestinoXML = Value
        End Set
    End Property

    Public Property AsuntoXML() As String
        Get
            Return strAsuntoXML
        End Get
        Set(ByVal Value As String)
            strAsuntoXML = Value
        End Set
    End Property

    ' correo
    Public Property CuerpoCorreoXML() As String
        Get
            Return strCuerpoCorreoXML
        End Get
        Set(ByVal Value As String)
            strCuerpoCorreoXML = Value
        End Set
    End Property

    Public Property ServidorSQL() As String
        Get
            Return strServidorSQL
        End Get
        Set(ByVal Value As String)
            strServidorSQL = Value
        End Set
    End Property

    Public Property BaseDatosSQL() As String
        Get
            Return strBaseDatosSQL
        End Get
        Set(ByVal Value As String)
            strBaseDatosSQL = Value
        End Set
    End Property

    Public Property UsuarioSQL() As String
        Get
            Return strUsuarioSQL
        End Get
        Set(ByVal Value As String)
            strUsuarioSQL = Value
        End Set
    End Property

    Public Property ContraseniaSQL() As String
        Get
            Return strContraseniaSQL
        End Get
        Set(ByVal Value As String)
            strContraseniaSQL = Value
        End Set
    End Property

    Public Property TimeOutSQL() As String
        Get
            Return strTimeOutSQL
        End Get
        Set(ByVal Value As String)
            strTimeOutSQL = Value
        End Set
    End Property

    Public Property correo_archivo_texto() As String
        Get
            Return _strcorreo_texto
        End Get
        Set(ByVal value As String)
            _strcorreo_texto = value
        End Set
    End Property

    Public Property Ruta_log_correo() As String
        Get
            Return _Ruta_log_correo
        End Get
        Set(ByVal Value As String)
            _Ruta_log_correo = Value
        End Set
    End Property
End Class

''' <summary>
''' Carries everything EnviarMensaje needs for one email. Para and Copia are single strings with
''' addresses separated by ';', Adjunto is a file path, and Servidor is the SMTP host name handed to
''' SmtpClient. De is already a MailAddress and is assigned straight to the message's From.
''' </summary>
Public Class cMensaje
    Private mServidor As String
    Private mDe As MailAddress
    Private mPara As String
    Private mCopia As String
    Private mAsunto As String
    Private mAdjunto As String
    Private mContenido As String
    Private mIsHtml As Boolean


    Public Property Servidor() As String
        Get
            Return mServidor
        End Get
        Set(ByVal Value As String)
            mServidor = Value
        End Set
    End Property
    Public Property De() As MailAddress
        Get
            Return mDe
        End Get
        Set(ByVal Value As MailAddress)
            mDe = Value
        End Set
    End Property
    ''' <summary>
    ''' EnviarMensaje splits this on ';' and adds every piece to To without filtering. It must
    ''' therefore hold at least one address, and each piece, including any after a trailing ';', has
    ''' to be an address the collection accepts.
    ''' </summary>
    Public Property Para() As String
        Get
            Return mPara
        End Get
        Set(ByVal Value As String)
            mPara = Value
        End Set
    End Property
    Public Property Copia() As String
        Get
            Return mCopia
        End Get
        Set(ByVal Value As String)
            mCopia = Value
        End Set
    End Property
    Public Property Asunto() As String
        Get
            Return mAsunto
        End Get
        Set(ByVal Value As String)
            mAsunto = Value
        End Set
    End Property
    ''' <summary>
    ''' Empty or Nothing means no attachment. A path to a file that does not exist is skipped
    ''' without error.
    ''' </summary>
    Public Property Adjunto() As String
        Get
            Return mAdjunto
        End Get
        Set(ByVal Value As String)
            mAdjunto = Value
        End Set
    End Property
    Public Property Contenido() As String
        Get
            Return mContenido
        End Get
        Set(ByVal Value As String)
            mContenido = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied to MailMessage.IsBodyHtml, so Contenido is sent as HTML when True and as plain text
    ''' when False, the default.
    ''' </summary>
    Public Property IsHTML() As Boolean
        Get
            Return mIsHtml
        End Get
        Set(ByVal Value As Boolean)
            mIsHtml = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds no fields, so one instance can be reused for any number of messages.
''' </summary>
Public Class Correo

    ''' <summary>
    ''' Builds a MailMessage from vMensaje, sends it synchronously, and disposes the SMTP client and
    ''' the message before returning. Any failure while building or sending reaches the caller as a
    ''' new System.Exception carrying only the original message text.
    ''' </summary>
    Public Sub EnviarMensaje(ByVal vMensaje As cMensaje)
        Try
            ' The Using block disposes the message on every exit path. MailMessage.Dispose also
            ' disposes its attachments, which releases the file opened for Adjunto.
            Using oMensaje As New MailMessage
            Dim oSmtp As SmtpClient
            With oMensaje
                .From = vMensaje.De

                Dim lMails() As String
                lMails = Split(vMensaje.Para, ";")

                For i As Integer = 0 To lMails.Length - 1
                    .To.Add(lMails(i))
                Next

                If vMensaje.Copia <> "" Then
                    For Each sCopia As String In Split(vMensaje.Copia, ";")
                        If sCopia <> "" Then .CC.Add(sCopia)
                    Next
                End If

                .Subject = vMensaje.Asunto
                .Body = vMensaje.Contenido

                'Adjuntar archivo 
                If vMensaje.Adjunto <> "" Then
                    ' Checked before constructing Attachment, since that constructor opens the
                    ' file. A mistyped or missing path leaves the message without an attachment
                    ' instead of failing.
                    If System.IO.File.Exists(vMensaje.Adjunto) = True Then
                        .Attachments.Add(New Attachment(vMensaje.Adjunto))
                    End If
                End If

                .IsBodyHtml = vMensaje.IsHTML
            End With

            ' Only the host is given, so port, credentials and SSL come from SmtpClient defaults
            ' or the application's mail settings.
            oSmtp = New SmtpClient(vMensaje.Servidor)
            Try
                ' Send blocks until the server accepts or refuses the message. Finally closes the
                ' client's connection even when Send throws, before the outer Catch rethrows.
                oSmtp.Send(oMensaje)
            Finally
                oSmtp.Dispose()
            End Try
            End Using

        Catch ex As Exception
            ' The original exception is replaced. Callers get a plain System.Exception with the
            ' same Message but without the original type, inner exception or stack trace, so
            ' handlers looking for SmtpException or FormatException will not match.
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class

Public Module WENComprobante
    ''' <summary>
    ''' As a public module field this is a single array shared by all code in the program. It starts
    ''' as Nothing, and every reader sees whatever was assigned last.
    ''' </summary>
    Public Comprobante() As Byte
End Module

''' <summary>
''' Tipoenvio of LPMensajes.PrepararCorreo: 1 sends only when EnviarAlerta is "1", like the other
''' "Datos Mapeados" mails.
''' </summary>
Public Enum enuCorreosMaestro
    MailRegistroOtorgados = 1
End Enum

''' <summary>
''' Plain data holder describing one logged process. It carries database connection data, including
''' the password, as plain string properties.
''' </summary>
Public Class EntidadLog
    ''' <summary>
    ''' Constructor por defecto de la clase
    ''' </summary>
    Sub New()
        ' Starting at Date.MinValue lets an unset process date be told apart from any real date.
        FechaProceso = Date.MinValue
    End Sub

    ''' <summary>
    ''' Indica si proviene de un servicio web
    ''' </summary>
    Public Property EsServicio As Boolean

    ''' <summary>
    ''' Fecha a la que se inicia el proceso
    ''' </summary>
    Property FechaProceso As Date

    ''' <summary>
    ''' There is no default path, so this stays Nothing until a caller assigns it.
    ''' </summary>
    Property RutaLog As String
    ''' <summary>
    ''' Nombre del servidor
    ''' </summary>
    Property Servidor As String
    ''' <summary>
    ''' Nombre de la base de datos
    ''' </summary>
    Property BaseDatos As String
    ''' <summary>
    ''' Usuario logeado
    ''' </summary>
    Property Usuario As String
    ''' <summary>
    ''' Contraseña de acceso
    ''' </summary>
    Property Contrasenia As String
    ''' <summary>
    ''' Clase
    ''' </summary>
    Property Clase As String
    ''' <summary>
    ''' Tipo de comprobante seleccionado
    ''' </summary>
    Property TipoComprobante As String
    ''' <summary>
    ''' Serie del comprobante
    ''' </summary>
    Property Serie As String
    ''' <summary>
    ''' Numero de comprobante
    ''' </summary>
    Property Numero As String
    Property IdEmpresa As String
    ''' <summary>
    ''' Indica el proceso en el cual fue lanzado, ejm: Generacion XML, Comunicacion GDR, etc.
    ''' </summary>
    Property Solucion As String
    Property Metodo As String
End Class

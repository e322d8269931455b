Namespace ConsultarXML
''' <summary>
''' Clase que contiene los datos necesario para realizar una consulta a Feel
''' </summary>
Public Class ENSConsultarXMLComprobante
    Inherits ENSeguridad

    Public Property Ruc As String

    Public Property TipoComprobante As String

    Public Property Serie As String

    ''' <summary>
    ''' An Integer, so a number sent with leading zeros loses them here.
    ''' </summary>
    Public Property Numero As Integer

    Public Property TipoConsulta As String

End Class
End Namespace

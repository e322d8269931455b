''' <summary>
''' Request of Obtener_XML and Obtener_PDF. IndicadorComprobante 0 or 1 asks for an issued
''' receipt; any other value asks for a supplier document.
''' </summary>
Public Class ENPeticion
    Inherits ENSeguridad

    Public Property Ruc As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property IndicadorComprobante As Integer

End Class

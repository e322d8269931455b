' Plain data holder for a receiver with string-only properties. It covers classification codes,
' address parts such as ubigeo, street, province and district, a country code, and contact
' details.
#Region "Librerías"

#End Region

Public Class ENReceptor
    Public Property Categoria() As String
    Public Property Codigo() As String
    Public Property Segmento() As String
    Public Property Ruta() As String
    Public Property Zona() As String
    Public Property Region() As String
    Public Property Ubigeo() As String
    Public Property Calle() As String
    Public Property Urbanizacion() As String
    Public Property Provincia() As String
    Public Property Departamento() As String
    Public Property Distrito() As String
    ''' <summary>
    ''' Every property here is a String auto-property, so each starts as Nothing and has no enforced
    ''' format or length.
    ''' </summary>
    Public Property CodPais() As String
    Public Property Telefono() As String
    Public Property ContactoCodigo() As String
    Public Property ContactoNombre() As String
    Public Property ContactoTelefono() As String
    Public Property ContactoFax() As String
    Public Property ContactoNota() As String
#Region "Constructores"

#End Region
End Class

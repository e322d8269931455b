''' <summary>
''' Holds name, address and phone fields as plain String properties with no validation, so any left
''' unset stay Nothing.
''' </summary>
Public Class ENNotificacion
    Public Property NombreComercial() As String
    Public Property Ubigeo() As String
    Public Property Calle() As String
    Public Property Urbanizacion() As String
    Public Property Provincia() As String
    Public Property Departamento() As String
    Public Property Distrito() As String
    Public Property CodPais() As String
    Public Property Telefono() As String
  

End Class

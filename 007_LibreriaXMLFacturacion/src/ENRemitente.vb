''' <summary>
''' Descripción breve de ENRemitente
''' </summary>
Public Class ENRemitente


    ''' <summary>
    ''' Same String address fields as ENConsignatario without Nombre or Codigo; none are validated,
    ''' so unset ones stay Nothing.
    ''' </summary>
    Public Property RazonSocial() As String
    Public Property Ubigeo() As String
    Public Property Direccion() As String
    Public Property Urbanizacion() As String
    Public Property Provincia() As String
    Public Property Departamento() As String
    Public Property Distrito() As String
    Public Property CodigoPais() As String
    Public Property Telefono() As String

End Class

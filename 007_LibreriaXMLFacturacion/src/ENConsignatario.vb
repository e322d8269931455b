''' <summary>
''' Descripción breve de ENConsignatario
''' </summary>
Public Class ENConsignatario

    ''' <summary>
    ''' Every property is a plain String with no validation, so any value left unset stays Nothing
    ''' and callers must check before use.
    ''' </summary>
    Public Property Nombre() As String
    Public Property Codigo() As String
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

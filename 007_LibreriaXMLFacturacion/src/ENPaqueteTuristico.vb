' Simple data holder for three string properties that describe a person.
#Region "Librerías"

#End Region

Public Class ENPaqueteTuristico
    Public Property NumeroDocumento() As String
    Public Property TipoDocumento() As String
    Public Property NombreApellido() As String
#Region "Constructores"

#End Region
End Class

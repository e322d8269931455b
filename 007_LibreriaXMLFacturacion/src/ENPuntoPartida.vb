''' <summary>
''' Mirrors ENPuntoLlegada's seven String fields as an unrelated type, so one cannot be assigned to
''' the other.
''' </summary>
Public Class ENPuntoPartida
    Public Property CodigoPais As String
    Public Property Distrito As String
    Public Property Departamento As String
    Public Property Provincia As String
    Public Property Urbanizacion As String
    Public Property Direccion As String
    Public Property Ubigeo As String
End Class

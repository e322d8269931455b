''' <summary>
''' Seven String address fields with no validation, matching ENPuntoPartida member for member yet a
''' distinct type.
''' </summary>
Public Class ENPuntoLlegada
    Public Property CodigoPais As String
    Public Property Distrito As String
    Public Property Departamento As String
    Public Property Provincia As String
    Public Property Urbanizacion As String
    Public Property Direccion As String
    Public Property Ubigeo As String
End Class

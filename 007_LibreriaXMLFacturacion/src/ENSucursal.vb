''' <summary>
''' Describes a branch's contact and location data as plain strings. Ubigeo and CodPais are text, so
''' leading zeros are kept.
''' </summary>
Public Class ENSucursal

    Public Property Telefono As String
    Public Property Departamento As String
    Public Property Provincia As String
    Public Property Distrito As String
    Public Property Direccion As String
    Public Property Nombre As String
    Public Property Fax As String
    Public Property CodPais As String
    Public Property Ubigeo As String
    Public Property Urbanizacion As String

End Class

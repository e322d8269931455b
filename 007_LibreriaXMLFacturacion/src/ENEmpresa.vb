''' <summary>
''' Holds one company's identity, address, contact and status data with no behavior. The tax number
''' and the names are strings. Each of department, province and district has both a name and a code.
''' IdEmpresa, IdPais, IdEstado, IdUsuario and IdTipoDocumento are Int32 values that default to
''' zero. There is also a separate string establishment code and a Buscar string.
''' </summary>
Public Class ENEmpresa

    Public Property TipoDocumentoIdentificacion As String
    Public Property IdEmpresa As Int32
    Public Property Ruc As String
    Public Property NombreComercial As String
    Public Property RazonSocial As String
    Public Property Departamento As String
    Public Property CodDepartamento As String
    Public Property Provincia As String
    Public Property CodProvincia As String
    Public Property Distrito As String
    Public Property CodDistrito As String
    Public Property Urbanizacion As String
    Public Property Calle As String
    Public Property IdPais As Int32
    Public Property IdEstado As Int32
    Public Property IdUsuario As Int32
    Public Property Buscar As String
    Public Property CodPais As String
    Public Property IdTipoDocumento As Int32
    Public Property CodigoTipoDocumento As String
    Public Property Telefono As String
    Public Property Web As String
    Public Property Fax As String
    Public Property Correo As String
    Public Property CodigoEstablecimientoSUNAT As String

End Class

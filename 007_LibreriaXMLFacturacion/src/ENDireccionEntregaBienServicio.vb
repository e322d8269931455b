''' <summary>
''' Holds an address split into seven string parts, with CodDistrito and CodPais as code strings
''' beside the name strings. No property is checked against another, and unset ones stay Nothing.
''' </summary>
Public Class ENDireccionEntregaBienServicio
    Public Property CodDistrito As String
    Public Property Calle As String
    Public Property Urbanizacion As String
    Public Property Provincia As String
    Public Property Departamento As String
    Public Property Distrito As String
    Public Property CodPais As String
End Class

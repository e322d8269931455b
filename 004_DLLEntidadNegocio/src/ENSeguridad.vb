''' <summary>
''' Base of the request entities: the caller's credentials, carried the same way as General and
''' ENComprobante carry them. LNModuloGeneral.EstaAutenticado reads them.
''' </summary>
Public Class ENSeguridad

    Public Property Autenticacion As Libreria.XML.Facturacion.ENAutenticacion

End Class

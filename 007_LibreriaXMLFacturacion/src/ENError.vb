''' <summary>
''' Mutable data holder with no logic. Its properties are split into two regions. The first
''' describes one message record: sending type, document number, generation time, message type and
''' text, receipt type and company id. The second sits under a region named for search fields and
''' adds text filters, two Date properties and an Integer IdError.
''' </summary>
Public Class ENError

#Region "Campos"
    Public Property Tipo_Envio() As String
    Public Property Numero_Documento() As String
    Public Property Fecha_Generacion() As DateTime
    Public Property Tipo_Mensaje() As String
    Public Property Mensaje() As String
    Public Property TipoComprobante() As String
    Public Property IdEmpresa() As Integer
#End Region

#Region "Campos Busqueda"
    Public Property Proyecto As String
    Public Property Clase As String
    Public Property Metodo As String
    Public Property Descripcion As String
    Public Property FechaI As Date
    Public Property FechaF As Date
    Public Property Tipo As String
    Public Property Numero As String
    Public Property Serie As String
    Public Property IdError As Integer
    Public Property TipoBusqueda As String
#End Region

End Class

''' <summary>
''' Parameters of Facturacion.usp_ConsultaComprobanteIndividual. Comprobante is the kind of
''' document (1 receipt, 2 daily summary, 3 voidance notice); Idempresa travels as text.
''' </summary>
Public Class ENconsultaparametros

    Public Property Idempresa As String
    Public Property Comprobante As Integer
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property FechaEmision As Date
    Public Property IdComprobanteCliente As Integer

End Class

''' <summary>
''' Code and value pair linked through IdComprobante, with the same shape as
''' ENComprobantePropiedadesAdicionales.
''' </summary>
Public Class ENComprobantePropiedadesAdicionalesInvoice
    Public Property IdComprobantePropiedadesAdicionalesInvoice As Integer
    Public Property IdComprobante As Integer
    Public Property Codigo As String
    Public Property Valor As String
End Class

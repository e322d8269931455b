''' <summary>
''' Daily summary of boletas sent by RegistrarResumen.
''' </summary>
Public Class ENResumen
    Inherits ENSeguridad

    Public Property RucEmpresa As String
    Public Property TipoDocumento As String
    Public Property FechaEmision As Date
    Public Property FechaGeneracion As Date
    Public Property Correlativo As Integer
    Public Property ResumenDetalle As List(Of ENResumenDetalle)

End Class

''' <summary>
''' One range of boletas of the summary. NumeroInicial and NumeroFinal are text; numeric values
''' are rewritten without leading zeros.
''' </summary>
Public Class ENResumenDetalle

    Public Property TipoDocumento As String
    Public Property Serie As String
    Public Property NumeroInicial As String
    Public Property NumeroFinal As String
    Public Property Moneda As String
    Public Property Total As Decimal
    Public Property TotalCargos As Decimal
    Public Property TotalGravadas As Decimal
    Public Property TotalExonerada As Decimal
    Public Property TotalInafectas As Decimal
    Public Property TotalExportacion As Decimal
    Public Property TotalGratuito As Decimal
    Public Property ResumenDetalleImpuesto As List(Of ENResumenDetalleImpuesto)

End Class

Public Class ENResumenDetalleImpuesto

    Public Property CodigoTipoImpuesto As String
    Public Property ImporteTotal As Decimal
    Public Property ImporteExplicito As Decimal

End Class

''' <summary>
''' Identifies a summary by IdResumen together with a company Ruc.
''' </summary>
Public Class ENResumenComprobante

    Public Property IdResumen As Integer
    Public Property Ruc As String

End Class

''' <summary>
''' Plain data holder with one Integer property, Item, and six String properties, with no logic or
''' validation.
''' </summary>
Public Class ENNumeradosNoEmitidos
    Public Property Id() As String
    Public Property MotivoBaja() As String
    Public Property CodigoTipoDocumento() As String
    Public Property Item() As Integer
    Public Property SerieDocumento() As String
    Public Property NumeroDocumento() As String
    Public Property CodigoTipoComprobanteRef() As String
End Class

Public Class ENEnvioTipoCambio
    Inherits ENSeguridad

    Public Property Ruc As String
    Public Property CodigoMoneda As String
    Public Property TipoCambio As Decimal
    Public Property FechaTipoCambio As Date
    ''' <summary>
    ''' Sent to the database as @TipoGeneracion; the web method sets "WS" when it is blank.
    ''' </summary>
    Public Property TipoIntegracion As String

End Class

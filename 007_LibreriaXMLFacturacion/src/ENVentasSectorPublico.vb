''' <summary>
''' Plain holder of four unvalidated strings naming an expediente, an executing unit, a contract and
''' a process.
''' </summary>
Public Class ENVentasSectorPublico

    Public Property NumeroExpediente As String
    Public Property CodigoUnidadEjecutora As String
    Public Property NumeroContrato As String
    Public Property NumeroProceso As String

End Class

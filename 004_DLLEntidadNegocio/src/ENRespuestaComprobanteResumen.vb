''' <summary>
''' Answer of a receipt query: Codigo and Mensaje give the outcome, the receipt fields identify the
''' receipt, and Resumen holds its daily summary. New(codigo, mensaje) builds an outcome-only
''' answer.
''' </summary>
Public Class ENRespuestaComprobanteResumen

    Public Property Codigo As Integer
    Public Property Mensaje As String
    Public Property Estado As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    ''' <summary>
    ''' Left Nothing by New(codigo, mensaje).
    ''' </summary>
    Public Property Resumen As ENResumenConsultado

    Public Sub New()

    End Sub

    Public Sub New(codigo As Integer, mensaje As String)
        Me.Codigo = codigo
        Me.Mensaje = mensaje
    End Sub

End Class

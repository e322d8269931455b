''' <summary>
''' Pairs a Long IdComprobanteCliente with a Motivo text. Both properties just read and write
''' private fields, so unset values stay 0 and Nothing.
''' </summary>
Public Class ENComprobanteComunicacionBaja

    Private _IdComprobanteCliente As Long
    Private _Motivo As String

    Public Property IdComprobanteCliente() As Long
        Get
            Return _IdComprobanteCliente
        End Get
        Set(ByVal Value As Long)
            _IdComprobanteCliente = Value
        End Set
    End Property

    Public Property Motivo() As String
        Get
            Return _Motivo
        End Get
        Set(ByVal Value As String)
            _Motivo = Value
        End Set
    End Property

End Class

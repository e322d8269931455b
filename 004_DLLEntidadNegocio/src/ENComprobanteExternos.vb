''' <summary>
''' Identifies a comprobante by Ruc, TipoComprobante, Serie and Numero, each a String kept in a
''' private field and stored unchanged. Numero is text here but an Integer on
''' ENSConsultarXMLComprobante, so any conversion between the two is left to the callers.
''' </summary>
Public Class ENComprobanteExternos

    Private _TipoComprobante As String
    Private _serie As String
    Private _Numero As String
    Private _Ruc As String


    Public Property Ruc() As String
        Get
            Return _Ruc
        End Get
        Set(ByVal Value As String)
            _Ruc = Value
        End Set
    End Property


    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(ByVal Value As String)
            _Numero = Value
        End Set
    End Property


    Public Property Serie() As String
        Get
            Return _serie
        End Get
        Set(ByVal Value As String)
            _serie = Value
        End Set
    End Property


    Public Property TipoComprobante() As String
        Get
            Return _TipoComprobante
        End Get
        Set(ByVal Value As String)
            _TipoComprobante = Value
        End Set
    End Property

End Class

''' <summary>
''' Carries two Decimal totals, TotalImpuesto and TotalNeto, through field-backed properties. Both
''' start at 0, and neither is computed from the other.
''' </summary>
Public Class ENMontosAdicionales

    Private _TotalImpuesto As Decimal
    Private _TotalNeto As Decimal

    Public Property TotalImpuesto() As Decimal
        Get
            Return _TotalImpuesto
        End Get
        Set(ByVal Value As Decimal)
            _TotalImpuesto = Value
        End Set
    End Property

    Public Property TotalNeto() As Decimal
        Get
            Return _TotalNeto
        End Get
        Set(ByVal Value As Decimal)
            _TotalNeto = Value
        End Set
    End Property

End Class

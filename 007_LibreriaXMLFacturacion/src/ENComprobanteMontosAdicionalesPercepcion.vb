''' <summary>
''' Montos adicionales de la percepción: los montos de ENComprobanteMontosAdicionales más el régimen y la tasa
''' </summary>
Public Class ENComprobanteMontosAdicionalesPercepcion
    Inherits ENComprobanteMontosAdicionales

    Public Property CodigoRegimen As String
    Public Property TasaAplicada As Decimal
End Class

''' <summary>
''' Holds an integer Indicador with decimal Porcentaje and Monto; nothing here derives Monto from
''' Porcentaje, so a caller can set values that disagree.
''' </summary>
Public Class ENDescuentoCargoDetalleIGV
    Public Property Indicador As Integer
    Public Property Porcentaje As Decimal
    Public Property Monto As Decimal
End Class

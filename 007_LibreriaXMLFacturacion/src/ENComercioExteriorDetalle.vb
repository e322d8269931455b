''' <summary>
''' Holds two integer identifiers, a decimal Paquetes count, and the decimals PesoNeto and
''' PesoBruto, each beside its own string property. Nothing here checks that the two weights agree
''' or that the identifiers are set, and unset numbers default to zero.
''' </summary>
Public Class ENComercioExteriorDetalle

    Public Property IdComercioExteriorDetalle() As Integer
    Public Property IdComprobanteDetalle() As Integer
    Public Property Paquetes() As Decimal
    Public Property PesoNetoUnidad() As String
    Public Property PesoNeto() As Decimal
    Public Property PesoBrutoUnidad() As String
    Public Property PesoBruto() As Decimal
End Class

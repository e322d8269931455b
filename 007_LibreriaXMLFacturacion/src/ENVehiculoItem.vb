''' <summary>
''' Holds a flat set of descriptive String fields, Integer counts such as Ejes, Asientos, Pasajeros,
''' Ruedas and Cilindros, and Decimal measures such as Cilindrada, weights and dimensions. It uses
''' Decimal where the other amount classes use Double. Strings start as Nothing and numbers as zero,
''' and nothing here validates ranges or keeps weights or dimensions consistent with each other.
''' </summary>
Public Class ENVehiculoItem
    Public Property PlacaVehiculo As String
    Public Property Categoria As String
    Public Property Marca As String
    Public Property Modelo As String
    Public Property Color As String
    Public Property Motor As String
    Public Property Combustible As String
    Public Property FormRodante As String
    Public Property VIN As String
    Public Property ChasisSerie As String
    Public Property AFabricacion As String
    Public Property AModelo As String
    Public Property Version As String
    Public Property Ejes As Integer
    Public Property Asientos As Integer
    Public Property Pasajeros As Integer
    Public Property Ruedas As Integer
    Public Property Carroceria As String
    Public Property Potencia As String
    Public Property Cilindros As Integer
    Public Property Cilindrada As Decimal
    Public Property PesoBruto As Decimal
    Public Property PesoNeto As Decimal
    Public Property CargaUtil As Decimal
    Public Property Longitud As Decimal
    Public Property Altura As Decimal
    Public Property Ancho As Decimal
End Class

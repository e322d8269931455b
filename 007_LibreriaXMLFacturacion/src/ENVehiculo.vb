''' <summary>
''' Holds descriptive data about one vehicle: identification (plate, VIN, serial and engine
''' numbers), make and model, physical dimensions and weights, engine and drivetrain data, and
''' service or insurance references such as work order, claim and policy numbers. It has no logic.
''' Measures such as dimensions, axles, wheels, doors, displacement and mileage are Double, the two
''' years are Integer, and power, load capacity and gross weight are kept as text. Numeric
''' properties start at zero and strings at Nothing, so an unset numeric field cannot be told apart
''' from a real zero.
''' </summary>
Public Class ENVehiculo

    Public Property MedidaLlantas As String
    Public Property Aro As String
    Public Property Peso As Double
    Public Property Clase As String
    Public Property CargaUtil As String
    Public Property PesoBruto As String
    Public Property Pasajeros As String
    Public Property Asiento As String
    Public Property Categoria As String
    Public Property Puertas As Double
    Public Property Alto As Double
    Public Property DistribucionEjes As Double
    Public Property largo As Double
    Public Property Ancho As Double
    Public Property TipoNeumatico As String
    Public Property Ejes As Double
    Public Property PotenciaKW As String
    Public Property PotenciaHP As String
    Public Property Ruedas As Double
    Public Property Transmision As String
    Public Property Traccion As String
    Public Property Cilindrada As Double
    Public Property Cilindros As Double
    Public Property Carroceria As String
    Public Property Combustible As String
    Public Property Color As String
    Public Property Motor As String
    Public Property AnioFabricacion As Integer
    Public Property AnioModelo As Integer
    Public Property Serie As String
    Public Property Placa As String
    Public Property Modelo As String
    Public Property Marca As String
    Public Property Kilometro As Double
    Public Property NroOrdenTrabajo As String
    Public Property Zona As String
    Public Property NroPedido As String
    Public Property Version As String
    Public Property FormulaRodante As String
    Public Property PotenciaMotor As String
    Public Property Asegurado As String
    Public Property Siniestro As String
    Public Property Poliza As String
    Public Property Propietario As String
    Public Property ModeloMotor As String
    Public Property SerieMotor As String
    Public Property Vin As String
    Public Property CentroCarga As String

End Class

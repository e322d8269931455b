''' <summary>
''' Datos del hospedaje (códigos 4000 a 4009): los valores de ENPaisPasaporte, ENPaisResidencia,
''' ENFechaIngresoPais, ENFechaIngresoHospedaje, ENFechaSalidaHospedaje y ENDiasPermanencia,
''' y el paquete turístico
''' </summary>
Public Class ENHospedaje
    Public Property PaisPasaporte As String
    Public Property PaisResidencia As String
    Public Property FechaIngresoPais As DateTime
    Public Property FechaIngresoHospedaje As DateTime
    Public Property FechaSalidaHospedaje As Date
    Public Property DiasPermanencia As Int32
    Public Property FechaConsumo As Date
    Public Property PaqueteTuristico As ENPaqueteTuristico
End Class

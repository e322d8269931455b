''' <summary>
''' Holds a CodigoMTC string, four independent Double quantities and an integer Indicador; no
''' property is computed from another, and nothing here keeps them consistent.
''' </summary>
Public Class ENDetraccionVehiculo
    Public Property CodigoMTC As String
    Public Property CargaUtil As Double
    Public Property CargaTM As Double
    Public Property ValorTM As Double
    Public Property ValorPreliminar As Double
    Public Property Indicador As Integer
End Class

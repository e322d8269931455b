''' <summary>
''' Plain data holder with no logic or validation: three Double amounts, two Date values and six
''' String fields, with HoraPago kept as text apart from FechaPago.
''' </summary>
Public Class ENPrepago
    Public Property PrecioReal As Double
    Public Property Descripcion As String
    Public Property CodigoInstruccion As String
    Public Property HoraPago As String
    Public Property FechaPago As Date
    Public Property FechaRecepcion As Date
    Public Property Monto As Double
    Public Property valor As Double
    Public Property Codigo As String
    Public Property RucEmisor As String
    Public Property TipoDocumentoIdentidad As String
End Class

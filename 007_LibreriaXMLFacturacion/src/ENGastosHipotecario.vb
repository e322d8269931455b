''' <summary>
''' Créditos hipotecarios del item (códigos 7001 a 7011 del catálogo 55)
''' </summary>
Public Class ENGastosHipotecario
    ''' <summary>
    ''' All eleven fields are text, so codes keep any leading zeros exactly as sent.
    ''' </summary>
    Public Property CodigoTipoPrestamo As String
    Public Property CodigoIndicador As String
    Public Property NumeroPartidaRegistral As String
    Public Property NumeroContrato As String
    ''' <summary>
    ''' The grant date is a String, not a Date, so its format is whatever the caller supplies.
    ''' </summary>
    Public Property FechaOtorgaCredito As String
    Public Property CodigoUbigeo As String
    Public Property Direccion As String
    Public Property Urbanizacion As String
    Public Property Provincia As String
    Public Property Distrito As String
    Public Property Departamento As String
End Class

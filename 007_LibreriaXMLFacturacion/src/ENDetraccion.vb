''' <summary>
''' Groups the parts of a detraction as lists of code-value entries, plus a Double code. Each list
''' is created empty with the object, so callers can add items without a null check.
''' </summary>
Public Class ENDetraccion

    Public Property Porcentaje() As New List(Of ENPorcentaje)
    Public Property BienesServicios() As New List(Of ENBienesServicios)
    Public Property Monto() As New List(Of ENMonto)
    Public Property NumeroCuenta() As New List(Of ENNumeroCuenta)
    Public Property RecursosHidrobiologicos() As New List(Of ENRecursosHidrobiologicos)
    Public Property ValorReferencial() As New List(Of ENValorReferencial)

    Public Property TransporteBienes() As New List(Of ENTransporteBienes)
    Public Property CodigoBienServicio As Double

End Class

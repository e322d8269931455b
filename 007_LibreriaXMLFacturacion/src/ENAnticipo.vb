''' <summary>
''' Advance totals with their detail lines; the constructor starts AnticipoDetalle as an empty list
''' rather than Nothing.
''' </summary>
Public Class ENAnticipo
    Public Property TotalAPagar As Double
    Public Property PrecioReal As Double
    Public Property TotalAnticipo As Double
    Public Property AnticipoDetalle As List(Of ENAnticipoDetalle)

    Sub New()
        AnticipoDetalle = New List(Of ENAnticipoDetalle)
    End Sub
End Class

''' <summary>
''' Pairs a string code with a Date value, which defaults to Date.MinValue when unset.
''' </summary>
Public Class ENFechaSalidaHospedaje

    Public Property Codigo As String
    Public Property Valor As Date

End Class

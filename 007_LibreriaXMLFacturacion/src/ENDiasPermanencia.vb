''' <summary>
''' Pairs a string code with an Int32 value, which defaults to zero when unset.
''' </summary>
Public Class ENDiasPermanencia

    Public Property Codigo As String
    Public Property Valor As Int32

End Class

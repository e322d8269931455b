''' <summary>
''' Holds origin and destination Ubigeo codes, each with its address line, for one item.
''' </summary>
Public Class ENCartaPorteAereoItem

    Public Property CodigoUbigeoOrigen As String
    Public Property DireccionOrigen As String
    Public Property CodigoUbigeoDestino As String
    Public Property DireccionDestino As String

End Class

''' <summary>
''' Data holder pairing a CodigoAfectacion string with a CodigoCaso string, with no behaviour.
''' </summary>
Public Class EnCasoNegocio

    Public Property CodigoAfectacion As String
    Public Property CodigoCaso As String

End Class

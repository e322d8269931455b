''' <summary>
''' Información adicional del item
''' </summary>
Public Class ENInformacionAdicionalDetalle
    Public Property Placa As String
    Public Property PartidaArancelaria As String
End Class

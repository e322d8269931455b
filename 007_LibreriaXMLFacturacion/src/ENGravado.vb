''' <summary>
''' Combines a Double total with four nested breakdown objects, each Nothing until a caller assigns
''' it, so readers must check before use.
''' </summary>
Public Class ENGravado
    Public Property Total As Double
    Public Property GravadoIGV As ENGravadoIGV
    Public Property GravadoISC As ENGravadoISC
    Public Property GravadoOTROS As ENGravadoOTROS
    Public Property GravadoIVAP As ENGravadoIVAP
End Class

''' <summary>
''' Five String fields; the three dates are text, so format and parsing fall to callers.
''' </summary>
Public Class ENRegaliaPetrolera
    Public Property AprobacionContrato As String
    Public Property AreaContratada As String
    Public Property FechaInicio As String
    Public Property FechaFin As String
    Public Property FechaPago As String
End Class

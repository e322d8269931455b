''' <summary>
''' Groups five amount objects into one container; each reference is Nothing until assigned, so
''' callers must check before reading nested totals.
''' </summary>
Public Class ENMontosTotales
    Public Property Gravado As ENGravado
    Public Property Inafecto As ENInafecto
    Public Property Exonerado As ENExonerado
    Public Property Gratuito As ENGratuito
    Public Property Exportacion As ENExportacion
End Class

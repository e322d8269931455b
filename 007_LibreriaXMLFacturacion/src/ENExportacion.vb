''' <summary>
''' Carries a single Total amount, stored as a Double value.
''' </summary>
Public Class ENExportacion
    Public Property Total As Double
End Class

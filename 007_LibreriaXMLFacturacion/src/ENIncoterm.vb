''' <summary>
''' Wraps a single String value, which is Nothing until set, and does not validate its contents.
''' </summary>
Public Class ENIncoterm
    Public Property Valor As String
End Class

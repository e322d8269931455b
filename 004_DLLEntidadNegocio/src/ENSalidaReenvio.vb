Public Class ENSalidaReenvio

    Public Property Codigo As Integer
    Public Property Descripcion As String

    ''' <summary>
    ''' Needed by the web service serializer and by the object initializer of ADCorreoReenvio.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(codigo As Integer, descripcion As String)
        Me.Codigo = codigo
        Me.Descripcion = descripcion
    End Sub

End Class

''' <summary>
''' Bundles a name, a required flag, a System.Type and an integer size, all set together by the
''' constructor and left writable afterwards.
''' </summary>
Public Class Cardinalidad
    Public Property Nombre As String
    Public Property Obligatorio As Boolean
    Public Property Tipo As System.Type
    Public Property Tamanio As Integer
    Public Sub New(nombre As String, obligatorio As Boolean, tipo As System.Type, tamanio As Integer)
        Me.Nombre = nombre
        Me.Obligatorio = obligatorio
        Me.Tipo = tipo
        Me.Tamanio = tamanio
    End Sub
End Class

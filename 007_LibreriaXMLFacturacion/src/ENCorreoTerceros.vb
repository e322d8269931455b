''' <summary>
''' Plain data holder with three string properties: a recipient, a subject and a template.
''' </summary>
Public Class ENCorreoTerceros

    Public Property ToReceive As String
    Public Property Subject As String
    Public Property Template As String

End Class

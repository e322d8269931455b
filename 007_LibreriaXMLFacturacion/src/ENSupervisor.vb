''' <summary>
''' Pairs a supervisor's name with a phone number, both as unvalidated strings.
''' </summary>
Public Class ENSupervisor

    Public Property Nombre As String
    Public Property Telefono As String

End Class

''' <summary>
''' Carries five independent string properties; none is checked or derived from another, and unset
''' ones stay Nothing.
''' </summary>
Public Class ENComercializacion
    Public Property LeyMineral As String
    Public Property NroResolucionAutoriza As String
    Public Property NroRegistroEspecial As String
    Public Property NroDeclaracionCompromiso As String
    Public Property CodigoConcesionMinera As String
End Class

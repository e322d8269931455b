''' <summary>
''' Carries seven independent string properties; even NumeroCuota and Ciclo are text, so this type
''' enforces no numeric range or format.
''' </summary>
Public Class ENEducacion
    Public Property CodAlumno As String
    Public Property Facultad As String
    Public Property Sede As String
    Public Property Ciclo As String
    Public Property NumeroCuota As String
    Public Property NombreAlumno As String
    Public Property CarreraAcademica As String
End Class

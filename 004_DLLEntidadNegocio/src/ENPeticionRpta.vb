''' <summary>
''' Request for the answers of a company from a date: RucEmpresa, Codigo (one character) and
''' FechaPeticion.
''' </summary>
Public Class ENPeticionRpta
    Inherits ENSeguridad

    Public Property RucEmpresa As String
    Public Property Codigo As String
    Public Property FechaPeticion As Date

End Class

''' <summary>
''' The same request for the answers of the summaries (RecepcionarRespuestaResumen).
''' </summary>
Public Class ENPeticionRespuestaResumen
    Inherits ENPeticionRpta

End Class

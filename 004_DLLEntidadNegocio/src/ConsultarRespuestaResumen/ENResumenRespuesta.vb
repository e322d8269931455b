' Response data for a submitted summary: its name, type, client summary id, issue and response
' dates, a numeric response code with description, and a list of detail lines, plus the members
' inherited from ENSeguridad.
Namespace ConsultarRespuestaResumen
''' <summary>
''' Descripción breve de ENResumenRespuesta.
''' </summary>
Public Class ENResumenRespuesta
    Inherits ENSeguridad

#Region "Constructor"
#End Region

#Region "Campos"

#End Region

#Region "Propiedades"

    Public Property NombreResumen As String

    Public Property FechaEmisionResumen As Date

    Public Property FechaRespuesta As Date

    Public Property IdResumenCliente As Integer

    Public Property CodigoRespuesta As Integer

    Public Property DescripcionRespuesta As String


    Public Property DetalleRespuesta As List(Of String)


    Public Property TipoResumen As String

#End Region
End Class
End Namespace

''' <summary>
''' Module-level shared state: connection string text and one ENxmlFACT instance.
''' </summary>
Public Module ADVariables
    Public ConexionBD As String
    Public oENXML As New ENxmlFACT()
End Module

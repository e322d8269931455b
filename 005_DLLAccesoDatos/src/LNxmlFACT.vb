''' <summary>
''' Hands the given ENxmlFACT object to a new ADxmlFACT's ObtenerConfiguracion.
''' </summary>
Public Class LNxmlFACT
    Public Function ObtenerConfiguracion(oENConfigXml As DLL_AccesoDatos.ENxmlFACT) As Boolean
        Dim oADconfigXml As New ADxmlFACT
        oADconfigXml.ObtenerConfiguracion(oENConfigXml)
    End Function
End Class

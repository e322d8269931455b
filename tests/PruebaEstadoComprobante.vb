Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Xunit

''' <summary>
''' RegistrarOtorgamiento, ConsultarEstadoComprobante y ConfirmarEstadoComprobante sobre dos facturas
''' registradas (F921-1 y F921-2), que PruebaEstadoComprobante.sql siembra sin estados en lugar de
''' registrarlas por el servicio.
''' </summary>
Public Class PruebaEstadoComprobante
    Private Const Ns As String = "http://tempuri.org/"

    Private Shared Sub Sembrar()
        Dim archivo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "PruebaEstadoComprobante.sql")
        Dim inicio As New ProcessStartInfo("psql", "-h 127.0.0.1 -U efacturacion -d efacturacion -X -q -v ON_ERROR_STOP=1 -f """ & archivo & """")
        inicio.UseShellExecute = False
        inicio.EnvironmentVariables("PGPASSWORD") = "efacturacion"
        Using psql = Process.Start(inicio)
            psql.WaitForExit()
            Assert.Equal(0, psql.ExitCode)
        End Using
    End Sub

    Private Shared Function Otorgar(ParamArray numeros As String()) As XmlElement
        Dim lista = String.Concat(numeros.Select(Function(n) "<ENComprobanteOtorgar><TipoComprobante>01</TipoComprobante><Serie>F921</Serie><Numero>" & n &
            "</Numero><FechaOtorgamiento>2020-04-02T10:20:30</FechaOtorgamiento></ENComprobanteOtorgar>"))
        Return Servicio.Llamar("RegistrarOtorgamiento", "<oENPeticionOtorgamiento>" & Servicio.Autenticacion() & "<RucEmpresa>" & Servicio.RucEmpresa &
            "</RucEmpresa><ENComprobanteOtorgar>" & lista & "</ENComprobanteOtorgar></oENPeticionOtorgamiento>")
    End Function

    ''' <summary>Estados de F921-numero en la consulta de la empresa.</summary>
    Private Shared Function Estado(numero As String) As XmlElement
        Dim respuesta = Servicio.Llamar("ConsultarEstadoComprobante", "<oENPeticionEstadoComprobante>" & Servicio.Autenticacion() & "<RucEmpresa>" &
            Servicio.RucEmpresa & "</RucEmpresa><CantidadComprobantes>100000</CantidadComprobantes></oENPeticionEstadoComprobante>")
        Return respuesta.GetElementsByTagName("ENListaEstadoComprobante", Ns).Cast(Of XmlElement)().
            Single(Function(e) Servicio.Valor(e, "Serie") = "F921" AndAlso Servicio.Valor(e, "Numero") = numero)
    End Function

    Private Shared Function Confirmar(lista As String) As XmlElement
        Return Servicio.Llamar("ConfirmarEstadoComprobante", "<oENPeticionConfirmacion>" & Servicio.Autenticacion() & "<RucEmpresa>" & Servicio.RucEmpresa &
            "</RucEmpresa>" & lista & "</oENPeticionConfirmacion>")
    End Function

    <Fact>
    Public Sub OtorgaLasDosFacturasRegistradasYRechazaLaDesconocida()
        Sembrar()
        Dim respuesta = Otorgar("1", "2", "3")
        Assert.Equal("2", Servicio.Valor(respuesta, "Resultado"))
        Assert.Equal("Se otorgaron 2 Comprobantes y un Comprobante no pudo ser otorgado.", Servicio.Valor(respuesta, "Mensaje"))
        Dim otorgados = CType(respuesta.GetElementsByTagName("ENComprobanteOtorgado", Ns)(0), XmlElement).ChildNodes.Cast(Of XmlElement)().ToList()
        Assert.Equal({"true", "true", "false"}, otorgados.Select(Function(e) Servicio.Valor(e, "Registro")).ToArray())
        Assert.Equal("El comprobante no se encuentra registrado.", Servicio.Valor(otorgados(2), "Mensaje"))
        For Each numero In {"1", "2"}
            Dim otorgado = CType(Estado(numero).GetElementsByTagName("Otorgado", Ns)(0), XmlElement)
            Assert.Equal("true", Servicio.Valor(otorgado, "Activo"))
            Assert.StartsWith("2020-04-02T10:20:30", Servicio.Valor(otorgado, "FechaOtorgado"))
        Next
    End Sub

    <Fact>
    Public Sub ConfirmarLaLecturaDeUnaFacturaSeVeEnLaSiguienteConsulta()
        Sembrar()
        Assert.Equal("false", Servicio.Valor(CType(Estado("1").GetElementsByTagName("Leido", Ns)(0), XmlElement), "Activo"))
        Dim respuesta = Confirmar("<ListaConfirmacionComprobante><ENListaConfirmacionComprobante><TipoComprobante>01</TipoComprobante><Serie>F921</Serie>" &
            "<Numero>1</Numero><IdComprobanteEmisor>92101</IdComprobanteEmisor><Otorgado>false</Otorgado><Leido>true</Leido><Rechazo>false</Rechazo>" &
            "</ENListaConfirmacionComprobante></ListaConfirmacionComprobante>")
        Assert.Equal("true", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("Se realizo un procesado correctamente", Servicio.Valor(respuesta, "Descripcion"))
        Dim leido = CType(Estado("1").GetElementsByTagName("Leido", Ns)(0), XmlElement)
        Assert.Equal("true", Servicio.Valor(leido, "Activo"))
        ' La fecha sale con el formato de la empresa (yyyy-MM-dd HH:mm:ss): sin fraccion de segundo.
        Assert.Matches(New Regex("^\d{4}-\d{2}-\d{2}T\d{2}:\d{2}:\d{2}($|Z|[+-]\d)"), Servicio.Valor(leido, "FechaLeido"))
        Assert.Equal("false", Servicio.Valor(CType(Estado("2").GetElementsByTagName("Leido", Ns)(0), XmlElement), "Activo"))
    End Sub

    <Fact>
    Public Sub LasListasVaciasDevuelvenSuMensaje()
        Dim otorgamiento = Otorgar()
        Assert.Equal("0", Servicio.Valor(otorgamiento, "Resultado"))
        Assert.Equal("No se enviaron Comprobantes a Otorgar", Servicio.Valor(otorgamiento, "Mensaje"))
        Dim confirmacion = Confirmar("")
        Assert.Equal("false", Servicio.Valor(confirmacion, "Respuesta"))
        Assert.Equal("Sin datos a informar", Servicio.Valor(confirmacion, "Descripcion"))
    End Sub
End Class

Imports System.Text.RegularExpressions
Imports System.Xml
Imports Xunit

''' <summary>
''' RegistrarOtorgamiento, ConsultarEstadoComprobante y ConfirmarEstadoComprobante sobre dos facturas
''' registradas (F921-1 y F921-2), que PruebaEstadoComprobante.sql siembra sin estados en lugar de
''' registrarlas por el servicio.
''' </summary>
Public Class PruebaEstadoComprobante
    ''' <summary>Estados de F921-numero en la consulta de la empresa.</summary>
    Private Shared Function Estado(numero As String) As XmlElement
        ' Reads up to 100000 states for the company and returns the single entry for F921-numero.
        ' LINQ Single throws if that entry is missing or repeated, which fails the test.
        Dim respuesta = Servicio.Llamar("ConsultarEstadoComprobante", "<oENPeticionEstadoComprobante>" & Servicio.Autenticacion() & "<RucEmpresa>" &
            Servicio.RucEmpresa & "</RucEmpresa><CantidadComprobantes>100000</CantidadComprobantes></oENPeticionEstadoComprobante>")
        Return respuesta.GetElementsByTagName("ENListaEstadoComprobante", Ns).Cast(Of XmlElement)().
            Single(Function(e) Servicio.Valor(e, "Serie") = "F921" AndAlso Servicio.Valor(e, "Numero") = numero)
    End Function

    <Fact>
    Public Sub OtorgaLasDosFacturasRegistradasYRechazaLaDesconocida()
        ' The SQL seeds F921-1 and F921-2 without states, so each test that needs them loads it
        ' first.
        Servicio.CargarSql("PruebaEstadoComprobante.sql")
        ' Numbers 1 and 2 exist and 3 does not. The expected answer is Resultado 2, with one
        ' ENComprobanteOtorgado child per number in the order sent, carrying Registro true, true,
        ' false.
        Dim respuesta = Servicio.Otorgar("F921", "2020-04-02T10:20:30", "1", "2", "3")
        Assert.Equal("2", Servicio.Valor(respuesta, "Resultado"))
        Assert.Equal("Se otorgaron 2 Comprobantes y un Comprobante no pudo ser otorgado.", Servicio.Valor(respuesta, "Mensaje"))
        Dim otorgados = Servicio.Parte(respuesta, "ENComprobanteOtorgado").ChildNodes.Cast(Of XmlElement)().ToList()
        Assert.Equal({"true", "true", "false"}, otorgados.Select(Function(e) Servicio.Valor(e, "Registro")).ToArray())
        Assert.Equal("El comprobante no se encuentra registrado.", Servicio.Valor(otorgados(2), "Mensaje"))
        For Each numero In {"1", "2"}
            ' StartsWith accepts whatever follows the seconds in the returned date.
            Dim otorgado = Servicio.Parte(Estado(numero), "Otorgado")
            Assert.Equal("true", Servicio.Valor(otorgado, "Activo"))
            Assert.StartsWith("2020-04-02T10:20:30", Servicio.Valor(otorgado, "FechaOtorgado"))
        Next
    End Sub

    <Fact>
    Public Sub ConfirmarLaLecturaDeUnaFacturaSeVeEnLaSiguienteConsulta()
        Servicio.CargarSql("PruebaEstadoComprobante.sql")
        ' The invoice is unread before confirming, so the change checked below comes from
        ' ConfirmarEstado.
        Assert.Equal("false", Servicio.Valor(Servicio.Parte(Estado("1"), "Leido"), "Activo"))
        Dim respuesta = Servicio.ConfirmarEstado("<ListaConfirmacionComprobante><ENListaConfirmacionComprobante><TipoComprobante>01</TipoComprobante><Serie>F921</Serie>" &
            "<Numero>1</Numero><IdComprobanteEmisor>92101</IdComprobanteEmisor><Otorgado>false</Otorgado><Leido>true</Leido><Rechazo>false</Rechazo>" &
            "</ENListaConfirmacionComprobante></ListaConfirmacionComprobante>")
        Assert.Equal("true", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("Se realizo un procesado correctamente", Servicio.Valor(respuesta, "Descripcion"))
        Dim leido = Servicio.Parte(Estado("1"), "Leido")
        Assert.Equal("true", Servicio.Valor(leido, "Activo"))
        ' La fecha sale con el formato de la empresa (yyyy-MM-dd HH:mm:ss): sin fraccion de segundo.
        Assert.Matches(New Regex("^\d{4}-\d{2}-\d{2}T\d{2}:\d{2}:\d{2}($|Z|[+-]\d)"), Servicio.Valor(leido, "FechaLeido"))
        ' F921-2 was not in the confirmation list, so it stays unread.
        Assert.Equal("false", Servicio.Valor(Servicio.Parte(Estado("2"), "Leido"), "Activo"))
    End Sub

    <Fact>
    Public Sub LasListasVaciasDevuelvenSuMensaje()
        ' With no numbers, Otorgar answers Resultado 0. An empty confirmation list answers false
        ' with its own message.
        Dim otorgamiento = Servicio.Otorgar("F921", "2020-04-02T10:20:30")
        Assert.Equal("0", Servicio.Valor(otorgamiento, "Resultado"))
        Assert.Equal("No se enviaron Comprobantes a Otorgar", Servicio.Valor(otorgamiento, "Mensaje"))
        Dim confirmacion = Servicio.ConfirmarEstado("")
        Assert.Equal("false", Servicio.Valor(confirmacion, "Respuesta"))
        Assert.Equal("Sin datos a informar", Servicio.Valor(confirmacion, "Descripcion"))
    End Sub
End Class

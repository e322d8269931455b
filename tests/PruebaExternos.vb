Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarComprobantesExternos: los comprobantes recibidos de proveedores en una fecha. Los dos
''' comprobantes del 2020-03-10 los siembra PruebaExternos.sql.
''' </summary>
Public Class PruebaExternos
    ''' <summary>
    ''' Optional defaults must be constants, so RucEmpresa is a constant here. Type 01 and the date
    ''' go through PeticionPorFecha.
    ''' </summary>
    Private Shared Function Consultar(fecha As String, Optional ruc As String = Servicio.RucEmpresa) As XmlElement
        Return Servicio.Llamar("ConsultarComprobantesExternos", Servicio.PeticionPorFecha("oENPeticionRpta", "01", fecha, ruc))
    End Function

    <Fact>
    Public Sub ListaLosDosComprobantesRecibidosConSusDatos()
        Servicio.CargarSql("PruebaExternos.sql")
        Dim respuesta = Consultar("2020-03-10")
        Assert.Equal("0", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("Registros Disponibles", Servicio.Valor(respuesta, "Descripcion"))
        ' Each entry is flattened to Ruc|TipoComprobante|Serie|Numero. The array comparison also
        ' checks their order.
        Dim lista = respuesta.GetElementsByTagName("ENComprobanteExternos", Ns).Cast(Of XmlElement)().
            Select(Function(e) String.Join("|", {"Ruc", "TipoComprobante", "Serie", "Numero"}.Select(Function(n) Servicio.Valor(e, n)))).ToArray()
        Assert.Equal({"20500000011|01|F101|345", "20500000022|03|B202|78"}, lista)
    End Sub

    <Fact>
    Public Sub SinComprobantesDevuelveUnaListaVaciaYSuMensaje()
        Servicio.CargarSql("PruebaExternos.sql")
        ' The day after the seeded date has no rows. The answer is Respuesta 1 with the message in
        ' cadena, and an empty ListaComprobantesExternos element is still present.
        Dim respuesta = Consultar("2020-03-11")
        Assert.Equal("1", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("Sin Registros disponibles", Servicio.Valor(respuesta, "cadena"))
        Assert.Equal(1, respuesta.GetElementsByTagName("ListaComprobantesExternos", Ns).Count)
        Assert.Equal(0, respuesta.GetElementsByTagName("ENComprobanteExternos", Ns).Count)
    End Sub

    <Fact>
    Public Sub UnRucDesconocidoDevuelveElMensajeDeLaEmpresa()
        ' No SQL is loaded here. The unknown RUC returns Respuesta 2 with the text
        ' MaestrosActivados gives in PruebaBaseDatos, prefixed with Error, in both Descripcion and
        ' cadena.
        Dim respuesta = Consultar("2020-03-10", "20999999999")
        Assert.Equal("2", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("Error El Ruc  20999999999 de la Empresa no existe", Servicio.Valor(respuesta, "Descripcion"))
        Assert.Equal("Error El Ruc  20999999999 de la Empresa no existe", Servicio.Valor(respuesta, "cadena"))
    End Sub
End Class

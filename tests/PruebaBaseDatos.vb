Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports DLL_LogicaNegocio
Imports Xunit

''' <summary>
''' La configuración y la empresa sembrada de la base, por el código mismo (ADComprobante, LNMaestroActivo,
''' LNComprobante) a través del sustituto de SQL Server.
''' </summary>
Public Class PruebaBaseDatos

    ' CargarClase lee el archivo y las filas de configuración; la empresa sembrada está activa y responde sus mapeos.
    <Fact>
    Public Sub CargaLaConfiguracionYAtiendeALaEmpresaSembrada()
        Dim configuracion = CargarConfiguracion()
        Assert.Equal("efacturacion", configuracion.BaseDatos)
        Assert.Equal("/var/tmp/efact/repositorio/almacen.jks", configuracion.RutaRepositorio)
        Assert.Equal("http://127.0.0.1:8081/ServiceValidador1.asmx", configuracion.WSValidadorXML)

        Dim maestros As New ENMaestrosActivos
        Dim mensaje As String = ""
        Assert.True(New LNMaestroActivo().MaestrosActivados(RucEmpresa, maestros, mensaje), mensaje)
        Assert.True(maestros.IdEmpresa > 0)
        Assert.True(New LNComprobante().ValidarRegistroMapeo("EvitarDuplicado", oENResumen:=New ENResumen With {.RucEmpresa = RucEmpresa}))
    End Sub

    ' El mismo comprobante no queda dos veces como temporal.
    <Fact>
    Public Sub RechazaElSegundoTemporalDelMismoComprobante()
        CargarConfiguracion()
        Dim numero = NumeroNuevo()
        Dim primero = New ADComprobante().RegistrarComprobanteTemporal(RucEmpresa, "01", "F904", numero)
        Dim segundo = New ADComprobante().RegistrarComprobanteTemporal(RucEmpresa, "01", "F904", numero)
        Assert.Equal(0, CInt(primero.Rows(0)("Resultado")))
        Assert.Equal(1, CInt(segundo.Rows(0)("Resultado")))
        Assert.Equal("El comprobante 01-F904-" & numero & " de la empresa " & RucEmpresa & " se encuentra en proceso de registro.", segundo.Rows(0)("Mensaje"))
    End Sub

    <Fact>
    Public Sub RechazaUnRucDesconocido()
        CargarConfiguracion()
        Dim mensaje As String = ""
        Assert.False(New LNMaestroActivo().MaestrosActivados("20999999999", New ENMaestrosActivos, mensaje))
        Assert.Equal("El Ruc  20999999999 de la Empresa no existe", mensaje)
    End Sub
End Class

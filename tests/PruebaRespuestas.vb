Imports System.Xml
Imports Xunit

''' <summary>
''' RecepcionarRespuestas y RecepcionarRespuestaResumen: las respuestas de SUNAT de una fecha. Las
''' respuestas (dos comprobantes y un resumen del 2020-02-14) las siembra PruebaRespuestas.sql.
''' </summary>
Public Class PruebaRespuestas
    ''' <summary>
    ''' Builds a RecepcionarRespuestas call from PeticionPorFecha under the element oENPeticionRpta,
    ''' with code "0", the given date and by default the company RUC, and returns the method's
    ''' Response element.
    ''' </summary>
    Private Shared Function Respuestas(fecha As String, Optional ruc As String = Servicio.RucEmpresa) As XmlElement
        Return Servicio.Llamar("RecepcionarRespuestas", Servicio.PeticionPorFecha("oENPeticionRpta", "0", fecha, ruc))
    End Function

    ''' <summary>
    ''' Same request shape as Respuestas, but under oENPeticionRespuestaResumen and sent to
    ''' RecepcionarRespuestaResumen.
    ''' </summary>
    Private Shared Function RespuestasResumen(fecha As String, Optional ruc As String = Servicio.RucEmpresa) As XmlElement
        Return Servicio.Llamar("RecepcionarRespuestaResumen", Servicio.PeticionPorFecha("oENPeticionRespuestaResumen", "0", fecha, ruc))
    End Function

    <Fact>
    Public Sub ListaLasRespuestasDeLosDosComprobantesConSusMotivos()
        ' Each test that reads responses reloads the seed file first, so the expected rows come
        ' from it and not from earlier runs.
        Servicio.CargarSql("PruebaRespuestas.sql")
        Dim respuesta = Respuestas("2020-02-14")
        ' An empty Cadena marks a date that has responses; a date without any gives "Sin
        ' Respuestas" instead.
        Assert.Equal("", Servicio.Valor(respuesta, "Cadena"))
        ' Matching is by local name in the tempuri namespace at any depth, in document order, so
        ' lista(0) is factura 01 F916-1 and lista(1) is boleta 03 B916-2.
        Dim lista = respuesta.GetElementsByTagName("ENRespuesta", Ns).Cast(Of XmlElement)().ToList()
        Assert.Equal(2, lista.Count)
        ' Reads each named field of the first response with Valor, in the order of the name array,
        ' so it lines up with the expected values.
        Assert.Equal({"01", "F916", "1", "91601", "0"}, {"TipoComprobante", "Serie", "Numero", "IdDocumentoCliente", "Respuesta"}.Select(Function(n) Servicio.Valor(lista(0), n)).ToArray())
        ' StartsWith pins only the date and time to the second and ignores whatever text follows.
        Assert.StartsWith("2020-02-14T09:30:00", Servicio.Valor(lista(0), "FechaRespuesta"))
        ' Textos collects every "string" element under the response, which here are its reasons;
        ' the factura has exactly one.
        Assert.Equal({"4252 - El dato ingresado como atributo @listName es incorrecto"}, Textos(lista(0), "string"))
        Assert.Equal({"03", "B916", "2", "2017"}, {"TipoComprobante", "Serie", "Numero", "Respuesta"}.Select(Function(n) Servicio.Valor(lista(1), n)).ToArray())
        Assert.Equal("La Boleta numero B916-2, ha sido rechazada", Servicio.Valor(lista(1), "DescripcionRespuesta"))
        Assert.Equal(2, Textos(lista(1), "string").Length)
        ' Only the first of the boleta's two reasons is checked, and only by the prefix of its
        ' code 2017, which matches its Respuesta.
        Assert.StartsWith("2017 - ", Textos(lista(1), "string")(0))
    End Sub

    <Fact>
    Public Sub ListaLaRespuestaDelResumenConSusMotivos()
        Servicio.CargarSql("PruebaRespuestas.sql")
        Dim respuesta = RespuestasResumen("2020-02-14")
        ' The summary method reports through MsgError, not Cadena.
        Assert.Equal("", Servicio.Valor(respuesta, "MsgError"))
        Dim lista = respuesta.GetElementsByTagName("ENRespuestaResumen", Ns).Cast(Of XmlElement)().ToList()
        Assert.Single(lista)
        ' The name joins RucEmpresa, RC, 20200213 and 916, the same value checked as
        ' IdResumenCliente.
        Assert.Equal("20100066603-RC-20200213-916", Servicio.Valor(lista(0), "NombreResumen"))
        Assert.Equal("916", Servicio.Valor(lista(0), "IdResumenCliente"))
        Assert.Equal("2282", Servicio.Valor(lista(0), "CodigoRespuesta"))
        Assert.StartsWith("2020-02-14T11:15:00", Servicio.Valor(lista(0), "FechaRespuesta"))
        Assert.Equal({"2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID"}, Textos(lista(0), "string"))
    End Sub

    <Fact>
    Public Sub UnaFechaSinRespuestasDaUnaListaVacia()
        Servicio.CargarSql("PruebaRespuestas.sql")
        ' 2020-02-15 is the day after the seeded responses.
        Dim comprobantes = Respuestas("2020-02-15")
        Assert.Equal("Sin Respuestas", Servicio.Valor(comprobantes, "Cadena"))
        Assert.Equal(0, comprobantes.GetElementsByTagName("ENRespuesta", Ns).Count)
        ' The Result element is still returned, so an empty date gives an empty list rather than
        ' no result.
        Assert.Equal(1, comprobantes.GetElementsByTagName("RecepcionarRespuestasResult", Ns).Count)
        Dim resumenes = RespuestasResumen("2020-02-15")
        Assert.Equal("Sin Respuestas", Servicio.Valor(resumenes, "MsgError"))
        Assert.Equal(0, resumenes.GetElementsByTagName("ENRespuestaResumen", Ns).Count)
        Assert.Equal(1, resumenes.GetElementsByTagName("RecepcionarRespuestaResumenResult", Ns).Count)
    End Sub

    <Fact>
    Public Sub UnRucDesconocidoDevuelveElMensajeDeLaEmpresa()
        ' Loads no seed file, and the expected message keeps the two spaces after "Ruc".
        Dim comprobantes = Respuestas("2020-02-14", "20999999999")
        Assert.Equal("Error El Ruc  20999999999 de la Empresa no existe", Servicio.Valor(comprobantes, "Cadena"))
        Assert.Equal(0, comprobantes.GetElementsByTagName("ENRespuesta", Ns).Count)
        Dim resumenes = RespuestasResumen("2020-02-14", "20999999999")
        Assert.Equal("Error El Ruc  20999999999 de la Empresa no existe", Servicio.Valor(resumenes, "MsgError"))
    End Sub
End Class

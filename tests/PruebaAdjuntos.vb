Imports System.Text
Imports System.Xml
Imports Xunit

''' <summary>
''' RegistrarAdjunto, ConsultarComprobanteAdjunto y ConsultarAdjunto sobre una factura registrada.
''' Cada prueba registra su factura por el servicio (Registrar).
''' </summary>
Public Class PruebaAdjuntos
    ''' <summary>
    ''' Fixed contents for the two attachments. The tests compare the bytes that ConsultarAdjunto
    ''' returns against these arrays, so the arrays must stay unmodified.
    ''' </summary>
    Private Shared ReadOnly Pdf As Byte() = Encoding.ASCII.GetBytes("%PDF-1.4 adjunto de prueba")
    Private Shared ReadOnly Txt As Byte() = Encoding.UTF8.GetBytes("texto del adjunto")

    ''' <summary>
    ''' Builds the RegistrarAdjunto request for invoice 01-F020-numero. Each (name, bytes) pair
    ''' becomes one ENAdjunto with its bytes in Base64, kept in the order given. The tests expect
    ''' that order as the Item number, so the first file is Item 1. With no files, ListaAdjunto is
    ''' sent empty.
    ''' </summary>
    Private Shared Function Registrar(numero As String, ParamArray archivos As Tuple(Of String, Byte())()) As XmlElement
        Dim lista As New StringBuilder()
        For Each a In archivos
            lista.Append("<ENAdjunto><ArchivoAdjunto>" & Convert.ToBase64String(a.Item2) & "</ArchivoAdjunto><NombreAdjunto>" &
                         a.Item1 & "</NombreAdjunto></ENAdjunto>")
        Next
        Return Servicio.Llamar("RegistrarAdjunto", "<oENComprobanteAdjuntos>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F020</Serie><Numero>" & numero &
            "</Numero><ListaAdjunto>" & lista.ToString() & "</ListaAdjunto></oENComprobanteAdjuntos>")
    End Function

    ''' <summary>
    ''' Asks for the company's invoices with attachments, using today's date at midnight. The tests
    ''' expect Codigo 1 to return only invoices not listed before and Codigo 0 to return them again.
    ''' Any other Codigo is rejected.
    ''' </summary>
    Private Shared Function Listar(codigo As Integer) As XmlElement
        Return Servicio.Llamar("ConsultarComprobanteAdjunto", "<oENPeticionComprobanteAdjunto>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><Codigo>" & codigo & "</Codigo><TipoPeticion>1</TipoPeticion><FechaConsulta>" &
            Date.Today.ToString("yyyy-MM-dd") & "T00:00:00</FechaConsulta></oENPeticionComprobanteAdjunto>")
    End Function

    ''' <summary>Nombres de los adjuntos listados de la factura F020-numero.</summary>
    Private Shared Function AdjuntosDe(respuesta As XmlElement, numero As String) As String()
        Dim nombres As New List(Of String)
        ' Only entries of invoice F020-numero are kept, so invoices left by other tests in the
        ' same listing do not disturb the result. Each kept entry is rendered as
        ' "Item:NombreAdjunto".
        For Each adjunto As XmlElement In respuesta.GetElementsByTagName("ENListaAdjutos", Ns)
            ' Leading zeros are stripped from the listed Numero before comparing, so a padded
            ' 00000042 matches numero 42. For this to work, numero itself must be passed without
            ' padding.
            If Servicio.Valor(adjunto, "Serie") = "F020" AndAlso Servicio.Valor(adjunto, "Numero").TrimStart("0"c) = numero Then
                nombres.Add(Servicio.Valor(adjunto, "Item") & ":" & Servicio.Valor(adjunto, "NombreAdjunto"))
            End If
        Next
        Return nombres.ToArray()
    End Function

    ''' <summary>
    ''' Fetches one attachment of 01-F020-numero by its Item number, which starts at 1. The receiver
    ''' RUC is the test client's.
    ''' </summary>
    Private Shared Function Consultar(numero As String, item As Integer) As XmlElement
        Return Servicio.Llamar("ConsultarAdjunto", "<oENPeticionAdjunto>" & Servicio.Autenticacion() &
            "<RucEmisor>" & Servicio.RucEmpresa & "</RucEmisor><RucReceptor>" & Servicio.RucCliente & "</RucReceptor>" &
            "<TipoComprobante>01</TipoComprobante><Serie>F020</Serie><Numero>" & numero & "</Numero><Item>" & item &
            "</Item><TipoPeticion>1</TipoPeticion></oENPeticionAdjunto>")
    End Function

    <Fact>
    Public Sub RegistrarAdjuntoGuardaLosArchivosDeUnaFactura()
        ' Codigo 1 means success, and the description counts the files sent, here 2. The expected
        ' text includes a trailing space.
        Dim respuesta = Registrar(Servicio.RegistrarFactura("F020"), Tuple.Create("factura.pdf", Pdf), Tuple.Create("nota.txt", Txt))
        Assert.Equal("1", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("Se Registraron 2 archivos Correctamente ", Servicio.Valor(respuesta, "Descripcion"))
    End Sub

    <Fact>
    Public Sub ConsultarComprobanteAdjuntoListaLaFacturaYLuegoYaNoComoNueva()
        Dim numero = Servicio.RegistrarFactura("F020")
        ' Registration must succeed first; otherwise the listing assertions below would fail for
        ' missing entries rather than on the listing rules.
        Assert.Equal("1", Servicio.Valor(Registrar(numero, Tuple.Create("factura.pdf", Pdf), Tuple.Create("nota.txt", Txt)), "Codigo"))

        ' The first Codigo 1 listing includes this invoice and the second no longer does. Codigo 0
        ' returns it again, with both attachments in Item order.
        Dim primera = Listar(1)
        Assert.Equal("0", Servicio.Valor(primera, "Respuesta"))
        Assert.Equal({"1:factura.pdf", "2:nota.txt"}, AdjuntosDe(primera, numero))
        Assert.Empty(AdjuntosDe(Listar(1), numero))
        Assert.Equal({"1:factura.pdf", "2:nota.txt"}, AdjuntosDe(Listar(0), numero))
    End Sub

    <Fact>
    Public Sub ConsultarAdjuntoDevuelveLosBytesDeCadaAdjuntoPorItem()
        Dim numero = Servicio.RegistrarFactura("F020")
        Assert.Equal("1", Servicio.Valor(Registrar(numero, Tuple.Create("factura.pdf", Pdf), Tuple.Create("nota.txt", Txt)), "Codigo"))

        ' Items follow the registration order: 1 is factura.pdf and 2 is nota.txt. Archivo holds
        ' Base64 and must decode to exactly the bytes sent.
        Dim primero = Consultar(numero, 1)
        Assert.Equal("0", Servicio.Valor(primero, "Respuesta"))
        Assert.Equal("factura.pdf", Servicio.Valor(primero, "NombreAdjunto"))
        Assert.Equal(Pdf, Convert.FromBase64String(Servicio.Valor(primero, "Archivo")))
        Dim segundo = Consultar(numero, 2)
        Assert.Equal("nota.txt", Servicio.Valor(segundo, "NombreAdjunto"))
        Assert.Equal(Txt, Convert.FromBase64String(Servicio.Valor(segundo, "Archivo")))
    End Sub

    ' Un archivo de 3.000.000 bytes se guarda y se devuelve igual; uno de 6.000.000 pasa el límite de la empresa (5 MB).
    <Fact>
    Public Sub RegistrarAdjuntoLlegaHastaElLimiteDeLaEmpresa()
        ' 3,000,000 bytes cycling through 0 to 250, so a shift or truncation anywhere in the round
        ' trip breaks the comparison. In Base64 this becomes 4,000,000 characters.
        Dim grande = Enumerable.Range(0, 3000000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim numero = Servicio.RegistrarFactura("F020")
        Assert.Equal("1", Servicio.Valor(Registrar(numero, Tuple.Create("grande.pdf", grande)), "Codigo"))
        Assert.Equal(grande, Convert.FromBase64String(Servicio.Valor(Consultar(numero, 1), "Archivo")))
        ' New Byte(5999999) has an upper bound of 5999999, which gives 6,000,000 bytes. It goes to
        ' the same invoice that already holds grande.pdf.
        Dim excedido = Registrar(numero, Tuple.Create("excedido.pdf", New Byte(5999999) {}))
        ' 5120 Kb is 5,242,880 bytes, so 3,000,000 fits under the limit and 6,000,000 does not.
        ' The rejection text arrives in a string element.
        Assert.Equal("excedido.pdf, superó el límite de 5120 Kb", Servicio.Valor(excedido, "string"))
    End Sub

    <Fact>
    Public Sub RegistrarAdjuntoDeniegaUnaExtensionNoPermitida()
        ' The content is the same text bytes that nota.txt registers successfully in the other
        ' tests. The expected messages cite the .exe extension of the name.
        Dim respuesta = Registrar(Servicio.RegistrarFactura("F020"), Tuple.Create("a.exe", Txt))
        Assert.Equal("-2", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("Archivos Denegados", Servicio.Valor(respuesta, "Descripcion"))
        Assert.Equal("a.exe, tiene la extensión .exe la cual no esta permitida", Servicio.Valor(respuesta, "string"))
    End Sub

    <Fact>
    Public Sub ConsultarComprobanteAdjuntoRechazaUnCodigoFueraDeRango()
        ' 5 is outside the accepted values 0 and 1, which yields Respuesta 2.
        Dim respuesta = Listar(5)
        Assert.Equal("2", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("Codigo no valido, solo se permiten 0 y 1", Servicio.Valor(respuesta, "Descripcion"))
    End Sub

    <Fact>
    Public Sub ConsultarAdjuntoRechazaElItemCero()
        ' Item numbering starts at 1, so 0 is rejected with Respuesta 2. Numero 1 is not
        ' registered by this test.
        Dim respuesta = Consultar("1", 0)
        Assert.Equal("2", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("El Item es como minimo 1", Servicio.Valor(respuesta, "Descripcion"))
    End Sub
End Class

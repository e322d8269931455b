Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultaEstadoCorreo, ConfirmaEstadoCorreo, ConsultaEstadoCorreoComprobante y ReenviarCorreo.
''' Los correos de los comprobantes los registra el programa que envia los correos, no un metodo del
''' servicio: cada prueba registra sus facturas por el servicio y siembra sus correos con PruebaCorreo.sql.
''' </summary>
Public Class PruebaCorreo
    ''' <summary>Una factura F024 de numero nuevo registrada hoy por el servicio y el correo que le envio el programa de
    ''' correos (PruebaCorreo.sql); devuelve (numero, IdCorreo).</summary>
    Private Shared Function Sembrar() As Tuple(Of String, String)
        ' Registers the invoice first so the seeded mail row has a comprobante to point to.
        ' CargarSql receives serie and numero as name/value pairs and returns the new IdCorreo,
        ' which must not be empty.
        Dim numero = Servicio.RegistrarFactura("F024")
        Dim idCorreo = Servicio.CargarSql("PruebaCorreo.sql", "serie", "F024", "numero", numero)
        Assert.NotEqual("", idCorreo)
        Return Tuple.Create(numero, idCorreo)
    End Function

    ''' <summary>
    ''' Optional defaults must be constants, so Nothing stands in for today's date, computed at call
    ''' time in yyyy/MM/dd form. Cantidad 100000 leaves room for the mails other tests create on the
    ''' same day.
    ''' </summary>
    Private Shared Function Consultar(Optional fecha As String = Nothing) As XmlElement
        If fecha Is Nothing Then fecha = Date.Today.ToString("yyyy/MM/dd")
        Return Servicio.Llamar("ConsultaEstadoCorreo", "<enConsultaEstadoCorreo>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><Cantidad>100000</Cantidad><FechaEmision>" & fecha & "</FechaEmision></enConsultaEstadoCorreo>")
    End Function

    ''' <summary>Los correos listados de la factura F024-numero.</summary>
    Private Shared Function CorreosDe(respuesta As XmlElement, numero As String) As List(Of XmlElement)
        Dim lista As New List(Of XmlElement)
        ' Keeps only the mails of F024-numero, compared exactly without trimming zeros. This way,
        ' other tests' invoices from the same day do not affect the counts.
        For Each correo As XmlElement In respuesta.GetElementsByTagName("ENCorreoComprobanteConsulta", Ns)
            If Servicio.Valor(correo, "Serie") = "F024" AndAlso Servicio.Valor(correo, "Numero") = numero Then lista.Add(correo)
        Next
        Return lista
    End Function

    <Fact>
    Public Sub ConsultaEstadoCorreoListaLosCorreosDeLosComprobantesDeLaFecha()
        ' Each of the two seeded invoices must appear exactly once with its own IdCorreo, so the
        ' listing neither merges nor drops mails of the same date. The seeded mail shows Estado 2.
        Dim primero = Sembrar()
        Dim segundo = Sembrar()
        Dim respuesta = Consultar()
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Dim correo = Assert.Single(CorreosDe(respuesta, primero.Item1))
        Assert.Equal(primero.Item2, Servicio.Valor(correo, "IdCorreo"))
        Assert.Equal("cliente@cliente.pe", Servicio.Valor(correo, "Para"))
        Assert.Equal("2", Servicio.Valor(correo, "Estado"))
        Assert.Equal("01", Servicio.Valor(correo, "TipoComprobante"))
        Assert.Equal(segundo.Item2, Servicio.Valor(Assert.Single(CorreosDe(respuesta, segundo.Item1)), "IdCorreo"))
    End Sub

    <Fact>
    Public Sub ConfirmaEstadoCorreoCambiaElEstadoQueMuestraLaConsulta()
        Dim factura = Sembrar()
        ' Confirmation addresses the mail by IdCorreo. The next listing is expected to show Estado
        ' 4 instead of the seeded 2.
        Dim respuesta = Servicio.Llamar("ConfirmaEstadoCorreo", "<enConfirmaEstadoCorreo>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><IdCorreo>" & factura.Item2 & "</IdCorreo></enConfirmaEstadoCorreo>")
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("4", Servicio.Valor(Assert.Single(CorreosDe(Consultar(), factura.Item1)), "Estado"))
    End Sub

    <Fact>
    Public Sub ConsultaEstadoCorreoComprobanteDevuelveLosCorreosDelComprobante()
        Dim factura = Sembrar()
        Dim respuesta = Servicio.Llamar("ConsultaEstadoCorreoComprobante", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F024</Serie><Numero>" &
            factura.Item1 & "</Numero></enEntradaCorreoReenvio>")
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal(factura.Item1, Servicio.Valor(respuesta, "Numero"))
        ' Assert.Single also checks that the comprobante has exactly one mail, the seeded EMISION
        ' one.
        Dim correo = Assert.Single(respuesta.GetElementsByTagName("ENCorreoConsulta", Ns).Cast(Of XmlElement)())
        Assert.Equal("cliente@cliente.pe", Servicio.Valor(correo, "Para"))
        Assert.Equal("2", Servicio.Valor(correo, "Estado"))
        Assert.Equal("EMISION", Servicio.Valor(correo, "TipoCorreo"))
    End Sub

    <Fact>
    Public Sub ReenviarCorreoRegistraUnReenvioQueMuestraLaConsulta()
        Dim factura = Sembrar()
        ' The resend goes to a different address so the new mail can be told apart from the seeded
        ' one.
        Dim respuesta = Servicio.Llamar("ReenviarCorreo", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<RucEmisor>" & Servicio.RucEmpresa & "</RucEmisor><TipoComprobante>01</TipoComprobante><Serie>F024</Serie><Numero>" &
            factura.Item1 & "</Numero><Correo>otro@cliente.pe</Correo></enEntradaCorreoReenvio>")
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("Proceso realizado satisfactoriamente.", Servicio.Valor(respuesta, "Descripcion"))
        ' The resend is expected second in the listing, hence index 1. It shows Estado 1 rather
        ' than the seeded 2.
        Dim correos = CorreosDe(Consultar(), factura.Item1)
        Assert.Equal(2, correos.Count)
        Assert.Equal("otro@cliente.pe", Servicio.Valor(correos(1), "Para"))
        Assert.Equal("REENVIO", Servicio.Valor(correos(1), "TipoCorreo"))
        Assert.Equal("1", Servicio.Valor(correos(1), "Estado"))
    End Sub

    <Fact>
    Public Sub ConfirmaEstadoCorreoRechazaElIdCorreoCero()
        ' IdCorreo 0 is rejected with Codigo 6, with a message that asks for a positive whole
        ' number.
        Dim respuesta = Servicio.Llamar("ConfirmaEstadoCorreo", "<enConfirmaEstadoCorreo>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><IdCorreo>0</IdCorreo></enConfirmaEstadoCorreo>")
        Assert.Equal("6", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("La cantidad debe ser un número entero positivo.", Servicio.Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub ConsultaEstadoCorreoRechazaUnaFechaFutura()
        ' Today plus two days is after the current date, which gives Codigo 8.
        Dim respuesta = Consultar(Date.Today.AddDays(2).ToString("yyyy/MM/dd"))
        Assert.Equal("8", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("La fecha de emisión debe ser menor o igual a la fecha actual.", Servicio.Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub ConsultaEstadoCorreoComprobanteRechazaUnaSerieDeTresCaracteres()
        ' F01 has three characters, so Codigo 7 comes back with the four-character rule.
        Dim respuesta = Servicio.Llamar("ConsultaEstadoCorreoComprobante", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F01</Serie><Numero>1</Numero></enEntradaCorreoReenvio>")
        Assert.Equal("7", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("La serie del comprobante debe constar de 4 caracteres alfanuméricos.", Servicio.Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub ReenviarCorreoRechazaUnCorreoMalFormado()
        ' abc is not a valid mail address and is refused with Codigo 12. Here the message is read
        ' from Descripcion, not Mensaje as in the other error cases.
        Dim respuesta = Servicio.Llamar("ReenviarCorreo", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<RucEmisor>" & Servicio.RucEmpresa & "</RucEmisor><TipoComprobante>01</TipoComprobante><Serie>F024</Serie>" &
            "<Numero>1</Numero><Correo>abc</Correo></enEntradaCorreoReenvio>")
        Assert.Equal("12", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("El formato del correo no es válido.", Servicio.Valor(respuesta, "Descripcion"))
    End Sub
End Class

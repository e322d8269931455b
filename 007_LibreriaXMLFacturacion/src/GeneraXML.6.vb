' Builds the UBL extension part of an electronic invoice XML through an XmlTextWriter.
' p_Genera_UBLExtensions opens ext:UBLExtensions and asks ValidarUBL whether the comprobante
' carries any detraction, supplier, mining, lodging, guide, vehicle, property or additional-amount
' data. Only when it does are the next four writers wrapped in an
' ext:UBLExtension/ext:ExtensionContent/sac:AdditionalInformation container. It then calls a fixed
' chain of section writers, p_Genera_ComercioExterior among them, each appending under the same
' ext:UBLExtensions parent before the final end tag. The shared _strGrupo field holds the name of
' the running writer, and failures are rethrown with a message of the form |Proc;name
' Motivo;message.
Imports System.Xml
Imports Libreria.ConsultasBD
Imports Libreria.FuncionesComunes
Imports System.Collections.Generic
Partial Public Class GeneraXML

    ''' <summary>
    ''' Writes a foreign-trade extension only when ComercioExterior has at least one entry; a null
    ''' or empty list leaves the writer untouched. The header helper reads the whole comprobante,
    ''' and the detail helper reads only its ComprobanteDetalle lines. Both write inside
    ''' cac:AdditionalInformationComex.
    ''' </summary>
    Private Sub p_Genera_ComercioExterior(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        ' _strGrupo is shared class state, so setting it here also replaces the name stored by a
        ' caller such as p_Genera_UBLExtensions; a catch block reports whichever writer set it
        ' last.
        _strGrupo = "p_Genera_ComercioExterior"
        Try
            With writer
                ' AndAlso keeps Count from being read on a null list.
                If comprobante.ComercioExterior IsNot Nothing AndAlso comprobante.ComercioExterior.Count >= 1 Then

                    ' Each foreign-trade block is its own ext:UBLExtension sibling inside the
                    ' ext:UBLExtensions element that the caller has already opened.
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")

                    .WriteStartElement("cac:AdditionalInformationComex")
                    p_Genera_DatosComercioExteriorCabecera_UBLExtensions(writer, comprobante)
                    p_Genera_DatosComercioExteriorDetalle(writer, comprobante.ComprobanteDetalle)
                    ' Closes cac:AdditionalInformationComex; the next two calls close
                    ' ExtensionContent and then UBLExtension, so later writers and the caller's
                    ' final end tag stay at the ext:UBLExtensions level.
                    .WriteEndElement()

                    .WriteEndElement()
                    .WriteEndElement()


                End If
            End With
        Catch ex As Exception
            ' Only the message text of the caught exception is kept; its type and stack trace are
            ' not passed into the new Exception.
            Throw New Exception("|Proc;" & _strGrupo & " " & "Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the sac:AdditionalInformation container is needed. It returns True at the
    ''' first filled field it finds in any section below and False when none is found, so the result
    ''' is an OR over all checks, and their order only affects how early it stops. The Boolean is
    ''' returned boxed as Object and converted back by the caller.
    ''' </summary>
    Function ValidarUBL(ByVal comprobante As ENComprobante) As Object

        If comprobante.Detraccion IsNot Nothing AndAlso comprobante.Detraccion.Count > 0 Then
            For Each item_Detraccion As ENDetraccion In comprobante.Detraccion
                ' yaValidado is never set to True in this method, so each guard below that tests
                ' it always passes.
                Dim yaValidado As Boolean = False

                Dim tieneListasDetraccion As Boolean = True
                ' tieneListasDetraccion is False only when Monto, Porcentaje and ValorReferencial
                ' are all null; any one list present, even an empty one, lets the filtering run.
                If item_Detraccion.Monto Is Nothing And item_Detraccion.Porcentaje Is Nothing And item_Detraccion.ValorReferencial Is Nothing Then
                    tieneListasDetraccion = False
                End If
                If tieneListasDetraccion Then
                    Dim detraccionMontoList As List(Of ENMonto) = New List(Of ENMonto)()
                    If item_Detraccion.Monto IsNot Nothing Then
                        ' Keeps entries whose Codigo passes ModUtil.p_ValidaNuloVacio and whose
                        ' Valor is above zero. The lambda uses And, so both conditions are
                        ' evaluated for every entry. A Monto with Valor 0 is dropped whatever its
                        ' Codigo holds.
                        detraccionMontoList = item_Detraccion.Monto.Where(Function(eMonto) ModUtil.p_ValidaNuloVacio(eMonto.Codigo) = True And eMonto.Valor > 0).ToList()
                    End If
                    Dim detraccionPorcentajeList As List(Of ENPorcentaje) = New List(Of ENPorcentaje)()
                    If item_Detraccion.Porcentaje IsNot Nothing Then
                        ' Same filter as for Monto, applied to the percentage entries.
                        detraccionPorcentajeList = item_Detraccion.Porcentaje.Where(Function(ePorcetaje) ModUtil.p_ValidaNuloVacio(ePorcetaje.Codigo) = True And ePorcetaje.Valor > 0).ToList()
                    End If
                    Dim detraccionValoresRefList As List(Of ENValorReferencial) = New List(Of ENValorReferencial)()
                    If item_Detraccion.ValorReferencial IsNot Nothing Then
                        detraccionValoresRefList = item_Detraccion.ValorReferencial.Where(Function(eValor) ModUtil.p_ValidaNuloVacio(eValor.Codigo) = True And eValor.Valor > 0).ToList()
                    End If

                    ' Entries count only if they survive the filters. A detraction whose only
                    ' Monto has Valor 0 yields three empty lists, so the check moves on to the
                    ' other detraction data.
                    If detraccionMontoList.Count > 0 OrElse detraccionPorcentajeList.Count > 0 OrElse detraccionValoresRefList.Count > 0 Then

                        ' A surviving entry means its source list has at least one element, so
                        ' whichever of ValorReferencial, Monto or Porcentaje produced it reaches a
                        ' Return True. The Item(0) reads do not affect the result.
                        If item_Detraccion.ValorReferencial IsNot Nothing Then
                            If item_Detraccion.ValorReferencial.Count >= 1 Then
                                Dim item_ValorReferencial As ENValorReferencial = item_Detraccion.ValorReferencial.Item(0)
                                If yaValidado = False Then
                                    Return True
                                End If
                            End If
                        End If

                        If item_Detraccion.Monto IsNot Nothing Then
                            If item_Detraccion.Monto.Count >= 1 Then
                                Dim item_Monto As ENMonto = item_Detraccion.Monto.Item(0)
                                If yaValidado = False Then
                                    Return True
                                End If
                            End If
                        End If

                        If item_Detraccion.Porcentaje IsNot Nothing Then
                            If item_Detraccion.Porcentaje.Count >= 1 Then
                                Dim item_Porcentaje As ENPorcentaje = item_Detraccion.Porcentaje.Item(0)
                                If yaValidado = False Then
                                    Return True
                                End If
                            End If
                        End If


                    End If

                End If

                ' Any element in BienesServicios is enough; the loop returns on its first pass
                ' without looking at the element.
                If item_Detraccion.BienesServicios IsNot Nothing Then
                    If item_Detraccion.BienesServicios.Count >= 1 Then
                        For Each item_BienesServicios As ENBienesServicios In item_Detraccion.BienesServicios
                            Return True
                        Next
                    End If
                End If

                ' NumeroCuenta follows the same rule: one element of any content returns True.
                If item_Detraccion.NumeroCuenta IsNot Nothing Then
                    If item_Detraccion.NumeroCuenta.Count >= 1 Then
                        For Each item_BList As ENNumeroCuenta In item_Detraccion.NumeroCuenta
                            Return True
                        Next
                    End If
                End If

                ' Only the first RecursosHidrobiologicos entry is examined. That entry counts when
                ' any of its four sublists (name, description, unloading place, unloading date)
                ' has an element.
                If item_Detraccion.RecursosHidrobiologicos IsNot Nothing Then
                    If item_Detraccion.RecursosHidrobiologicos.Count >= 1 Then
                        Dim cont As Integer = 0
                        For Each item_Recurso As ENRecursosHidrobiologicos In item_Detraccion.RecursosHidrobiologicos
                            cont = cont + 1

                            If item_Recurso.RecursosHidrobiologicos_Nombre IsNot Nothing Then
                                If item_Recurso.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                    For Each itemRecursoNomb As ENRecursosHidrobiologicos_Nombre In item_Recurso.RecursosHidrobiologicos_Nombre
                                        Return True
                                    Next
                                End If
                            End If

                            If item_Recurso.RecursosHidrobiologicos_Descripcion IsNot Nothing Then
                                If item_Recurso.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                    For Each itemRecursoDesc As ENRecursosHidrobiologicos_Descripcion In item_Recurso.RecursosHidrobiologicos_Descripcion
                                        Return True
                                    Next
                                End If
                            End If

                            If item_Recurso.RecursosHidrobiologicos_LugarDescarga IsNot Nothing Then
                                If item_Recurso.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                    For Each itemRecursoDesc As ENRecursosHidrobiologicos_LugarDescarga In item_Recurso.RecursosHidrobiologicos_LugarDescarga
                                        Return True
                                    Next
                                End If
                            End If

                            If item_Recurso.RecursosHidrobiologicos_FechaDescarga IsNot Nothing Then
                                If item_Recurso.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                    For Each itemRecursoDesc As ENRecursosHidrobiologicos_FechaDescarga In item_Recurso.RecursosHidrobiologicos_FechaDescarga
                                        Return True
                                    Next
                                End If
                            End If

                            ' cont is 1 after the first pass, so the loop ends here, and later
                            ' entries cannot change the result.
                            If cont = 1 Then
                                Exit For
                            End If
                        Next

                    End If
                End If

                ' For each transport, the first non-empty text field or a positive
                ' ValorReferencial returns True. VB string comparison treats Nothing as equal to
                ' "", so a null NumeroMTC counts as empty just like a blank one.
                If item_Detraccion.TransporteBienes IsNot Nothing Then
                    If item_Detraccion.TransporteBienes.Count > 0 Then
                        For Each item_Transportes As ENTransporteBienes In item_Detraccion.TransporteBienes
                            If item_Transportes.NumeroMTC <> "" Then
                                Return True
                            End If
                            If item_Transportes.ConfiguracionVehicular <> "" Then
                                Return True
                            End If
                            If item_Transportes.PuntoOrigen <> "" Then
                                Return True
                            End If
                            If item_Transportes.PuntoDestino <> "" Then
                                Return True
                            End If
                            If item_Transportes.ValorReferencial > 0 Then
                                Return True
                            End If

                        Next
                    End If
                End If

            Next
        End If

        ' Supplier entries count when any of the four text fields is non-empty in any entry; null
        ' and "" are both treated as empty.
        If comprobante.Proveedor IsNot Nothing AndAlso comprobante.Proveedor.Count > 0 Then
            For Each item_Proveedor As ENProveedor In comprobante.Proveedor
                If item_Proveedor.NumeroExpediente <> "" Then
                    Return True
                End If
                If item_Proveedor.CodigoUnidadEjecutora <> "" Then
                    Return True
                End If
                If item_Proveedor.NumeroProcesoSeleccion <> "" Then
                    Return True
                End If
                If item_Proveedor.NumeroContrato <> "" Then
                    Return True
                End If

            Next
        End If

        ' Mining-sale entries use the same rule across their five text fields.
        If comprobante.Comercializacion IsNot Nothing AndAlso comprobante.Comercializacion.Count > 0 Then

            For Each itemComercializacion As ENComercializacion In comprobante.Comercializacion
                If itemComercializacion.CodigoConcesionMinera <> "" Then
                    Return True
                End If
                If itemComercializacion.NroDeclaracionCompromiso <> "" Then
                    Return True
                End If
                If itemComercializacion.NroRegistroEspecial <> "" Then
                    Return True
                End If
                If itemComercializacion.NroResolucionAutoriza <> "" Then
                    Return True
                End If
                If itemComercializacion.LeyMineral <> "" Then
                    Return True
                End If
            Next
        End If

        ' Dates are compared with CDate("01/01/0001"), the default Date value, so a date that was
        ' never assigned counts as missing. Any other date, or a positive DiasPermanencia, counts
        ' as data.
        If comprobante.Hospedaje IsNot Nothing Then
            If comprobante.Hospedaje.PaisPasaporte <> "" Then
                Return True
            End If
            If comprobante.Hospedaje.PaisResidencia <> "" Then
                Return True
            End If
            If comprobante.Hospedaje.FechaIngresoPais <> CDate("01/01/0001") Then
                Return True
            End If
            If comprobante.Hospedaje.FechaIngresoHospedaje <> CDate("01/01/0001") Then
                Return True
            End If
            If comprobante.Hospedaje.FechaSalidaHospedaje <> CDate("01/01/0001") Then
                Return True
            End If
            If comprobante.Hospedaje.DiasPermanencia > 0 Then
                Return True
            End If
            If comprobante.Hospedaje.FechaConsumo <> CDate("01/01/0001") Then
                Return True
            End If

            ' The tourist-package fields are read only when the package exists; a null package
            ' adds nothing.
            If comprobante.Hospedaje.PaqueteTuristico IsNot Nothing Then
                If comprobante.Hospedaje.PaqueteTuristico.NombreApellido <> "" Then
                    Return True
                End If
                If comprobante.Hospedaje.PaqueteTuristico.TipoDocumento <> "" Then
                    Return True
                End If
                If comprobante.Hospedaje.PaqueteTuristico.NumeroDocumento <> "" Then
                    Return True
                End If
            End If

        End If

        If comprobante.ComprobantePropiedadesAdicionales IsNot Nothing AndAlso comprobante.ComprobantePropiedadesAdicionales.Count > 0 Then

            For Each Propiedad_Sunat As ENComprobantePropiedadesAdicionales In comprobante.ComprobantePropiedadesAdicionales
                ' An additional property counts only when both Codigo and Valor pass
                ' ModUtil.p_ValidaNuloVacio_Cadena; one of them alone is not enough.
                If ModUtil.p_ValidaNuloVacio_Cadena(Propiedad_Sunat.Codigo) = True And ModUtil.p_ValidaNuloVacio_Cadena(Propiedad_Sunat.Valor) = True Then
                    Return True
                End If
            Next
        End If

        ' AndAlso runs the null test first, so the helper only receives a non-null TipoOperacion.
        If comprobante.TipoOperacion IsNot Nothing AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoOperacion) Then
            Return True
        End If
        If comprobante.InformacionGuia IsNot Nothing Then
            If comprobante.InformacionGuia.PuntoLlegada IsNot Nothing Then
                ' Or does not short-circuit, so the helper is called for all seven arrival-address
                ' fields before the result is tested; any single one passing is enough.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) Or
                      ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion) Or
                    ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) Or
                    ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) Or
                    ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) Or
                    ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) Or
                    ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) Then
                    Return True
                End If
            End If
            If comprobante.InformacionGuia.PuntoPartida IsNot Nothing Then
                ' Same seven-field test for the departure address, which is read only when
                ' PuntoPartida exists.
                If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo) Or
            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion) Or
          ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion) Or
            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia) Or
            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento) Or
            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito) Or
            ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then
                    Return True
                End If
            End If
            ' Carrier, licence, vehicle and transport-mode fields each count on their own. A
            ' positive TotalPesoBruto counts even when every text field is empty.
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) Or
             ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo) Or
       ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) Then
                Return True
            End If
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) Then
                Return True
            End If
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) Or
             ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) Or
       ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) Then
                Return True
            End If
            If ModUtil.p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) Then
                Return True
            End If
            If comprobante.InformacionGuia.TotalPesoBruto > 0 Then
                Return True
            End If
        End If

        ' Only Placa is checked for each vehicle; the null test keeps a missing plate away from
        ' the helper.
        If comprobante.Vehiculo IsNot Nothing AndAlso comprobante.Vehiculo.Count > 0 Then
            For Each item_Datos_Vehiculo As ENVehiculo In comprobante.Vehiculo

                If item_Datos_Vehiculo.Placa IsNot Nothing Then
                    If ModUtil.p_ValidaNuloVacio_Cadena(item_Datos_Vehiculo.Placa) Then
                        Return True
                    End If
                End If
            Next
        End If



        If comprobante.Comprobante_MontosAdicionalesGeneral IsNot Nothing AndAlso comprobante.Comprobante_MontosAdicionalesGeneral.Count > 0 Then
            For Each ListMontosAdicionales As ENComprobanteMontosAdicionales In comprobante.Comprobante_MontosAdicionalesGeneral

                ' Code 1001 counts only together with a positive TotalPrepago on the comprobante.
                ' For any code, including 1001, a MontoTotal that Val reads as positive also
                ' counts. Val reads "0.00" or non-numeric text as 0, so such an entry has no
                ' effect.
                If ListMontosAdicionales.Codigo = "1001" Then

                    If comprobante.TotalPrepago > 0 Then
                        Return True
                    End If

                End If
                If Val(ListMontosAdicionales.MontoTotal) > 0 Then
                    Return True
                End If
            Next
        Else
            ' A null or empty list ends the method here with False, the same result as reaching
            ' the final Return False after the loop.
            Return False
        End If

        Return False
    End Function

    ''' <summary>
    ''' Writes the whole ext:UBLExtensions element. First comes the optional AdditionalInformation
    ''' container with its four writers, then each optional section writer in a fixed order, which
    ''' sets the order of the extension blocks in the output. Every writer called here must close
    ''' what it opens, because the single WriteEndElement at the end must land on ext:UBLExtensions.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ruc As String)
        _strGrupo = "p_Genera_UBLExtensions"
        Try

            With writer

                .WriteStartElement("ext:UBLExtensions")

                ' The start tags below depend on a second call to ValidarUBL, while the end tags
                ' depend on validaUbl. Both calls evaluate the same comprobante, and the two
                ' results must agree for the three start tags to pair with the three end tags.
                Dim validaUbl As Boolean = ValidarUBL(comprobante)

                If ValidarUBL(comprobante) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("sac:AdditionalInformation")
                End If


                ' These four writers run whether or not the container was opened; when it was not,
                ' whatever they write goes directly under ext:UBLExtensions.
                p_Genera_DatosComprobante_MontosAdicionales(writer, comprobante.Comprobante_MontosAdicionalesGeneral, comprobante)

                p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)

                p_Genera_DatosComprobante_Hospedaje(writer, comprobante)

                p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(writer, comprobante.ComprobantePropiedadesAdicionales, comprobante)
                ' Closes sac:AdditionalInformation, ext:ExtensionContent and ext:UBLExtension in
                ' that order, so the section writers below start again at the ext:UBLExtensions
                ' level.
                If validaUbl Then
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                ' Each call below decides from the comprobante whether to write anything. For
                ' example, p_Genera_ComercioExterior writes nothing when ComercioExterior is null
                ' or empty.
                p_Genera_EVDARIA(writer, comprobante)
                p_Genera_IntegracionExtension(writer, comprobante)
                p_Genera_GrillaComprobante(writer, comprobante)
                p_Genera_GrillaComercial(writer, comprobante)
                p_Genera_ReceptorOpcionales(writer, comprobante)
                p_Genera_ComercioExterior(writer, comprobante)
                p_Genera_Vehiculo(writer, comprobante)
                p_Genera_Salud(writer, comprobante)
                p_Genera_TipoPlantilla(writer, comprobante)
                p_Genera_Anticipo(writer, comprobante)
                p_Genera_Comercial(writer, comprobante)
                p_Genera_Sucursal(writer, comprobante)
                p_Genera_AgenteCarga(writer, comprobante)
                p_Genera_FondoGarantia(writer, comprobante)
                p_Genera_Texto(writer, comprobante)
                p_Genera_GlosaDescuento(writer, comprobante)
                p_Genera_AliasCliente(writer, comprobante)
                p_Genera_TipoPago(writer, comprobante)
                p_Genera_PrecioVentaItem(writer, comprobante)
                p_Genera_redondeo(writer, comprobante)
                p_Genera_Educacion(writer, comprobante)
                p_Genera_MontoLetrasAdicional(writer, comprobante)
                p_Genera_AutenticacionCorreo(writer, comprobante, ruc)
                p_Genera_AdicionalPercepcion(writer, comprobante)
                p_Genera_AdditionalInformationRequest(writer, comprobante)
                p_Genera_AdditionalInformationSupervisor(writer, comprobante)
                ' The signature block is added only when ConfigLog.UtilizaFirmaNativa returns True
                ' for this ruc with an empty second argument; otherwise the element closes without
                ' it.
                If ConfigLog.UtilizaFirmaNativa(ruc, "") Then
                    p_Genera_BloqueFirma(writer, comprobante)
                End If

                ' Closes the ext:UBLExtensions element opened at the start; every extension block
                ' written above ends up inside it.
                .WriteEndElement()
            End With

        Catch ex As Exception
            ' The writers called above may overwrite _strGrupo, so the name in this message is the
            ' last one stored and is not necessarily p_Genera_UBLExtensions.
            Throw New Exception("|Proc;" & _strGrupo & " " & "Motivo;" & ex.Message)
        End Try
    End Sub

End Class

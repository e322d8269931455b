' Builds the ext:UBLExtensions section of a UBL invoice XML through an XmlTextWriter, and first
' decides whether the sac:AdditionalInformation wrapper is needed. ValidarUBL walks the
' ENComprobante in a fixed order and returns True on the first piece of data it finds.
' p_Genera_UBLExtensions uses that result to open ext:UBLExtension, ext:ExtensionContent and
' sac:AdditionalInformation, lets four generators write inside them, then closes all three before
' the remaining generators append their blocks. The order of the generator calls is the order of
' elements in the output, and every element opened here is closed here so the writer's nesting
' stays balanced for the caller.
Imports System.Xml
Imports System.Text.Encoding
Imports Libreria.XML.Facturacion.BE
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Security.Cryptography.Xml
Imports System.Net.Mail
Imports System.Net.Mime


Partial Public Class GeneraBXML
#Region " Método validar UBL "
    ''' <summary>
    ''' Declared without an As clause, so it returns Object holding a Boolean, which the If in
    ''' p_Genera_UBLExtensions converts back. It checks detracción, proveedor, comercialización,
    ''' hospedaje, propiedades adicionales, tipo de operación, guía, vehículo and montos adicionales
    ''' in that order and returns True at the first field or list item that carries a value; it
    ''' reaches False only when every check fails.
    ''' </summary>
    Public Function ValidarUBL(ByVal comprobante As ENComprobante)
        'TIPO INFORMACION PRODUCTOS
        If comprobante.Detraccion IsNot Nothing AndAlso comprobante.Detraccion.Count > 0 Then
            For Each eDet As ENDetraccion In comprobante.Detraccion
                ' Never set to True in this method, so each onlyOne = False test below passes and
                ' the first non-empty raw list returns True.
                Dim onlyOne As Boolean = False

                Dim tieneListasDetraccion As Boolean = True
                ' VB's And evaluates all three operands. Only an entry whose three lists are all
                ' Nothing skips the filtering block; an entry with empty but non-Nothing lists
                ' still goes through it.
                If eDet.Monto Is Nothing And eDet.Porcentaje Is Nothing And eDet.ValorReferencial Is Nothing Then
                    tieneListasDetraccion = False
                End If

                If tieneListasDetraccion Then
                    Dim lEMonto As New List(Of ENMonto)
                    ' Reads as (eDet.Monto Is Nothing) = False, that is, the list exists.
                    If eDet.Monto Is Nothing = False Then
                        ' Keeps only items whose Codigo passes ModUtil.p_ValidaNuloVacio and whose
                        ' Valor is above zero; with And both conditions are evaluated for every
                        ' item.
                        lEMonto = eDet.Monto.Where(Function(eMonto) ModUtil.p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0).ToList
                    End If

                    Dim lEPorcentaje As New List(Of ENPorcentaje)
                    If eDet.Porcentaje Is Nothing = False Then
                        lEPorcentaje = eDet.Porcentaje.Where(Function(ePor) ModUtil.p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0).ToList
                    End If

                    Dim lEValorReferencial As New List(Of ENValorReferencial)
                    If eDet.ValorReferencial Is Nothing = False Then
                        lEValorReferencial = eDet.ValorReferencial.Where(Function(eValor) ModUtil.p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0).ToList
                    End If

                    ' The filtered lists only gate this block; the checks inside look at the raw
                    ' lists. Example: Monto holds one valid item and ValorReferencial holds one
                    ' item with Valor 0. lEMonto has 1 element, so this passes, and the raw
                    ' ValorReferencial count of 1 then returns True at the first check.
                    If lEMonto.Count > 0 OrElse lEPorcentaje.Count > 0 OrElse lEValorReferencial.Count > 0 Then

                        If eDet.ValorReferencial Is Nothing = False Then
                            If eDet.ValorReferencial.Count >= 1 Then

                                Dim eValor As ENValorReferencial = eDet.ValorReferencial(0)

                                If onlyOne = False Then
                                    Return True
                                End If

                            End If
                        End If
                        If eDet.Monto Is Nothing = False Then
                            If eDet.Monto.Count >= 1 Then

                                Dim eMonto As ENMonto = eDet.Monto(0)

                                If onlyOne = False Then
                                    Return True
                                End If

                            End If
                        End If
                        If eDet.Porcentaje Is Nothing = False Then
                            If eDet.Porcentaje.Count >= 1 Then

                                Dim ePorcentaje As ENPorcentaje = eDet.Porcentaje(0)

                                If onlyOne = False Then
                                    Return True
                                End If

                            End If
                        End If

                    End If
                End If

                If eDet.BienesServicios Is Nothing = False Then
                    If eDet.BienesServicios.Count >= 1 Then

                        ' The first element returns True on the first pass, so any non-empty list
                        ' counts as data without its contents being inspected.
                        For Each eCCdetBS As ENBienesServicios In eDet.BienesServicios
                            Return True
                        Next eCCdetBS

                    End If
                End If

                If eDet.NumeroCuenta Is Nothing = False Then
                    If eDet.NumeroCuenta.Count >= 1 Then

                        ' As with BienesServicios, one element of any content is enough to return
                        ' True.
                        For Each eNCta As ENNumeroCuenta In eDet.NumeroCuenta
                            Return True
                        Next eNCta

                    End If
                End If

                ' Only the first recurso hidrobiológico is examined: if none of its four sub-lists
                ' has an element, the Exit For below leaves the loop after that single pass.
                If eDet.RecursosHidrobiologicos Is Nothing = False Then
                    If eDet.RecursosHidrobiologicos.Count >= 1 Then

                        Dim correlativoHidro As Integer = 0
                        For Each eRH As ENRecursosHidrobiologicos In eDet.RecursosHidrobiologicos
                            correlativoHidro += 1
                            If eRH.RecursosHidrobiologicos_Nombre Is Nothing = False Then
                                If eRH.RecursosHidrobiologicos_Nombre.Count >= 1 Then

                                    For Each eNomH As ENRecursosHidrobiologicos_Nombre In eRH.RecursosHidrobiologicos_Nombre
                                        Return True
                                    Next eNomH

                                End If
                            End If

                            If eRH.RecursosHidrobiologicos_Descripcion Is Nothing = False Then
                                If eRH.RecursosHidrobiologicos_Descripcion.Count >= 1 Then

                                    For Each eDescH As ENRecursosHidrobiologicos_Descripcion In eRH.RecursosHidrobiologicos_Descripcion
                                        Return True
                                    Next eDescH

                                End If
                            End If

                            If eRH.RecursosHidrobiologicos_LugarDescarga Is Nothing = False Then
                                If eRH.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then

                                    For Each eLugarDesH As ENRecursosHidrobiologicos_LugarDescarga In eRH.RecursosHidrobiologicos_LugarDescarga
                                        Return True
                                    Next eLugarDesH

                                End If
                            End If

                            If eRH.RecursosHidrobiologicos_FechaDescarga Is Nothing = False Then
                                If eRH.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then

                                    For Each eFechaDesH As ENRecursosHidrobiologicos_FechaDescarga In eRH.RecursosHidrobiologicos_FechaDescarga
                                        Return True
                                    Next eFechaDesH

                                End If

                            End If
                            If correlativoHidro = 1 Then Exit For
                        Next eRH

                    End If
                End If

                If eDet.TransporteBienes IsNot Nothing Then
                    If eDet.TransporteBienes.Count > 0 Then
                        For Each oTrans As ENTransporteBienes In eDet.TransporteBienes
                            ' In VB string comparison Nothing equals "", so a field that was never
                            ' assigned counts as empty here and in the similar checks below.
                            If oTrans.NumeroMTC <> "" Then
                                Return True
                            End If

                            If oTrans.ConfiguracionVehicular <> "" Then
                                Return True
                            End If

                            If oTrans.PuntoOrigen <> "" Then
                                Return True
                            End If

                            If oTrans.PuntoDestino <> "" Then
                                Return True
                            End If

                            ' Unlike the text fields, ValorReferencial counts only when strictly
                            ' positive; 0 or a negative amount is treated as no data.
                            If oTrans.ValorReferencial > 0 Then
                                Return True
                            End If
                        Next
                    End If
                End If
            Next eDet
        End If

        ' A proveedor counts as data when any one of its four text fields is non-empty; the first
        ' such proveedor returns True.
        If comprobante.Proveedor IsNot Nothing AndAlso comprobante.Proveedor.Count > 0 Then
            For Each oProv As ENProveedor In comprobante.Proveedor
                If oProv.NumeroExpediente <> "" Then
                    Return True
                End If

                If oProv.CodigoUnidadEjecutora <> "" Then
                    Return True
                End If

                If oProv.NumeroProcesoSeleccion <> "" Then
                    Return True
                End If

                If oProv.NumeroContrato <> "" Then
                    Return True
                End If
            Next
        End If

        ' Same rule for comercialización: any one of the five text fields being non-empty is
        ' enough.
        If comprobante.Comercializacion IsNot Nothing AndAlso comprobante.Comercializacion.Count > 0 Then
            For Each eComerc As ENComercializacion In comprobante.Comercializacion
                If eComerc.CodigoConcesionMinera <> "" Then
                    Return True
                End If

                If eComerc.NroDeclaracionCompromiso <> "" Then
                    Return True
                End If

                If eComerc.NroRegistroEspecial <> "" Then
                    Return True
                End If

                If eComerc.NroResolucionAutoriza <> "" Then
                    Return True
                End If

                If eComerc.LeyMineral <> "" Then
                    Return True
                End If
            Next
        End If

        ' Hospedaje is a single object, not a list; any non-empty country, a date different from
        ' the default, a positive stay length or a filled tourist-package field returns True.
        If comprobante.Hospedaje IsNot Nothing Then
            If comprobante.Hospedaje.PaisPasaporte <> "" Then
                Return True
            End If

            If comprobante.Hospedaje.PaisResidencia <> "" Then
                Return True
            End If

            ' Compares the date part against the default Date value, so a date never
            ' assigned does not count as data.
            If comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            If comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            If comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            If comprobante.Hospedaje.DiasPermanencia > 0 Then
                Return True
            End If

            If comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            ' The tourist package is checked only when the object exists, so a Hospedaje with no
            ' PaqueteTuristico is judged on the fields above alone.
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

        'TIPO INFORMACION COMPROBANTE
        If comprobante.ComprobantePropiedadesAdicionales IsNot Nothing AndAlso comprobante.ComprobantePropiedadesAdicionales.Count > 0 Then
            For Each ePropiedades As ENComprobantePropiedadesAdicionales In comprobante.ComprobantePropiedadesAdicionales
                ' Here both Codigo and Valor must pass the check; a property with a code but no
                ' value, or the reverse, does not count.
                If ModUtil.p_ValidaNuloVacio_Cadena(ePropiedades.Codigo) And ModUtil.p_ValidaNuloVacio_Cadena(ePropiedades.Valor) Then
                    Return True
                End If
            Next ePropiedades
        End If

        ' The Nothing test runs before ModUtil.p_ValidaNuloVacio_Cadena is reached because AndAlso
        ' short-circuits.
        If comprobante.TipoOperacion IsNot Nothing AndAlso ModUtil.p_ValidaNuloVacio_Cadena(comprobante.TipoOperacion) Then
            Return True
        End If

        If comprobante.InformacionGuia IsNot Nothing Then
            If comprobante.InformacionGuia.PuntoLlegada IsNot Nothing Then
                ' Or does not short-circuit, so all seven address checks run before the result is
                ' known; any one passing returns True. The same applies to PuntoPartida below.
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

            ' Transport data counts when any of the carrier identifiers passes; licence, vehicle,
            ' transport mode and gross weight follow as separate checks.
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

            ' Weight counts only when strictly positive.
            If comprobante.InformacionGuia.TotalPesoBruto > 0 Then
                Return True
            End If
        End If

        If comprobante.Vehiculo IsNot Nothing Then
            If comprobante.Vehiculo.Count > 0 Then
                For Each eVehic As ENVehiculo In comprobante.Vehiculo
                    ' The Nothing guard runs before ModUtil.p_ValidaNuloVacio_Cadena; the first
                    ' vehicle with a plate that passes returns True.
                    If eVehic.Placa IsNot Nothing Then
                        If ModUtil.p_ValidaNuloVacio_Cadena(eVehic.Placa) Then
                            Return True
                        End If
                    End If
                Next
            End If
        End If

        If comprobante.Comprobante_MontosAdicionalesGeneral IsNot Nothing Then
            If comprobante.Comprobante_MontosAdicionalesGeneral.Count > 0 Then
                For Each eMontoAdic As ENComprobanteMontosAdicionales In comprobante.Comprobante_MontosAdicionalesGeneral
                    ' Code "1001" counts only when the comprobante also has a positive
                    ' TotalPrepago; otherwise the amount itself decides on the next check.
                    If eMontoAdic.Codigo = "1001" AndAlso comprobante.TotalPrepago > 0 Then
                        Return True
                    End If

                    ' Val reads the leading number of the string and stops at the first character
                    ' it does not accept: "12.50" gives 12.5 and counts, "abc" gives 0 and does
                    ' not, and "12,50" gives 12 because the comma ends the number.
                    If Val(eMontoAdic.MontoTotal) > 0 Then
                        Return True
                    End If
                Next eMontoAdic
            Else
                ' An existing but empty list ends the method with False at once, the same result
                ' as reaching the final line.
                Return False
            End If
        End If

        Return False
    End Function
#End Region

#Region " Método encargado de generar nodo UBLExtensions "
    ''' <summary>
    ''' Writes the complete ext:UBLExtensions element for the comprobante; every generator receives
    ''' the same writer, so the call order below fixes the order of blocks in the XML. Any exception
    ''' is rethrown tagged with this method's name.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante,
                                       ByVal ruc As String)

        ' Recorded so the message built in the Catch names the generator that failed.
        _strGrupo = "p_Genera_UBLExtensions"

        Try
            With writer
                ' Opened whatever ValidarUBL returns, so ext:UBLExtensions is always written when
                ' no exception occurs; it is closed by the last WriteEndElement.
                .WriteStartElement("ext:UBLExtensions")

                ' This stored value decides the closing of the three wrappers further down. The
                ' open below and that close must agree, or the writer's nesting shifts and the
                ' final WriteEndElement closes the wrong element.
                Dim hayInformacionUBL As Boolean = ValidarUBL(comprobante)

                If ValidarUBL(comprobante) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("sac:AdditionalInformation")
                End If

                ' These four calls run whether or not the wrapper is open. When it is open,
                ' whatever they write lands inside sac:AdditionalInformation; when it is not, it
                ' lands directly under ext:UBLExtensions.
                p_Genera_DatosComprobante_MontosAdicionales(writer, comprobante.Comprobante_MontosAdicionalesGeneral, comprobante)

                p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)

                p_Genera_DatosComprobante_Hospedaje(writer, comprobante)

                p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(writer, comprobante.ComprobantePropiedadesAdicionales, comprobante)

                ' Closing here, before p_Genera_EVDARIA, places the montos, detraccion, hospedaje and
                ' propiedades output inside sac:AdditionalInformation. The blocks written after
                ' this sit directly under ext:UBLExtensions.
                If hayInformacionUBL Then
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If

                ' From here on, every generator writes directly under ext:UBLExtensions, after the
                ' AdditionalInformation block when one exists.
                p_Genera_EVDARIA(writer, comprobante)

                p_Genera_IntegracionExtension(writer, comprobante)

                p_Genera_GrillaComprobante(writer, comprobante)

                p_Genera_GrillaComercial(writer, comprobante)

                p_Genera_ReceptorOpcionales(writer, comprobante)

                p_Genera_ComercioExterior(writer, comprobante)

                p_Genera_Vehiculo(writer, comprobante)

                p_Genera_Salud(writer, comprobante)

                p_Genera_TipoPlantilla(writer, comprobante)

                p_Genera_prepago_anticipo(writer, comprobante)

                p_Genera_Texto(writer, comprobante)

                p_Genera_GlosaDescuento(writer, comprobante)

                p_Genera_Sucursal(writer, comprobante)

                p_Genera_AgenteCarga(writer, comprobante)

                p_Genera_AliasCliente(writer, comprobante)

                p_Genera_TipoPago(writer, comprobante)

                p_Genera_PrecioVentaItem(writer, comprobante)

                p_Genera_redondeo(writer, comprobante)

                ' Receives the ruc as well as the comprobante, unlike the generators around it.
                p_Genera_AutenticacionCorreo(writer, comprobante, ruc)

                p_Genera_AdicionalPercepcion(writer, comprobante)

                p_Genera_Educacion(writer, comprobante)

                p_Genera_MontoLetrasAdicional(writer, comprobante)

                p_Genera_AdditionalInformationRequest(writer, comprobante)

                p_Genera_AdditionalInformationSupervisor(writer, comprobante)

                ' Only when ConfigLog.UtilizaFirmaNativa returns True for this ruc is the
                ' signature block written, and then as the last child of ext:UBLExtensions.
                If ConfigLog.UtilizaFirmaNativa(ruc, "") Then
                    p_Genera_BloqueFirma(writer, comprobante)
                End If

                ' Closes the ext:UBLExtensions opened at the start of the With block.
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Only the message is carried into the new exception, prefixed as
            ' "|Grupo;p_Genera_UBLExtensions Motivo;"; the original exception is not attached as
            ' its inner exception.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
#End Region

End Class

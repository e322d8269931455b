' Builds a UBL 2 Invoice XML file on disk from an invoice object and then signs that file in
' place. GeneraArchivoXml creates the target folder if needed and opens one indented UTF-8 writer.
' It declares every namespace prefix on the root element, then passes that same writer through a
' fixed sequence of p_Genera_* helpers, each of which appends its own section in document order.
' The writer is closed before signing because the signers receive only the file path. Helpers
' store their name in the shared _strGrupo field and rethrow failures tagged with it, so the outer
' handler can report which section failed. ValidarUBL is a separate predicate that reports whether
' any of several optional data groups carries a value.
Imports System.Text
Imports org.evdaria.comprobanteelectronico.model.xml.ctr
Imports log4net
Imports Libreria.Seguridad

Partial Public Class GeneraBXML_2_1

    ''' <summary>
    ''' Returns True only when both the XML and the signing step succeed. strMsgError is filled only
    ''' when building the XML fails; a signing failure returns False with strMsgError left untouched
    ''' and the cause only logged.
    ''' </summary>
    Function GeneraArchivoXml(ByVal strRutaArchivo As String, _
                              ByVal strNombreArchivo As String, _
                              ByVal oGeneral As General, _
                              ByVal strRutaLog As String, _
                              ByVal strCertificado As String, _
                              ByRef strMsgError As String) As Boolean
        ' Declared outside the Try so the outer catch can close a writer that was opened but not
        ' finished.
        Dim Writer As System.Xml.XmlTextWriter = Nothing

        ' _strGrupo is shared by every helper in the class, and each helper overwrites it on
        ' entry. By the time the catch runs, it holds the name of whichever helper set it last,
        ' not necessarily this method's name.
        _strGrupo = "GeneraArchivoXml"

        Try

            ' The folder is created only when missing, so repeated calls into an existing folder
            ' do not fail here.
            If Not System.IO.Directory.Exists(strRutaArchivo) Then
                MkDir(strRutaArchivo)
            End If

            ' The path is joined with a literal backslash, and the same expression is rebuilt
            ' later for signing, so all those places must stay in step. An existing file of that
            ' name is overwritten.
            Writer = New System.Xml.XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)

            ' Indentation only affects layout. WriteStartDocument emits the XML declaration, which
            ' must come before any element.
            Writer.Formatting = System.Xml.Formatting.Indented
            Writer.WriteStartDocument()
            ' The root is written without a prefix and is placed in the Invoice namespace by the
            ' default xmlns attribute written next.
            Writer.WriteStartElement("Invoice")




            ' Child elements are written with literal prefixes such as cac:, cbc:, ext: and
            ' evdaria:. These attributes are what bind those prefixes, so every prefix used below
            ' must be declared here on the root.
            Writer.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
            Writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            Writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            Writer.WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            Writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            Writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            Writer.WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            Writer.WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            Writer.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            Writer.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            Writer.WriteAttributeString("xmlns:evdaria", "http://tempuri.org/")

            ' UBLExtensions must be the first child of the UBL Invoice root, so it is written
            ' before any cbc or cac content. This helper also closes the ext:UBLExtensions element
            ' itself.
            p_Genera_UBLExtensions(Writer, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc)

            ' From here on, the call order is the element order in the file. UBL schemas define
            ' fixed sequences, so moving a call can make the document invalid even when every
            ' element is individually correct.
            p_Genera_DatosComprobante(Writer, oGeneral.oENComprobante)
            p_Genera_OrderReference(Writer, oGeneral.oENComprobante)

            ' The guide collection is passed as is and may be Nothing; handling of that case is
            ' left to the helper.
            p_Genera_DatosGuiaRemision(Writer, oGeneral.oENComprobante.ComprobanteGuia)

            p_Genera_DatosDocumentoAdicionalReferencia(Writer, oGeneral.oENComprobante.ComprobanteOtrosDocumentos, _
                                                       oGeneral.oENComprobante, oGeneral.oENEmpresa)


            ' The signature reference is written before the issuer party, matching the order that
            ' UBL requires for those elements.
            p_Genera_DatosReferenciaFirma(Writer, oGeneral.oENEmpresa)
            p_Genera_DatosEmisor(Writer, oGeneral.oENEmpresa, oGeneral.oENComprobante)
            p_Genera_DatosCliente(Writer, oGeneral.oENComprobante)
            p_Genera_ConsignatarioRemitente(Writer, oGeneral.oENComprobante)
            ' When Incoterm is Nothing, or its value is empty, nothing at all is written for
            ' delivery terms.
            p_Genera_Incoterm(Writer, oGeneral.oENComprobante.Incoterm)
            p_Genera_TerminosFormaPago(Writer, oGeneral.oENComprobante, oGeneral.oENComprobante.Detraccion)
            p_Genera_Prepago(Writer, oGeneral.oENComprobante, oGeneral.oENEmpresa)
            p_Genera_ImpuestoGlobales(Writer, oGeneral.oENComprobante.ComprobanteImpuestos, oGeneral.oENComprobante, oGeneral.oENComprobante.Comprobante_MontosAdicionalesGeneral)
            p_Genera_Totales(Writer, oGeneral.oENComprobante)
            ' Invoice lines come last, after all document-level totals, as the UBL sequence places
            ' them.
            p_Genera_Detalles(Writer, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)

            ' Closes the Invoice root. WriteEndDocument then ends the document, so no further
            ' content can be added.
            Writer.WriteEndElement()
            Writer.WriteEndDocument()
            ' Flush and Close must both happen before signing, because the signers open the file
            ' by path and would otherwise see an incomplete or locked file.
            Writer.Flush()
            Writer.Close()

            ' Created before the branch because it is needed both in the default path and as the
            ' fallback when certificate signing throws.
            Dim objSignature As New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean

            Try

                Dim certificado As String = ""
                ' UtilizaFirmaNativa returns the choice for this company's Ruc and fills
                ' certificado through its ByRef argument. p_Genera_UBLExtensions makes the same
                ' query to decide whether to write the signature block, so the XML content and the
                ' signing path agree as long as the configuration does not change between the two
                ' calls.
                Dim usaFirmaNativa As Boolean = ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, certificado)
                If usaFirmaNativa Then
                    Dim archivo As String = strRutaArchivo & "\" & strNombreArchivo
                    Try
                        ' Signs the finished file with the configured certificate. Any exception
                        ' falls through to the keystore signer on the same file, so a native
                        ' failure alone does not make the method return False.
                        FirmaXML.Firmar(archivo, certificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        ' Fallback path: both file arguments point at the same file, so the signed
                        ' output lands where the unsigned one was. Repository path and credentials
                        ' come from ParamConfRutaRepositorio and oGeneral.
                        objSignature.executeDllLog((strRutaArchivo + "\" + strNombreArchivo), strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    ' Default path when certificate signing is not configured for this Ruc. It
                    ' uses the same arguments as the fallback.
                    objSignature.executeDllLog((strRutaArchivo + "\" + strNombreArchivo), strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If

                ' True is returned whichever signer ran; the log entries are the only record of
                ' which one it was.
                Return True
            Catch ex As Exception
                ' Reached when the keystore signer throws, including when it throws after a failed
                ' native attempt. The writer is already closed here, so there is nothing to
                ' release.
                log.Error(ex.Message, ex)
                Return False

            End Try


        Catch ex As Exception
            ' Produces text such as "Grupo:p_Genera_Incoterm| Mensaje:|Grupo;p_Genera_Incoterm
            ' Motivo;X" when that helper fails with message X and nothing inside it changed
            ' _strGrupo. The outer tag and the helper's own tag then repeat the same name.
            strMsgError = "Grupo:" & _strGrupo _
                        & "| Mensaje:" & ex.Message

            log.Error(strMsgError, ex)

            ' Writer is Nothing if the failure happened before or while opening the file.
            ' Otherwise closing it releases the file handle, and the partially written file stays
            ' on disk.
            If Writer IsNot Nothing Then
                Writer.Close()
            End If

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes one cac:DeliveryTerms element holding a single cbc:ID, and only when Valor passes
    ''' p_ValidaNuloVacio_Cadena. Otherwise it writes nothing.
    ''' </summary>
    Private Sub p_Genera_Incoterm(ByVal writer As System.Xml.XmlTextWriter, ByVal incoterm As ENIncoterm)
        '1 Grupo
        '0..n Varios

        _strGrupo = "p_Genera_Incoterm"
        Try
            ' A missing incoterm is normal and produces no element and no error.
            If incoterm Is Nothing Then Exit Sub
            With writer
                If p_ValidaNuloVacio_Cadena(incoterm.Valor) Then
                    .WriteStartElement("cac:DeliveryTerms")

                    p_WriteElementString(writer, incoterm.Valor, _
                                        "cbc:ID", "Valor", "M")
                    .WriteEndElement()
                End If
            End With

        Catch ex As Exception
            ' Only the message is carried forward, prefixed with this helper's name, so callers
            ' see text rather than the original exception type.
            Throw New Exception("|Grupo;" & _strGrupo & _
                                " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True at the first optional group found to carry a value, and False when none do.
    ''' With no declared return type, the result comes back as Object holding a Boolean. A Nothing
    ''' comprobante throws on the first property access.
    ''' </summary>
    Function ValidarUBL(ByVal comprobante As ENComprobante)
        If comprobante.Detraccion IsNot Nothing Then 'Detracción
            If comprobante.Detraccion.Count > 0 Then
                ' Each detraction is checked in turn, and the first one with a usable value ends
                ' the whole function with True.
                For Each detraccion As Libreria.XML.Facturacion.ENDetraccion In comprobante.Detraccion

                    Dim Validamontos As Boolean = False
                    Dim Is_TieneValor As Boolean = True
                    ' Is_TieneValor is False only when all three lists are Nothing. Empty lists
                    ' still go on to the filtering step.
                    If detraccion.Monto Is Nothing And detraccion.Porcentaje Is Nothing And detraccion.ValorReferencial Is Nothing Then
                        Is_TieneValor = False
                    End If

                    If Is_TieneValor Then
                        Dim listaMonto As New List(Of ENMonto)
                        If detraccion.Monto IsNot Nothing Then
                            ' Keeps only entries whose Codigo passes p_ValidaNuloVacio and whose
                            ' Valor is above zero. Because And is not short-circuiting, both
                            ' conditions are always evaluated.
                            listaMonto = detraccion.Monto.Where(Function(eMonto) _
                                                                    p_ValidaNuloVacio(eMonto.Codigo) And
                                                                    eMonto.Valor > 0).ToList()
                        End If

                        Dim listPorcentaje As New List(Of ENPorcentaje)
                        If detraccion.Porcentaje IsNot Nothing Then
                            listPorcentaje = detraccion.Porcentaje.Where(Function(ePor) _
                                                                    p_ValidaNuloVacio(ePor.Codigo) And
                                                                    ePor.Valor > 0).ToList()
                        End If

                        Dim listaValorReferencial As New List(Of ENValorReferencial)
                        If detraccion.ValorReferencial IsNot Nothing Then
                            listaValorReferencial = detraccion.ValorReferencial.Where(Function(eValor) _
                                                                    p_ValidaNuloVacio(eValor.Codigo) And
                                                                    eValor.Valor > 0).ToList()
                        End If

                        ' Validamontos is never set to True, so once any filtered list is
                        ' non-empty the following blocks return True for the first raw list that
                        ' has an element. Example: Monto holds one entry with Valor 0 and
                        ' Porcentaje holds one entry passing the code check with Valor 10. The
                        ' filtered Porcentaje count is 1, ValorReferencial is Nothing and is
                        ' skipped, and the check on Monto returns True because its raw list has
                        ' one item.
                        If listaMonto.Count > 0 Or listPorcentaje.Count > 0 Or listaValorReferencial.Count > 0 Then
                            If Not detraccion.ValorReferencial Is Nothing Then
                                If detraccion.ValorReferencial.Count >= 1 Then
                                    Dim valor As ENValorReferencial = detraccion.ValorReferencial(0)
                                    If Validamontos = False Then
                                        Return True
                                    End If

                                End If
                            End If

                            If Not detraccion.Monto Is Nothing Then
                                If detraccion.Monto.Count >= 1 Then
                                    Dim valor As ENMonto = detraccion.Monto(0)
                                    If Validamontos = False Then
                                        Return True
                                    End If
                                End If
                            End If

                            If Not detraccion.Porcentaje Is Nothing Then
                                If detraccion.Porcentaje.Count >= 1 Then
                                    Dim valor As ENPorcentaje = detraccion.Porcentaje(0)
                                    If Validamontos = False Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If


                    ' Only the first hydrobiological entry is inspected, because the loop exits
                    ' once indice reaches 1. A second entry with data but an empty first entry
                    ' gives no True from this block.
                    If Not detraccion.RecursosHidrobiologicos Is Nothing Then
                        If Not detraccion.RecursosHidrobiologicos.Count < 1 Then
                            Dim indice As Integer = 0
                            For Each validaValor As ENRecursosHidrobiologicos In detraccion.RecursosHidrobiologicos
                                indice = indice + 1
                                If validaValor.RecursosHidrobiologicos_Nombre IsNot Nothing Then
                                    If validaValor.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                        ' A For Each that returns on its first pass simply means
                                        ' "this list has at least one item", whatever the item
                                        ' holds.
                                        For Each lvalor As ENRecursosHidrobiologicos_Nombre In validaValor.RecursosHidrobiologicos_Nombre
                                            Return True
                                        Next
                                    End If

                                End If


                                If validaValor.RecursosHidrobiologicos_Descripcion IsNot Nothing Then
                                    If validaValor.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                        For Each lvalor As ENRecursosHidrobiologicos_Descripcion In validaValor.RecursosHidrobiologicos_Descripcion
                                            Return True
                                        Next
                                    End If

                                End If

                                If validaValor.RecursosHidrobiologicos_LugarDescarga IsNot Nothing Then
                                    If validaValor.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                        For Each lvalor As ENRecursosHidrobiologicos_LugarDescarga In validaValor.RecursosHidrobiologicos_LugarDescarga
                                            Return True
                                        Next
                                    End If

                                End If

                                If validaValor.RecursosHidrobiologicos_FechaDescarga IsNot Nothing Then
                                    If validaValor.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                        For Each lvalor As ENRecursosHidrobiologicos_FechaDescarga In validaValor.RecursosHidrobiologicos_FechaDescarga
                                            Return True
                                        Next
                                    End If

                                End If

                                If indice = 1 Then
                                    Exit For
                                End If
                            Next
                        End If

                    End If

                    ' In Visual Basic, a Nothing string compares equal to "", so both Nothing and
                    ' empty fields count as unset in these checks.
                    If Not detraccion.TransporteBienes Is Nothing Then 'ENTransporteBienes

                        If detraccion.TransporteBienes.Count > 0 Then

                            For Each tranporte As ENTransporteBienes In detraccion.TransporteBienes

                                If tranporte.NumeroMTC <> "" Then
                                    Return True
                                End If

                                If tranporte.ConfiguracionVehicular <> "" Then
                                    Return True
                                End If

                                If tranporte.PuntoOrigen <> "" Then
                                    Return True
                                End If

                                If tranporte.PuntoDestino <> "" Then
                                    Return True
                                End If

                                ' A positive reference value alone is enough; a zero or negative
                                ' value counts as unset.
                                If tranporte.ValorReferencial > 0 Then
                                    Return True
                                End If

                            Next
                        End If

                    End If

                Next
            End If
        End If
        ' Any supplier entry with any one of the four fields filled ends the function with True.
        If comprobante.Proveedor IsNot Nothing Then 'Proveedor
            If comprobante.Proveedor.Count > 0 Then
                For Each proveedor As ENProveedor In comprobante.Proveedor
                    If proveedor.NumeroExpediente <> "" Then
                        Return True
                    End If

                    If proveedor.CodigoUnidadEjecutora <> "" Then
                        Return True
                    End If

                    If proveedor.NumeroProcesoSeleccion <> "" Then
                        Return True
                    End If

                    If proveedor.NumeroContrato <> "" Then
                        Return True
                    End If
                Next
            End If
        End If

        ' Any commercialization entry with any one of its five fields filled ends the function
        ' with True.
        If comprobante.Comercializacion IsNot Nothing Then 'Comercializacion
            If comprobante.Comercializacion.Count > 0 Then
                For Each comer As ENComercializacion In comprobante.Comercializacion
                    If comer.CodigoConcesionMinera <> "" Then
                        Return True
                    End If

                    If comer.NroDeclaracionCompromiso <> "" Then
                        Return True
                    End If

                    If comer.NroRegistroEspecial <> "" Then
                        Return True
                    End If

                    If comer.NroResolucionAutoriza <> "" Then
                        Return True
                    End If

                    If comer.LeyMineral <> "" Then
                        Return True
                    End If
                Next
            End If
        End If

        ' Hospedaje is a single object rather than a list; any one filled field, date or positive
        ' day count is enough.
        If comprobante.Hospedaje IsNot Nothing Then 'ENHospedaje
            If comprobante.Hospedaje.PaisPasaporte <> "" Then
                Return True
            End If

            If comprobante.Hospedaje.PaisResidencia <> "" Then
                Return True
            End If

            ' A date that falls on Date.MinValue counts as unset. The same rule applies
            ' to the other dates of this group.
            If comprobante.Hospedaje.FechaIngresoPais.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            If comprobante.Hospedaje.FechaIngresoHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            If comprobante.Hospedaje.FechaSalidaHospedaje.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            ' Zero or negative stays counts as unset, in the same way as an unset date.
            If comprobante.Hospedaje.DiasPermanencia > 0 Then
                Return True
            End If

            If comprobante.Hospedaje.FechaConsumo.ToString("yyyy-MM-dd") <> "0001-01-01" Then
                Return True
            End If

            ' The tourist package fields are read only when the package object exists, which
            ' avoids a null reference on its properties.
            If Not comprobante.Hospedaje.PaqueteTuristico Is Nothing Then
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

        If comprobante.ComprobantePropiedadesAdicionales IsNot Nothing Then
            If comprobante.ComprobantePropiedadesAdicionales.Count > 0 Then
                For Each validaValor As ENComprobantePropiedadesAdicionales In comprobante.ComprobantePropiedadesAdicionales
                    ' Both Codigo and Valor must pass the check; a code without a value, or a
                    ' value without a code, does not count.
                    If p_ValidaNuloVacio_Cadena(validaValor.Codigo) And p_ValidaNuloVacio_Cadena(validaValor.Valor) = True Then
                        Return True
                    End If
                Next
            End If
        End If

        ' Any one filled arrival or departure address field, carrier field, licence, vehicle field
        ' or transport mode, or a positive gross weight, is enough to return True.
        If Not comprobante.InformacionGuia Is Nothing Then
            If Not comprobante.InformacionGuia.PuntoLlegada Is Nothing Then
                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Ubigeo) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Direccion) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Urbanizacion) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Provincia) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Departamento) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.Distrito) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoLlegada.CodigoPais) Then
                    Return True
                End If
            End If

            ' Uses the same seven-field test as the arrival point, so either point alone can make
            ' the result True.
            If Not comprobante.InformacionGuia.PuntoPartida Is Nothing Then 'ENPuntoPartida
                If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Ubigeo) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Direccion) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Urbanizacion) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Provincia) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Departamento) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.Distrito) _
                   Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.PuntoPartida.CodigoPais) Then
                    Return True
                End If
            End If

            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaRuc) _
               Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.TransportistaCodigo) _
               Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.Transportista) Then
                Return True
            End If

            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.NroLicencia) Then
                Return True
            End If

            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoPlaca) _
               Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoConstanciaInscripcion) _
               Or p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.VehiculoMarca) Then
                Return True
            End If

            If p_ValidaNuloVacio_Cadena(comprobante.InformacionGuia.ModalidadTransporte) Then
                Return True
            End If

            ' A gross weight of zero or less counts as unset.
            If comprobante.InformacionGuia.TotalPesoBruto > 0 Then
                Return True
            End If

        End If

        If comprobante.Vehiculo IsNot Nothing Then
            If comprobante.Vehiculo.Count > 0 Then
                For Each validaValor As ENVehiculo In comprobante.Vehiculo
                    ' The Nothing test comes before the helper call; a plate that is present but
                    ' rejected by p_ValidaNuloVacio_Cadena lets the loop continue.
                    If Not validaValor.Placa Is Nothing Then
                        If p_ValidaNuloVacio_Cadena(validaValor.Placa) = True Then
                            Return True
                        End If
                    End If

                Next
            End If
        End If



        ' Reached only when every group is Nothing, empty or carries no qualifying value.
        Return False
    End Function

    ''' <summary>
    ''' Writes the first UBLExtension, which holds evdaria:AdditionalInformation, then adds the
    ''' remaining extension blocks in a fixed order.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As System.Xml.XmlTextWriter, _
                                       ByVal comprobante As ENComprobante, _
                                       ByVal ruc As String)

        ' writer is passed ByRef but never reassigned, so every helper writes to the caller's
        ' writer instance.
        _strGrupo = "p_Genera_UBLExtensions"
        Try
            'Envio 01: comprobantes sin percepcion

            With writer

                ' Four elements are opened here, but only three are closed below.
                ' ext:UBLExtensions stays open so that the helpers called afterwards write inside
                ' it, and the final WriteEndElement closes it.
                .WriteStartElement("ext:UBLExtensions")
                .WriteStartElement("ext:UBLExtension")
                .WriteStartElement("ext:ExtensionContent")
                .WriteStartElement("evdaria:AdditionalInformation")


                ' Totals, additional amounts, detraction, lodging and additional properties appear
                ' inside AdditionalInformation in this order.
                p_Genera_DatosComprobante_MontosTotales(writer, comprobante)
                p_Genera_DatosComprobante_MontosAdicionales(writer, comprobante.Comprobante_MontosAdicionalesGeneral, comprobante)


                p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)

                p_Genera_DatosComprobante_Hospedaje(writer, comprobante)

                p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(writer, comprobante.ComprobantePropiedadesAdicionales, comprobante)

                ' Closes AdditionalInformation, ExtensionContent and the first UBLExtension, in
                ' that order.
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()


            End With
            ' Every call from here on appends to the still-open ext:UBLExtensions, and the call
            ' order becomes the order of those blocks in the file.
            p_Genera_EVDARIA(writer, comprobante)
            p_Genera_AdditionalInformationDocument(writer, comprobante)
            p_Genera_IntegracionExtension(writer, comprobante)

            p_Genera_GrillaComprobante(writer, comprobante)
            p_Genera_GrillaComercial(writer, comprobante) 'Nuevo

            p_Genera_ReceptorOpcionales(writer, comprobante)

            p_Genera_ComercioExterior(writer, comprobante)

            p_Genera_Vehiculo(writer, comprobante)
            p_Genera_Salud(writer, comprobante)
            p_Genera_TipoPlantilla(writer, comprobante)

            p_Genera_prepago_anticipo(writer, comprobante)
            p_Genera_Sucursal(writer, comprobante)
            p_Genera_AgenteCarga(writer, comprobante)
            p_Genera_Texto(writer, comprobante)
            p_Genera_GlosaDescuento(writer, comprobante)
            p_Genera_AliasCliente(writer, comprobante)
            p_Genera_TipoPago(writer, comprobante)
            p_Genera_PrecioVentaItem(writer, comprobante)
            p_Genera_redondeo(writer, comprobante)
            p_Genera_AutenticacionCorreo(writer, comprobante, ruc)

            p_Genera_Educacion(writer, comprobante)

            p_Genera_MontoLetrasAdicional(writer, comprobante)

            p_Genera_AdditionalInformationRequest(writer, comprobante)

            p_Genera_AdditionalInformationSupervisor(writer, comprobante)


            Dim certificado As String = ""
            ' Uses the same configuration query as GeneraArchivoXml, so the block from
            ' p_Genera_BloqueFirma is present exactly when that method will try certificate
            ' signing first.
            If ConfigLog.UtilizaFirmaNativa(ruc, certificado) Then
                p_Genera_BloqueFirma(writer, comprobante)
            End If

            ' Closes ext:UBLExtensions, which was left open above. Without this call, the next
            ' element written by the caller would be nested inside the extensions.
            writer.WriteEndElement()


        Catch ex As Exception
            ' _strGrupo holds whatever name was assigned last, which may belong to a helper called
            ' from here rather than to this method.
            Throw New Exception("|Grupo;" & _strGrupo & _
                                " Motivo;" & ex.Message)
        End Try

    End Sub
End Class

' Writes a UBL DebitNote XML file to disk and then signs it in place. GeneraArchivoXml opens a
' forward-only XmlTextWriter and writes the root element with its namespace declarations. It then
' calls the section writers in a fixed order, starting with p_Genera_UBLExtensions, so elements
' land in the file in exactly that call order. After the file is closed it is signed, either
' natively through FirmaXML or with SignatureBean from the JKS store. Each helper first sets the
' shared _strGrupo field and wraps any error with that group before rethrowing; GeneraArchivoXml
' catches the error, logs it and returns False.
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO
Imports log4net
Imports org.evdaria.comprobanteelectronico.model.xml
Imports Libreria.XML.Facturacion.ConfigLog
Imports Libreria.XML.Facturacion.ModCatalogoSUNAT

Partial Public Class GeneraNDXML

#Region "FUNCIONES DE GENERACIÓN DE ARCHIVO XML"

    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As XmlTextWriter, comprobanteDetalles As List(Of ENComprobanteDetalle))
        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"
        Try
            With writer
                For x As Integer = 0 To comprobanteDetalles.Count - 1
                    If comprobanteDetalles(x).ComprobanteComercioExteriorDetalle Is Nothing OrElse comprobanteDetalles(x).ComprobanteComercioExteriorDetalle.Count = 0 Then
                        Continue For
                    End If

                    Dim oENComercioExteriorDetalle As ENComercioExteriorDetalle = comprobanteDetalles(x).ComprobanteComercioExteriorDetalle.Item(0)

                    .WriteStartElement("cac:Detail")
                    p_WriteElementString(writer, (x + 1), "cbc:ID", "numero automatico", "C")
                    p_WriteElementString(writer, oENComercioExteriorDetalle.Paquetes, "cbc:Packages", "Paquetes", "C")
                    ' This parses as (PesoNetoUnidad = "") = False. VB string comparison treats
                    ' Nothing as "", so cac:NetWT is written only when a unit is present, and the
                    ' weight value goes out only together with its unit.
                    If oENComercioExteriorDetalle.PesoNetoUnidad = "" = False Then
                        .WriteStartElement("cac:NetWT")
                        p_WriteElementString(writer, oENComercioExteriorDetalle.PesoNetoUnidad, "cbc:UnitCode", "PesoNetoUnidad", "M")
                        p_WriteElementString(writer, oENComercioExteriorDetalle.PesoNeto, "cbc:Value", "PesoNeto", "M")
                        .WriteEndElement()
                    End If
                    ' Same test as for the net weight: cac:GrossWT appears only when the
                    ' gross-weight unit is non-empty.
                    If oENComercioExteriorDetalle.PesoBrutoUnidad = "" = False Then
                        .WriteStartElement("cac:GrossWT")
                        p_WriteElementString(writer, oENComercioExteriorDetalle.PesoBrutoUnidad, "cbc:UnitCode", "PesoBrutoUnidad", "M")
                        p_WriteElementString(writer, oENComercioExteriorDetalle.PesoBruto, "cbc:Value", "PesoBruto", "M")
                        .WriteEndElement()
                    End If
                    ' Closes this line's cac:Detail, balancing the WriteStartElement at the top of
                    ' the loop.
                    .WriteEndElement()
                Next
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PaymentExchangeRate per TipoCambio entry, keeping their list order, and
    ''' writes nothing when the list is Nothing.
    ''' </summary>
    Private Sub p_Genera_TipoCambio(ByRef writer As XmlTextWriter, comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoCambio"
        Try
            If comprobante.TipoCambio Is Nothing = False Then
                For x As Integer = 0 To comprobante.TipoCambio.Count - 1
                    With writer
                        .WriteStartElement("cac:PaymentExchangeRate")
                        p_WriteElementString(writer, comprobante.TipoCambio(x).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")
                        p_WriteElementString(writer, comprobante.TipoCambio(x).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")
                        ' A rate of zero or below leaves out cbc:CalculationRate but keeps both
                        ' currency codes. A positive rate is formatted with three decimals, so
                        ' 3.7456 becomes "3.746".
                        If comprobante.TipoCambio(x).TipoCambio > 0 Then
                            p_WriteElementString(writer, comprobante.TipoCambio(x).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")
                        End If
                        .WriteEndElement()
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the XML is fully written and signing finishes without throwing.
    ''' strMsgError is filled only when writing fails. A signing failure returns False and leaves
    ''' strMsgError unchanged.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String, ByVal oGeneral As General, ByVal strRutaLog As String, ByVal strCertificado As String, ByRef strMsgError As String) As Boolean
        Dim writer As XmlTextWriter = Nothing
        _strGrupo = "GeneraArchivoXml"

        Try
            ' The output folder is created on demand, so the writer can open a file in a folder
            ' that did not exist yet.
            If Directory.Exists(strRutaArchivo) = False Then
                MkDir(strRutaArchivo)
            End If
            ' Opening the writer creates the file, or overwrites a file of the same name at that
            ' path.
            writer = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)
            writer.Formatting = Formatting.Indented
            writer.WriteStartDocument()
            ' The root has no prefix and takes the DebitNote namespace as its default. The
            ' prefixed namespaces are declared here once so that the cac:, cbc:, ext: and sac:
            ' element names written by the helpers resolve.
            writer.WriteStartElement("DebitNote")
            writer.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:DebitNote-2")
            writer.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            writer.WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            writer.WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            writer.WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            writer.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            writer.WriteAttributeString("xsi:schemaLocation", "urn:oasis:names:specification:ubl:schema:xsd:DebitNote-2 ..\xsd\maindoc\UBLPE-DebitNote-1.0.xsd")

            'Generacion del UBLExtension
            p_Genera_UBLExtensions(writer, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc)

            'Generacion de los Datos del Comprobante
            p_Genera_DatosComprobante(writer, oGeneral.oENComprobante)

            'Generacion Motivo Emision
            p_Genera_MotivoEmision(writer, oGeneral.oENComprobante.ComprobanteMotivosDocumentos)

            'Generacion de Orden
            p_Genera_OrderReference(writer, oGeneral.oENComprobante)

            'Generacion de la Referencia del Comprobante que se modifica
            p_Genera_ReferenciaFactura(writer, oGeneral.oENComprobante.ComprobanteNotaCreditoDocRef)

            'Generacion de los Datos del Documento - GUIA REMISION
            p_Genera_DatosGuiaRemision(writer, oGeneral.oENComprobante.ComprobanteGuia)

            'Generacion de los Datos del Documento - Otros Documentos
            p_Genera_DatosOtrosDocumentos(writer, oGeneral.oENComprobante.ComprobanteOtrosDocumentos)

            'Generacion de la Nota - REFERENCIA DE ACTIVOS FIJOS
            p_Genera_NotaReferenciaActivos(writer, oGeneral.oENComprobante)

            'Generacion de los Datos de la Referencia a la firma
            p_Genera_DatosReferenciaFirma(writer, oGeneral.oENEmpresa)

            'Generacion de los Datos del Emisor 
            p_Genera_DatosEmisor(writer, oGeneral.oENEmpresa, oGeneral.oENComprobante)

            'Generacion de los Datos del Cliente
            p_Genera_DatosCliente(writer, oGeneral.oENComprobante)

            ' Global taxes are written after the customer and before totals and details. Since the
            ' writer is forward-only, moving any of these calls reorders the elements in the file.
            p_Genera_ImpuestoGlobales(writer, oGeneral.oENComprobante.ComprobanteImpuestos, oGeneral.oENComprobante)

            'Generacion de los Datos de los Totales
            p_Genera_Totales(writer, oGeneral.oENComprobante)

            'Generacion de los Datos de los Detalles
            p_Genera_Detalles(writer, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)

            ' Closes the DebitNote root. The file must be closed before signing, because both
            ' signers read the same path and write back to it.
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Flush()
            writer.Close()

            ' Created up front so that both the plain JKS branch and the fallback after a failed
            ' native signature can use it.
            Dim signatureBean As org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean = New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean

            Try
                Dim nombreCertificado As String = ""
                ' When native signing applies, nombreCertificado (as left after this call) is the
                ' certificate name passed to FirmaXML.
                If (ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, nombreCertificado)) Then
                    Dim path As String

                    path = strRutaArchivo & "\" & strNombreArchivo

                    ' If native signing throws, the error is logged and the file is signed from
                    ' the JKS store instead, so one signing failure does not by itself fail the
                    ' document.
                    Try
                        FirmaXML.Firmar(path, nombreCertificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        ' Input and output are the same path, so the signed document replaces the
                        ' unsigned one.
                        signatureBean.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    signatureBean.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If

                ' Reached only after the file is written and signed. Any exception from either
                ' signer, including the fallback, goes to the inner catch.
                Return True
            Catch ex As Exception
                log.Error(ex.Message, ex)
                ' A signing failure is only logged. The unsigned or partly processed file stays on
                ' disk and the caller gets False.
                Return False
            End Try

        Catch ex As Exception
            ' Reached when writing fails. The writer may still be open partway through the
            ' document, so it is closed to release the file, which leaves a truncated XML at the
            ' path.
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            If writer IsNot Nothing Then
                writer.Close()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the ext:UBLExtensions block, which is the first child of the root. The first
    ''' UBLExtension holds sac:AdditionalInformation when there are general additional amounts. The
    ''' remaining extension writers follow, and the signature block comes last when native signing
    ''' is configured for the RUC.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ByVal ruc As String)
        _strGrupo = "p_Genera_UBLExtensions"
        Try
            With writer
                .WriteStartElement("ext:UBLExtensions")

                ' Comprobante_MontosAdicionalesGeneral must not be Nothing. Only the
                ' AdditionalInformation extension depends on it having entries. The other extensions,
                ' and the signature block when native signing applies, are written anyway.
                If comprobante.Comprobante_MontosAdicionalesGeneral.Count > 0 Then
                    ' Wraps the AdditionalInformation content in ext:UBLExtension and
                    ' ext:ExtensionContent. The three start elements here must match the three end
                    ' elements after the additional-data calls.
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")

                    .WriteStartElement("sac:AdditionalInformation")

                    'Detraccion Actualizada 14112019
                    p_Genera_DatosComprobante_MontosAdicionales(writer, comprobante.Comprobante_MontosAdicionalesGeneral, comprobante)

                    'Detraccion Añadida 14112019
                    p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)

                    'Propiedades Adicionales Anadidas 14052021
                    p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(writer, comprobante.ComprobantePropiedadesAdicionales, comprobante)

                    ' Closes sac:AdditionalInformation.
                    .WriteEndElement()

                    ' These two calls close ext:ExtensionContent and then ext:UBLExtension, in the
                    ' reverse order of opening.
                    .WriteEndElement()
                    .WriteEndElement()

                End If

                'Generación de Tipo de Cambio
                p_Genera_EVDARIA(writer, comprobante)

                'Generación de Datos de integración
                p_Genera_IntegracionExtension(writer, comprobante)

                'Generación de Cargos
                p_Genera_Recargo(writer, comprobante)

                'Generación de los Códigos de Autorización por SUNAT de los RH y RECEI
                p_Genera_GrillaComprobante(writer, comprobante)

                'Comercial
                p_Genera_GrillaComercial(writer, comprobante)

                'Campos Opcionales Cliente
                p_Genera_ReceptorOpcionales(writer, comprobante)

                'Comercio Exterior
                p_Genera_ComercioExterior(writer, comprobante)

                'Vehículos
                p_Genera_Vehiculo(writer, comprobante)

                'Campos Salud
                p_Genera_Salud(writer, comprobante)

                'Código de plantilla
                p_Genera_TipoPlantilla(writer, comprobante)

                'Código de texto
                p_Genera_Texto(writer, comprobante)

                'Sucursal
                p_Genera_Sucursal(writer, comprobante)

                'CONSTRUCTORA
                p_Genera_FondoGarantia(writer, comprobante)

                p_Genera_AliasCliente(writer, comprobante)

                p_Genera_TipoPago(writer, comprobante)

                p_Genera_PrecioVentaItem(writer, comprobante)

                p_Genera_redondeo(writer, comprobante)

                p_Genera_Educacion(writer, comprobante)

                p_Genera_AutenticacionCorreo(writer, comprobante, ruc)

                p_Genera_MontoLetrasAdicional(writer, comprobante)

                Dim nombreCertificado As String = ""
                ' This is the same check GeneraArchivoXml makes before signing, so the block from
                ' p_Genera_BloqueFirma is added only for documents that take the native-signature
                ' path.
                If (ConfigLog.UtilizaFirmaNativa(ruc, nombreCertificado)) Then
                    p_Genera_BloqueFirma(writer, comprobante)
                End If

                ' Closes ext:UBLExtensions. It must run after every extension writer above, or
                ' their output would fall outside the block.
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' The nested helpers also set _strGrupo, so after one of them fails this prefix names
            ' the last group that was assigned, not necessarily p_Genera_UBLExtensions.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region

End Class

' Builds a UBL 2.1 CreditNote XML file on disk from the data held in a General object, then signs
' that same file. GeneraArchivoXml opens one XmlTextWriter, writes the root element and its
' namespace declarations, and passes the writer to a fixed sequence of p_Genera_* helpers, each
' appending its own section. Element order in the output follows call order. After the file is
' closed it is signed, either natively through FirmaXML or through SignatureBean with a JKS
' repository. Helpers record their name in the shared field _strGrupo and rethrow failures as
' exceptions carrying it, and the top-level method turns these into strMsgError and a False
' result.
Imports System.Xml

''' <summary>
''' GeneraNCXML_2_1
''' Generacion del archivo xml para nota de credito, version 2.1
''' </summary>
''' <remarks>
''' Fecha:10/04/2015
''' </remarks>
Partial Public Class GeneraNCXML_2_1

    ''' <summary>
    ''' Genera archivo xml con documento electronico, para luego firmarlo
    ''' </summary>
    ''' <param name="strRutaArchivo">
    ''' strRutaArchivo = Ruta del archivo xml
    ''' </param>
    ''' <param name="strNombreArchivo">
    ''' strNombreArchivo = Nombres del archivo xml
    ''' </param>
    ''' <param name="strCertificado">
    ''' Certificado digital de la empresa a emitir factura
    ''' </param>
    ''' <param name="strMsgError">
    ''' Mensaje de respuesta
    ''' </param>
    ''' <returns>boolean</returns>
    ''' <remarks>
    ''' Fecha:10/04/2015
    ''' </remarks>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String,
                                    ByVal oGeneral As General,
                                    ByVal strRutaLog As String,
                                    ByVal strCertificado As String,
                                    ByRef strMsgError As String) As Boolean
        ' Declared outside the Try so the outer Catch can close the writer, and release the file,
        ' when a helper throws partway through the document.
        Dim oXmlTW As XmlTextWriter = Nothing
        ' _strGrupo is shared by every method here, and each one overwrites it on entry, so at any
        ' Catch it names the method entered last, which may be a nested helper rather than the
        ' method doing the catching.
        _strGrupo = "GeneraArchivoXml"
        Try
            ' existe directorio temporal para no firmados
            If Not System.IO.Directory.Exists(strRutaArchivo) Then
                ' The folder is only created when missing, so repeated runs reuse the same
                ' temporary folder for unsigned files.
                MkDir(strRutaArchivo)
            End If

            ' The path is joined with a literal backslash, and the XmlTextWriter file constructor
            ' truncates any existing file of that name, so a previous output with the same name is
            ' overwritten.
            oXmlTW = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)
            ' The indentation whitespace is part of the file that is signed afterwards, so it is
            ' covered by the signature.
            oXmlTW.Formatting = Formatting.Indented

            oXmlTW.WriteStartDocument()

            ' cabecera xml
            oXmlTW.WriteStartElement("CreditNote")
            ' Element names below carry literal prefixes such as ext:, cac:, cbc:, sac: and
            ' evdaria:. Each prefix must be declared here on the root element.
            oXmlTW.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2")
            oXmlTW.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            oXmlTW.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            oXmlTW.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            oXmlTW.WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            oXmlTW.WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            oXmlTW.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            oXmlTW.WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            oXmlTW.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            oXmlTW.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")

            ' EST-103 agregar prefijo xmlns:evdaria a elementos adicionales.
            oXmlTW.WriteAttributeString("xsi:schemaLocation", "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2 ..\xsd\maindoc\UBLPE-CreditNote-1.0.xsd")



            ' Attributes can only be written before the first child element, so every namespace
            ' declaration, including this one, must come before p_Genera_UBLExtensions opens
            ' ext:UBLExtensions.
            oXmlTW.WriteAttributeString("xmlns:evdaria", "http://tempuri.org/")

            ' extensiones
            p_Genera_UBLExtensions(oXmlTW, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc)

            ' datos comprobante
            p_Genera_DatosComprobante(oXmlTW, oGeneral.oENComprobante)

            ' From here each call appends its section directly after the previous one, so
            ' reordering these calls reorders the elements that the schema named in schemaLocation
            ' validates.
            p_Genera_MotivoEmision(oXmlTW, oGeneral.oENComprobante.ComprobanteMotivosDocumentos)

            ' EST-103 omitir emitir referencias cuando no se tiene información
            p_Genera_OrderReference(oXmlTW, oGeneral.oENComprobante)

            p_Genera_ReferenciaFactura(oXmlTW, oGeneral.oENComprobante.ComprobanteNotaCreditoDocRef)

            p_Genera_DatosGuiaRemision(oXmlTW, oGeneral.oENComprobante.ComprobanteGuia)


            p_Genera_NotaReferenciaActivos(oXmlTW, oGeneral.oENComprobante)


            p_Genera_DatosDocumentoAdicionalReferencia(oXmlTW, oGeneral.oENComprobante.ComprobanteOtrosDocumentos, oGeneral.oENComprobante)

            p_Genera_DatosReferenciaFirma(oXmlTW, oGeneral.oENEmpresa)
            ' datos del emisor
            p_Genera_DatosEmisor(oXmlTW, oGeneral.oENEmpresa, oGeneral.oENComprobante)

            ' datos del cliente
            p_Genera_DatosCliente(oXmlTW, oGeneral.oENComprobante)

            ' impuestos
            p_Genera_ImpuestoGlobales(oXmlTW, oGeneral.oENComprobante.ComprobanteImpuestos, oGeneral.oENComprobante)
            p_Genera_Totales(oXmlTW, oGeneral.oENComprobante)
            p_Genera_Detalles(oXmlTW, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)

            ' WriteEndElement closes the CreditNote root, and WriteEndDocument closes anything
            ' still left open.
            oXmlTW.WriteEndElement()
            oXmlTW.WriteEndDocument()
            ' Flush and Close must finish before signing, because both signing routes open the
            ' file by its path and would otherwise see an incomplete document.
            oXmlTW.Flush()
            oXmlTW.Close()

            Dim signatureBean As New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean

            Try
                Dim nombreCertificado As String = ""

                ' The company RUC decides the signing route, and the certificate name for native
                ' signing comes back through nombreCertificado.
                If ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, nombreCertificado) Then
                    Dim rutaArchivo As String = strRutaArchivo & "\" & strNombreArchivo

                    Try
                        ' If native signing throws, the failure is only logged and the JKS route
                        ' below is tried instead, so the method can still return True.
                        FirmaXML.Firmar(rutaArchivo, nombreCertificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        ' The same path is passed as both arguments, so the JKS route writes its
                        ' result back over the unsigned file.
                        signatureBean.executeDllLog(
                            strRutaArchivo & "\" & strNombreArchivo,
                            strRutaArchivo & "\" & strNombreArchivo,
                            ModGeneral.ParamConfRutaRepositorio,
                            oGeneral.UsuarioCertificado,
                            oGeneral.ContrasenaCertificado,
                            oGeneral.ContrasenaRepositorio
                        )
                    End Try
                Else
                    signatureBean.executeDllLog(
                        strRutaArchivo & "\" & strNombreArchivo,
                        strRutaArchivo & "\" & strNombreArchivo,
                        ModGeneral.ParamConfRutaRepositorio,
                        oGeneral.UsuarioCertificado,
                        oGeneral.ContrasenaCertificado,
                        oGeneral.ContrasenaRepositorio)
                    ' This message is logged only when the JKS call returns without throwing.
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If

                ' True is returned only after the signing step completes. Any signing failure,
                ' including one in the JKS fallback, is caught just below.
                Return True
            Catch ex As Exception
                ' The signing code never updates _strGrupo, so the group in this message is the
                ' name left by the last generation helper.
                strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
                log.Error(ex.Message, ex)
                Return False
            End Try

        Catch ex As Exception
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' The writer is Nothing when the failure happens before it is constructed, for example
            ' when creating the folder fails.
            If oXmlTW IsNot Nothing Then
                oXmlTW.Close()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Genera elementos UBLExtensions - Extension xml
    ''' </summary>
    ''' <param name="writer">writer </param>
    ''' <param name="comprobante">comprobante</param>
    ''' <remarks>
    ''' Fecha:10/04/2015
    ''' </remarks>
    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter,
                                       ByVal comprobante As ENComprobante,
                                       ByVal ruc As String)
        _strGrupo = "p_Genera_UBLExtensions"
        Try
            With writer
                ' apertura extension
                .WriteStartElement("ext:UBLExtensions")
                ' When fnCrearUblExtension returns False, no evdaria:AdditionalInformation block
                ' is written, and only the extension helpers below are written inside
                ' ext:UBLExtensions.
                If fnCrearUblExtension(comprobante) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteStartElement("evdaria:AdditionalInformation")
                    ' montos adicionales:
                    p_Genera_DatosComprobante_MontosAdicionales(writer, comprobante.Comprobante_MontosAdicionalesGeneral, comprobante)
                    p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)
                    ' These three calls close AdditionalInformation, ExtensionContent and
                    ' UBLExtension, in reverse order of opening.
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                ' These helpers run regardless of the fnCrearUblExtension result, and everything
                ' they write stays inside ext:UBLExtensions until the final WriteEndElement.
                p_Genera_EVDARIA(writer, comprobante)
                ' notas
                p_Genera_Notas(writer, comprobante)
                'Integracion
                p_Genera_IntegracionExtension(writer, comprobante)
                'Recargo
                p_Genera_Recargo(writer, comprobante)
                ' grilla
                p_Genera_GrillaComprobante(writer, comprobante)
                'grilla comercial
                p_Genera_GrillaComercial(writer, comprobante)
                ' receptor opcional
                p_Genera_ReceptorOpcionales(writer, comprobante)
                ' comercio exterior
                p_Genera_ComercioExterior(writer, comprobante)
                'vehiculo
                p_Genera_Vehiculo(writer, comprobante)
                'salud
                p_Genera_Salud(writer, comprobante)
                'Estampa "Plantilla"
                p_Genera_TipoPlantilla(writer, comprobante)
                'Estampa "TEXTO"
                p_Genera_Texto(writer, comprobante)
                'Estampa "Sucursal"
                p_Genera_Sucursal(writer, comprobante)
                'Estampa "Codigo Fondo Garantia"
                p_Genera_FondoGarantia(writer, comprobante)
                'Estampa "Alias Cliente"
                p_Genera_AliasCliente(writer, comprobante)
                'Estampa "Tipo Pago"
                p_Genera_TipoPago(writer, comprobante)
                'Estampa "Precio de Venta Item"
                p_Genera_PrecioVentaItem(writer, comprobante)
                'Estampa "Importe Reduncido" -- REDONDEO
                p_Genera_redondeo(writer, comprobante)
                'Estampa para Educacion
                p_Genera_Educacion(writer, comprobante)
                'Estampa para Autenticacion de correo 

                p_Genera_AutenticacionCorreo(writer, comprobante, ruc)

                'Estampa Monto letras adicionales
                p_Genera_MontoLetrasAdicional(writer, comprobante)

                Dim strRuc As String = ruc
                Dim nombreCertificado As String = ""

                ' This is the same RUC test that GeneraArchivoXml uses to choose native signing,
                ' so the signature block is written exactly when native signing will be attempted.
                If ConfigLog.UtilizaFirmaNativa(strRuc, nombreCertificado) Then
                    'estampa de firma nativa 
                    p_Genera_BloqueFirma(writer, comprobante)
                End If

                ' final extension
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Because nested helpers overwrite _strGrupo, the group named here can be the last
            ' helper entered rather than p_Genera_UBLExtensions. Messages from nested failures end
            ' up prefixed by one "|Grupo;… Motivo;" segment per wrapping level.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub




    ''' <summary>
    '''p_Genera_DatosComercioExteriorDetalle
    ''' Genera el detalle del comercio exterior.
    ''' </summary>
    ''' <param name="writer">
    ''' flujo xmlTextWriter
    ''' </param>
    ''' <param name="comprobanteDetalles">
    ''' Visita de comprobante 
    ''' </param>
    ''' <remarks>
    ''' Fecha:16/09/2015
    ''' </remarks>
    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle))
        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"

        Try
            Dim oProcesaFactura As New ProcesaFactura
            With writer

                ' Detail lines without foreign-trade data are skipped, but the ID uses j + 1, so
                ' numbering follows position in the full list. If only the first and third lines
                ' have data, they get IDs 1 and 3.
                For j As Integer = 0 To comprobanteDetalles.Count - 1
                    If comprobanteDetalles(j).ComprobanteComercioExteriorDetalle Is Nothing Then
                        Continue For
                    End If
                    If comprobanteDetalles(j).ComprobanteComercioExteriorDetalle.Count = 0 Then
                        Continue For
                    End If
                    ' Only the first entry of each line's foreign-trade list is written, and any
                    ' further entries are ignored.
                    Dim CEI As ENComercioExteriorDetalle = comprobanteDetalles(j).ComprobanteComercioExteriorDetalle(0)

                    .WriteStartElement("evdaria:Detail")
                    p_WriteElementString(writer, CStr(j + 1), "evdaria:ID", "numero automatico", "C")
                    ' Packages is written for every detail that is kept, using the same decimal
                    ' transformation as the weights.
                    p_WriteElementString(writer, oProcesaFactura.f_transformar_decimales(CEI.Paquetes), "evdaria:Packages", "Paquetes", "C")

                    ' In Visual Basic, Nothing compares equal to "", so the NetWT group is omitted
                    ' when the unit is either Nothing or empty.
                    If (CEI.PesoNetoUnidad <> "") Then
                        Dim strVal As String
                        .WriteStartElement("evdaria:NetWT")
                        p_WriteElementString(writer, CEI.PesoNetoUnidad, "evdaria:UnitCode", "PesoNetoUnidad", "M")
                        strVal = oProcesaFactura.f_transformar_decimales(CEI.PesoNeto)
                        p_WriteElementString(writer, strVal, "evdaria:Value", "PesoNeto", "M")
                        .WriteEndElement()
                    End If

                    ' GrossWT follows the same rule as NetWT: it is written only when a unit is
                    ' present, with the unit code followed by the transformed weight.
                    If (CEI.PesoBrutoUnidad <> "") Then
                        Dim strVal As String
                        .WriteStartElement("evdaria:GrossWT")
                        p_WriteElementString(writer, CEI.PesoBrutoUnidad, "evdaria:UnitCode", "PesoBrutoUnidad", "M")

                        strVal = oProcesaFactura.f_transformar_decimales(CEI.PesoBruto)
                        p_WriteElementString(writer, strVal, "evdaria:Value", "PesoBruto", "M")

                        .WriteEndElement()
                    End If

                    ' This closes the evdaria:Detail opened for the current line.
                    .WriteEndElement()
                Next
            End With
        Catch ex As Exception
            ' This wrapper uses a "|Proc;" prefix, unlike the "|Grupo;" prefix used elsewhere
            ' here.
            Throw New Exception("|Proc;" + _strGrupo + " Motivo;" + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Genera Informacion del tipo de cambio
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="comprobante"></param>
    ''' <remarks></remarks>
    Private Sub p_Genera_TipoCambio(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_TipoCambio"
        Try
            ' A Nothing list writes nothing. Otherwise each entry produces one
            ' cac:PaymentExchangeRate, always with source and target currency codes.
            If comprobante.TipoCambio IsNot Nothing Then
                For j As Integer = 0 To comprobante.TipoCambio.Count - 1
                    With writer
                        .WriteStartElement("cac:PaymentExchangeRate")
                        p_WriteElementString(writer, comprobante.TipoCambio(j).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")
                        p_WriteElementString(writer, comprobante.TipoCambio(j).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")
                        ' A rate of zero or less omits cbc:CalculationRate. Otherwise it is
                        ' rounded to three decimals with the current culture's separator, so
                        ' 3.7456 becomes "3.746".
                        If comprobante.TipoCambio(j).TipoCambio > 0 Then
                            p_WriteElementString(writer, comprobante.TipoCambio(j).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")
                        End If
                        .WriteEndElement()
                    End With
                Next
            End If
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

' Writes a credit note as a UBL CreditNote XML file on disk with an XmlTextWriter, then signs that
' file in place. GeneraArchivoXml opens the writer, writes the root element and its namespace
' declarations, and calls the section writers in a fixed order; that order becomes the element
' order in the output, starting with the extensions block from p_Genera_UBLExtensions. Each
' section writer shown stores its own name in the shared _strGrupo field before it works and
' rethrows failures with that name, so the message caught at the top names the last section that
' assigned it. ConfigLog.UtilizaFirmaNativa, called with the company RUC, decides whether a
' signature block is written into the extensions and which signing route is tried first.
Imports Libreria.XML.Facturacion.ImportaXSD
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Security
Imports System.Text
Imports ProyPruebaFirma_v1.Firma
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports log4net
Imports Libreria.XML.Facturacion.LnConsultaCorrelativo

Partial Public Class GeneraNCXML


    ''' <summary>
    ''' Builds ext:UBLExtensions, the first child of CreditNote. Each helper after the optional
    ''' AdditionalInformation block writes into the same open element, so the order of these calls
    ''' fixes the order of their output. The ruc is used only for the mail-authentication helper and
    ''' for the native-signature check.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante, ruc As String)
        _strGrupo = "p_Genera_UBLExtensions"
        Try
            With writer

                .WriteStartElement("ext:UBLExtensions")

                ' The AdditionalInformation extension is written only when there is at least one
                ' general additional amount. The other extensions and the signature block are
                ' written in every case.
                If comprobante.Comprobante_MontosAdicionalesGeneral.Count > 0 Then
                    .WriteStartElement("ext:UBLExtension")

                    .WriteStartElement("ext:ExtensionContent")

                    .WriteStartElement("sac:AdditionalInformation")
                    p_Genera_DatosComprobante_MontosAdicionales(writer, comprobante.Comprobante_MontosAdicionalesGeneral, comprobante)
                    p_Genera_DatosComprobante_Detraccion(writer, comprobante.Detraccion, comprobante)
                    p_Genera_DatosComprobante_PropiedadesAdicionales_SUNAT(writer, comprobante.ComprobantePropiedadesAdicionales, comprobante)
                    .WriteEndElement()

                    .WriteEndElement()

                    .WriteEndElement()

                End If

                p_Genera_EVDARIA(writer, comprobante)
                p_Genera_IntegracionExtension(writer, comprobante)
                p_Genera_Recargo(writer, comprobante)
                p_Genera_GrillaComprobante(writer, comprobante)
                p_Genera_GrillaComercial(writer, comprobante)
                p_Genera_ReceptorOpcionales(writer, comprobante)
                p_Genera_ComercioExterior(writer, comprobante)
                p_Genera_Vehiculo(writer, comprobante)
                p_Genera_Salud(writer, comprobante)
                p_Genera_TipoPlantilla(writer, comprobante)
                p_Genera_Texto(writer, comprobante)
                p_Genera_Sucursal(writer, comprobante)
                p_Genera_FondoGarantia(writer, comprobante)
                p_Genera_AliasCliente(writer, comprobante)
                p_Genera_TipoPago(writer, comprobante)
                p_Genera_PrecioVentaItem(writer, comprobante)
                p_Genera_redondeo(writer, comprobante)
                p_Genera_Educacion(writer, comprobante)
                p_Genera_AutenticacionCorreo(writer, comprobante, ruc)
                p_Genera_MontoLetrasAdicional(writer, comprobante)


                ' The same UtilizaFirmaNativa check runs again in GeneraArchivoXml before signing,
                ' so the block written here agrees with the signing route chosen there.
                ' nombreCertificado is filled ByRef and is not read in this method.
                Dim blnUtilizaFirmaNativa As Boolean
                Dim nombreCertificado As String = ""
                blnUtilizaFirmaNativa = ConfigLog.UtilizaFirmaNativa(ruc, nombreCertificado)

                If blnUtilizaFirmaNativa Then
                    p_Genera_BloqueFirma(writer, comprobante)
                End If

                ' Closes UBLExtensions. Each start element opened above is closed inside its own
                ' branch, so this call balances only the opening call.
                .WriteEndElement() 'UBLExtensions

            End With
        Catch ex As Exception
            ' Only the original message is kept, with this format: "|Grupo;name Motivo;message".
            ' If a called helper also assigns _strGrupo, the name reported is that helper's name,
            ' not this method's.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

   
    ''' <summary>
    ''' Writes one cac:Detail for each line item that carries foreign-trade data and uses only the
    ''' first entry of that item's list. The ID is the item's position in the full list, not a
    ''' running count. For example, if only items 0 and 2 have data, the IDs written are 1 and 3.
    ''' </summary>
    Private Sub p_Genera_DatosComercioExteriorDetalle(ByRef writer As XmlTextWriter, ByVal comprobanteDetalles As List(Of ENComprobanteDetalle))
        Dim comercioExteriorDetalle As ENComercioExteriorDetalle

        _strGrupo = "p_Genera_DatosComercioExteriorDetalle"
        Try

            With writer

                For i As Integer = 0 To comprobanteDetalles.Count - 1


                    ' Items with a Nothing or empty foreign-trade list are skipped without writing
                    ' anything.
                    If comprobanteDetalles(i).ComprobanteComercioExteriorDetalle Is Nothing OrElse comprobanteDetalles(i).ComprobanteComercioExteriorDetalle.Count = 0 Then
                        Continue For
                    End If

                    comercioExteriorDetalle = comprobanteDetalles(i).ComprobanteComercioExteriorDetalle(0)

                    .WriteStartElement("cac:Detail")
                    p_WriteElementString(writer, CStr(i + 1), "cbc:ID", "numero automatico", "C")
                    p_WriteElementString(writer, comercioExteriorDetalle.Paquetes, "cbc:Packages", "Paquetes", "C")

                    'Peso 
                    If comercioExteriorDetalle.PesoNetoUnidad <> "" Then
                        .WriteStartElement("cac:NetWT")

                        p_WriteElementString(writer, comercioExteriorDetalle.PesoNetoUnidad, "cbc:UnitCode", "PesoNetoUnidad", "M")
                        p_WriteElementString(writer, comercioExteriorDetalle.PesoNeto, "cbc:Value", "PesoNeto", "M")

                        .WriteEndElement() 'cac:NetWT
                    End If


                    ' The same rule applies to gross weight. Net and gross weight are independent,
                    ' so either one, both or neither may appear.
                    If comercioExteriorDetalle.PesoBrutoUnidad <> "" Then
                        .WriteStartElement("cac:GrossWT")
                        p_WriteElementString(writer, comercioExteriorDetalle.PesoBrutoUnidad, "cbc:UnitCode", "PesoBrutoUnidad", "M")
                        p_WriteElementString(writer, comercioExteriorDetalle.PesoBruto, "cbc:Value", "PesoBruto", "M")

                        .WriteEndElement() 'cac:GrossWT
                    End If

                    .WriteEndElement() 'Detail

                Next
            End With

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one cac:PaymentExchangeRate for each exchange-rate entry. A Nothing list writes
    ''' nothing. The currency codes are always written. The rate is included only when it is above
    ''' zero and is formatted to three decimals, so 3.7456 becomes "3.746".
    ''' </summary>
    Private Sub p_Genera_TipoCambio(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)

        _strGrupo = "p_Genera_TipoCambio"
        Try

            If comprobante.TipoCambio IsNot Nothing Then
                For i As Integer = 0 To comprobante.TipoCambio.Count - 1

                    With writer

                        .WriteStartElement("cac:PaymentExchangeRate")

                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaOrigen, "cbc:SourceCurrencyCode", "MonedaOrigen", "C")
                        p_WriteElementString(writer, comprobante.TipoCambio(i).MonedaDestino, "cbc:TargetCurrencyCode", "MonedaDestino", "C")

                        If comprobante.TipoCambio(i).TipoCambio > 0 Then
                            p_WriteElementString(writer, comprobante.TipoCambio(i).TipoCambio.ToString("0.000"), "cbc:CalculationRate", "TipoCambio", "C")
                        End If


                        .WriteEndElement() 'PaymentExchangeRate

                    End With
                Next
            End If


        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

   
   
    ''' <summary>
    ''' Writes the credit note file and then signs it. It returns True only when both steps
    ''' complete. Otherwise it returns False with strMsgError set to "Grupo:name| Mensaje:message".
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String _
                                     , ByVal strNombreArchivo As String _
                                     , ByVal oGeneral As General _
                                     , ByVal strRutaLog As String _
                                     , ByVal strCertificado As String _
                                     , ByRef strMsgError As String) As Boolean


        Dim writer As XmlTextWriter = Nothing
        _strGrupo = "GeneraArchivoXml"

        Try


            ' Creates the output folder when it is missing, because the XmlTextWriter below fails
            ' if the folder does not exist.
            If Not Directory.Exists(strRutaArchivo) Then
                MkDir(strRutaArchivo)
            End If

            ' The path is joined with a backslash. Opening the writer by file name creates the
            ' file or overwrites an existing one with the same name.
            writer = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)

            writer.Formatting = Formatting.Indented


            With writer
                .WriteStartDocument()
                ' Namespace declarations are written as plain attributes, so the prefixed names
                ' used by the section writers, such as "ext:" and "cac:", are written literally
                ' and depend on these declarations.
                .WriteStartElement("CreditNote")

                .WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2")
                .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                .WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
                .WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
                .WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
                .WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
                .WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
                .WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
                .WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
                .WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")


                .WriteAttributeString("xsi:schemaLocation", "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2 ..\xsd\maindoc\UBLPE-CreditNote-1.0.xsd")


                ' Section order here is the element order of the output document. Reordering these
                ' calls changes the order of elements in the CreditNote.
                p_Genera_UBLExtensions(writer, oGeneral.oENComprobante, oGeneral.oENEmpresa.Ruc)

                p_Genera_DatosComprobante(writer, oGeneral.oENComprobante)

                p_Genera_MotivoEmision(writer, oGeneral.oENComprobante.ComprobanteMotivosDocumentos)

                p_Genera_OrderReference(writer, oGeneral.oENComprobante)

                p_Genera_ReferenciaFactura(writer, oGeneral.oENComprobante.ComprobanteNotaCreditoDocRef)

                p_Genera_DatosGuiaRemision(writer, oGeneral.oENComprobante.ComprobanteGuia)

                p_Genera_DatosOtrosDocumentos(writer, oGeneral.oENComprobante.ComprobanteOtrosDocumentos)

                p_Genera_NotaReferenciaActivos(writer, oGeneral.oENComprobante)

                p_Genera_DatosReferenciaFirma(writer, oGeneral.oENEmpresa)

                p_Genera_DatosEmisor(writer, oGeneral.oENEmpresa, oGeneral.oENComprobante)

                p_Genera_DatosCliente(writer, oGeneral.oENComprobante)

                p_Genera_ImpuestoGlobales(writer, oGeneral.oENComprobante.ComprobanteImpuestos, oGeneral.oENComprobante)

                p_Genera_Totales(writer, oGeneral.oENComprobante)

                p_Genera_Detalles(writer, oGeneral.oENComprobante.ComprobanteDetalle, oGeneral.oENComprobante)

                ' The writer is flushed and closed before signing, so the file is complete and no
                ' longer held open when a signer reads it.
                .WriteEndElement() 'CreditNote
                .WriteEndDocument()
                .Flush()
                .Close()
            End With



            ' Created before the route is chosen because both the JKS route and the fallback after
            ' a failed native signature use it.
            Dim signatureBean As New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean()

            ' A signing failure is logged, sets strMsgError, removes the unsigned file and
            ' returns False.
            Try

                '--------------------------Genera Firma---------------------------------

                Dim blnUtilizaFirmaNativa As Boolean
                Dim strAliasCertificado As String = ""

                ' strAliasCertificado is filled ByRef by this call and is then passed to the
                ' native signer.
                blnUtilizaFirmaNativa = ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, strAliasCertificado)


                If blnUtilizaFirmaNativa Then
                    'Implementación para firmar utilizando el certificado desde la maquina local

                    Dim strArchivoFirmado As String = strRutaArchivo & "\" & strNombreArchivo

                    Try
                        ' If native signing throws, the error is logged and the JKS signer runs on
                        ' the same file. If that also throws, the outer handler below deletes the
                        ' file and returns False.
                        FirmaXML.Firmar(strArchivoFirmado, strAliasCertificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        ' The input and output paths are the same, so the signed document replaces
                        ' the unsigned file.
                        signatureBean.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try


                Else
                    'Implementación para firmar utilizando el certificado desde el almacen.jks

                    signatureBean.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If

                ' Reached only after one signer has returned without throwing.
                Return True


            Catch ex As Exception
                log.Error(ex.Message, ex)
                strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
                If File.Exists(strRutaArchivo & "\" & strNombreArchivo) Then
                    File.Delete(strRutaArchivo & "\" & strNombreArchivo)
                End If
                Return False
            End Try


        Catch ex As Exception
            ' Handles failures while the folder is prepared or the XML is written. The writer is
            ' closed to release the file. Unlike a signing failure, the partly written file is not
            ' deleted here.
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            If writer IsNot Nothing Then
                writer.Close()
            End If
            Return False
        End Try

    End Function


End Class

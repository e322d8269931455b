' Builds a UBL voided-documents XML file for a batch of numbered but not issued documents, then
' signs that file in place. GeneraArchivoXml opens one XmlTextWriter and hands it to the private
' p_Genera_* writers in a fixed order, each appending its block inside the root element. Those
' writers share the _strGrupo field, setting it to their own name so that an error message names
' the failing step. Once the root is closed, the file is signed through FirmaXML or through
' SignatureBean with a JKS repository, as ConfigLog.UtilizaFirmaNativa decides for the company
' RUC.
Imports System.Xml
Imports System.Text
Imports org.evdaria.comprobanteelectronico.model.xml.ctr

Public Class GeneraNumeradasNoEmitidasXML
    Private log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GeneraNumeradasNoEmitidasXML))
    ''' <summary>
    ''' Name of the step now running; each method overwrites it on entry and the catch blocks read
    ''' it to build the error text.
    ''' </summary>
    Dim _strGrupo As String = ""
    ''' <summary>
    ''' Returns True only when writing and signing both end without an exception; strMsgError is set
    ''' only by the outer catch.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String, ByVal oGeneral As General, ByVal strRutaLog As String, ByVal strCertificado As String, ByRef strMsgError As String) As Boolean

        Dim writer As XmlTextWriter = Nothing
        _strGrupo = "GeneraArchivoXml"
        Try
            If Not IO.Directory.Exists(strRutaArchivo) Then
                MkDir(strRutaArchivo)
            End If


            ' The path is joined with a backslash, so strRutaArchivo should not already end in
            ' one.
            writer = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, Encoding.UTF8)
            With writer
                .Formatting = Formatting.Indented



                'EMPIEZA EL DOCUMENTO
                .WriteStartDocument()

                ' Namespace declarations are written as plain attributes, and child names such as
                ' "cbc:ID" are written as literal text with their prefixes.
                .WriteStartElement("VoidedDocuments")
                .WriteAttributeString("xmlns", "urn:sunat:names:specification:ubl:peru:schema:xsd:VoidedDocuments-1")
                .WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
                .WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
                .WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
                .WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
                .WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
                .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")

                ' The call order fixes the element order in the file: extensions, document data,
                ' signature reference, issuer, then the detail lines.
                p_Genera_UBLExtensions(writer, oGeneral.oENEmpresa.Ruc)
                p_Genera_DatosComprobante(writer, oGeneral.oENNumeradosNoEmitidosCab)
                p_Genera_DatosReferenciaFirma(writer, oGeneral.oENEmpresa)
                p_Genera_DatosEmisor(writer, oGeneral.oENEmpresa)
                p_Genera_DatosDetalle(writer, oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos)

                ' The root must be closed and the writer flushed and closed before signing,
                ' because both signers work on the file on disk, not on the writer.
                .WriteEndElement()
                .WriteEndDocument()
                .Flush()
                .Close()
            End With
            Dim objFirma As New SignatureBean

            Try
                Dim usarFirmaNativa As Boolean
                Dim certAlias As String = ""
                Dim rucEmpresa As String = oGeneral.oENEmpresa.Ruc

                ' Same check as in p_Genera_UBLExtensions with the same RUC, so the extension
                ' block written earlier matches the signing path chosen here.
                usarFirmaNativa = ConfigLog.UtilizaFirmaNativa(rucEmpresa, certAlias)

                If usarFirmaNativa Then
                    ' Validar si utiliza la firma nativa o la JKS
                    Dim archivoXML As String
                    archivoXML = strRutaArchivo & "\" & strNombreArchivo

                    Try
                        ' Signs the file at its own path with the certificate alias from the
                        ' configuration.
                        FirmaXML.Firmar(archivoXML, certAlias)

                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        ' A native signing failure is logged and not returned; the JKS signer then
                        ' runs with the same file as input and output.
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        'usa la firma clasica con jks
                        objFirma.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado,
                                               oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    'usa la firma clasica con jks
                    objFirma.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ParamConfRutaRepositorio, oGeneral.UsuarioCertificado,
                                               oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If

                Return True

            Catch ex As Exception
                ' Signing errors end here: they are logged and False is returned, while
                ' strMsgError is left unchanged.
                log.Error(ex.Message, ex)
                Return False
            End Try

        Catch ex As Exception
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' The writer is still open if writing failed midway; closing it first releases the
            ' file so the delete below can run.
            If writer IsNot Nothing Then
                writer.Close()
            End If

            ' Removes the partial file so a failed run leaves no unsigned output behind.
            If IO.File.Exists(strRutaArchivo & "\" & strNombreArchivo) Then
                IO.File.Delete(strRutaArchivo & "\" & strNombreArchivo)
            End If
            Return False
        End Try
    End Function

    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter,
                                       ByVal ruc As String)

        ' When native signing applies, writes an empty ext:UBLExtension with an empty
        ' ext:ExtensionContent; otherwise ext:UBLExtensions is written with no children.
        _strGrupo = "p_Genera_UBLExtensions"
        Try
            With writer
                .WriteStartElement("ext:UBLExtensions")
                Dim usarFirmaNativa As Boolean
                Dim certAlias As String = ""
                Dim rucEmpresa As String = ruc

                usarFirmaNativa = ConfigLog.UtilizaFirmaNativa(rucEmpresa, certAlias)

                If usarFirmaNativa Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                .WriteEndElement()
            End With
        Catch ex As Exception
            ' Errors are rethrown as "|Grupo;<step> Motivo;<message>", and the outer catch in
            ' GeneraArchivoXml adds its own group prefix to that text.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosReferenciaFirma"
        Try
            With writer
                ' The signature reference uses the fixed ID "IDSignKG" and the fixed URI
                ' "signatureKG", whatever the company.
                .WriteStartElement("cac:Signature")
                .WriteElementString("cbc:ID", "IDSignKG")
                .WriteStartElement("cac:SignatoryParty")
                .WriteStartElement("cac:PartyIdentification")
                p_WriteElementString(writer, empresa.Ruc, "cbc:ID", "Ruc", "M")
                .WriteEndElement()
                .WriteStartElement("cac:PartyName")
                .WriteStartElement("cbc:Name")
                .WriteCData("SUNAT")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteStartElement("cac:DigitalSignatureAttachment")
                .WriteStartElement("cac:ExternalReference")
                .WriteElementString("cbc:URI", "signatureKG")
                .WriteEndElement() 'ExternalReference
                .WriteEndElement() 'DigitalSignatureAttachment
                .WriteEndElement() 'Signature
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub
    Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, ByVal numeradosNoEmitidosCab As ENNumeradosNoEmitidosCab)
        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer
                ' UBLVersionID and CustomizationID are constant for every file.
                .WriteElementString("cbc:UBLVersionID", "2.0")
                .WriteElementString("cbc:CustomizationID", "1.0")
                p_WriteElementString(writer, numeradosNoEmitidosCab.Codigo, "cbc:ID", "SerieNumero", "M")
                ' CDate converts the stored value using the current culture, and
                ' ToString("yyyy-MM-dd") then gives a four-digit year and two-digit month and day;
                ' a value CDate cannot read throws, and the error is rewrapped below.
                p_WriteElementString(writer, CDate(numeradosNoEmitidosCab.FechaEmision).ToString("yyyy-MM-dd"), "cbc:ReferenceDate", "FechaEmision", "M")
                p_WriteElementString(writer, CDate(numeradosNoEmitidosCab.FechaGeneracion).ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha de Generacion de Documento", "M")

            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub



    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)
        _strGrupo = "p_Genera_DatosEmisor"
        Try
            With writer

                .WriteStartElement("cac:AccountingSupplierParty")
                ' The issuer RUC goes in CustomerAssignedAccountID, followed by the fixed
                ' AdditionalAccountID value.
                p_WriteElementString(writer, empresa.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                .WriteElementString("cbc:AdditionalAccountID", "6")
                .WriteStartElement("cac:Party")
                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                ' The legal name is written through p_WriteCData inside cbc:RegistrationName,
                ' which is opened and closed around it.
                p_WriteCData(writer, empresa.RazonSocial, "RazonSocial", "M")
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one sac:VoidedDocumentsLine for each list item, in list order; an empty list writes
    ''' no lines, and a list that is Nothing throws, which is rewrapped below.
    ''' </summary>
    Private Sub p_Genera_DatosDetalle(ByVal writer As XmlTextWriter, ByVal listaNumeradosNoEmitidos As List(Of ENNumeradosNoEmitidos))
        _strGrupo = "p_Genera_DatosDetalle"

        Try
            With writer

                For Each ItemNumeradosNoEmitidos As ENNumeradosNoEmitidos In listaNumeradosNoEmitidos
                    With writer
                        .WriteStartElement("sac:VoidedDocumentsLine")
                        ' Item is converted with CStr for cbc:LineID, so the line number comes
                        ' from the data and is not counted here.
                        p_WriteElementString(writer, CStr(ItemNumeradosNoEmitidos.Item), "cbc:LineID", "Id", "M")
                        p_WriteElementString(writer, ItemNumeradosNoEmitidos.CodigoTipoDocumento, "cbc:DocumentTypeCode", "CodigoTipoDocumento", "M")
                        ' Serie and number are trimmed before writing; a Nothing value makes Trim
                        ' throw, and the whole file then fails.
                        p_WriteElementString(writer, ItemNumeradosNoEmitidos.SerieDocumento.Trim(), "sac:DocumentSerialID", "SerieDocumento", "M")
                        p_WriteElementString(writer, ItemNumeradosNoEmitidos.NumeroDocumento.Trim(), "sac:DocumentNumberID", "NumeroDocumento", "M")
                        ' MotivoBaja is passed as it is, without trimming, unlike the serie and
                        ' number.
                        p_WriteElementString(writer, ItemNumeradosNoEmitidos.MotivoBaja, "sac:VoidReasonDescription", "MotivoBaja", "M")
                        .WriteEndElement()
                    End With
                Next

            End With
        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try
    End Sub

End Class

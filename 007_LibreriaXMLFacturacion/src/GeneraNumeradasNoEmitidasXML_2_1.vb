' Builds a UBL voided-documents XML file for a list of numbered but unissued documents, then signs
' that file in place. GeneraArchivoXml creates the folder, opens an indented UTF-8 writer and
' calls the private section writers in a fixed order: extensions, header, signature reference,
' issuer, detail lines. Each section writer stores its own name in the shared _strGrupo field and
' rethrows any failure with that name, so the outer handler can report where generation stopped.
' After the writer is closed, the file is signed with FirmaXML or, if that is not configured or
' fails, with SignatureBean.executeDllLog.
Imports log4net
Imports System.Xml
Public Class GeneraNumeradasNoEmitidasXML_2_1

    Dim log As ILog = LogManager.GetLogger(GetType(GeneraNumeradasNoEmitidasXML_2_1))
    ''' <summary>
    ''' Holds the name of the section currently being written; every method overwrites it on entry,
    ''' so after an exception it names the last section that was entered.
    ''' </summary>
    Private _strGrupo As String = ""

    ''' <summary>
    ''' Returns True only when the file was written and signing did not throw. strMsgError is set
    ''' only when generation fails; a signing failure returns False with strMsgError unchanged and
    ''' leaves the unsigned file on disk.
    ''' </summary>
    Public Function GeneraArchivoXml(ByVal strRutaArchivo As String, ByVal strNombreArchivo As String, ByVal oGeneral As General, ByVal strRutaLog As String, ByVal strCertificado As String, ByRef strMsgError As String) As Boolean

        Dim writer As XmlTextWriter = Nothing
        _strGrupo = "GeneraArchivoXml"
        Try

            If (Not System.IO.Directory.Exists(strRutaArchivo)) Then
                MkDir(strRutaArchivo)
            End If

            ' The path is the folder and file name joined with a backslash; an existing file with
            ' that name is replaced.
            writer = New XmlTextWriter(strRutaArchivo & "\" & strNombreArchivo, System.Text.Encoding.UTF8)
            writer.Formatting = Formatting.Indented
            writer.WriteStartDocument()

            writer.WriteStartElement("VoidedDocuments")
            ' Element names below carry their prefixes as literal text, so these declarations are
            ' what bind cbc, cac, ext and sac to their namespaces in the output.
            writer.WriteAttributeString("xmlns", "urn:sunat:names:specification:ubl:peru:schema:xsd:VoidedDocuments-1")
            writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            writer.WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            writer.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")

            ' The call order sets the element order in the file; moving a call moves its block
            ' within VoidedDocuments.
            p_Genera_UBLExtensions(writer, oGeneral.oENEmpresa.Ruc)
            p_Genera_DatosComprobante(writer, oGeneral.oENNumeradosNoEmitidosCab)
            p_Genera_DatosReferenciaFirma(writer, oGeneral.oENEmpresa)
            p_Genera_DatosEmisor(writer, oGeneral.oENEmpresa)
            p_Genera_DatosDetalle(writer, oGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos)

            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Flush()
            ' The writer must be closed before signing, because both signers read and write the
            ' same path.
            writer.Close()

            Dim signature As New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean
            Try
                Dim nombreCertificado As String = ""
                ' This is the same check p_Genera_UBLExtensions makes, so the empty
                ' ExtensionContent slot is present only when FirmaXML is the first signer tried.
                If ConfigLog.UtilizaFirmaNativa(oGeneral.oENEmpresa.Ruc, nombreCertificado) Then
                    Dim arch As String = strRutaArchivo & "\" & strNombreArchivo
                    Try

                        FirmaXML.Firmar(arch, nombreCertificado)
                        log.Info("Se firmó nativamente.")
                    Catch ex As Exception
                        log.Error("No se pudo firmar utilizando el certificado.", ex)
                        log.Info("Se utilizará la firma JKS")
                        ' Fallback: the same path is given as both input and output, so the signed
                        ' result overwrites the unsigned file.
                        signature.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ModGeneral.ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    End Try
                Else
                    signature.executeDllLog(strRutaArchivo & "\" & strNombreArchivo, strRutaArchivo & "\" & strNombreArchivo, ModGeneral.ParamConfRutaRepositorio, oGeneral.UsuarioCertificado, oGeneral.ContrasenaCertificado, oGeneral.ContrasenaRepositorio)
                    log.Info("Se firmó utilizando el almacen.jks.")
                End If
                Return True
            Catch ex As Exception
                ' The file is kept here, unlike the generation failure path below.
                log.Error(ex.Message, ex)
                Return False
            End Try

        Catch ex As Exception
            ' Section writers already embed their name, so a failure in the issuer block yields a
            ' message like "Grupo:p_Genera_DatosEmisor| Mensaje:|Grupo;p_Genera_DatosEmisor
            ' Motivo;..." with the cause at the end.
            strMsgError = "Grupo:" & _strGrupo & "| Mensaje:" & ex.Message
            log.Error(strMsgError, ex)
            ' Closing first releases the file handle so the partial file can be deleted.
            If writer IsNot Nothing Then
                writer.Close()
            End If
            ' Removes the half-written XML, so a failed call leaves no unsigned file behind.
            If System.IO.File.Exists(strRutaArchivo & "\" & strNombreArchivo) Then
                System.IO.File.Delete(strRutaArchivo & "\" & strNombreArchivo)
            End If
            Return False

        End Try
    End Function


    ''' <summary>
    ''' With native signing, writes one UBLExtension holding an empty ExtensionContent for the
    ''' signer to fill; otherwise ext:UBLExtensions is written empty.
    ''' </summary>
    Private Sub p_Genera_UBLExtensions(ByRef writer As XmlTextWriter, ByVal ruc As String)

        _strGrupo = "p_Genera_UBLExtensions"
        Try

            With writer
                .WriteStartElement("ext:UBLExtensions")
                Dim nombreCertificado As String = ""
                If ConfigLog.UtilizaFirmaNativa(ruc, nombreCertificado) Then
                    .WriteStartElement("ext:UBLExtension")
                    .WriteStartElement("ext:ExtensionContent")
                    .WriteEndElement()
                    .WriteEndElement()
                End If
                .WriteEndElement()
            End With

        Catch ex As Exception
            ' Wraps the cause as "|Grupo;<section> Motivo;<message>"; the other section writers
            ' use the same format.
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the cac:Signature reference block: the fixed ID "IDSignKG", the issuer RUC as party
    ''' ID, the fixed party name "SUNAT" and the fixed URI "signatureKG".
    ''' </summary>
    Private Sub p_Genera_DatosReferenciaFirma(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)

        _strGrupo = "p_Genera_DatosReferenciaFirma"
        Try
            With writer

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
                .WriteEndElement()
                .WriteEndElement()

                .WriteEndElement()

            End With

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the header fields that follow UBLExtensions: fixed version values, the summary code
    ''' as cbc:ID, then FechaEmision as ReferenceDate and FechaGeneracion as IssueDate.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante(ByRef writer As XmlTextWriter, ByVal numeradosNoEmitidosCab As ENNumeradosNoEmitidosCab)

        _strGrupo = "p_Genera_DatosComprobante"
        Try
            With writer

                .WriteElementString("cbc:UBLVersionID", "2.0")
                .WriteElementString("cbc:CustomizationID", "1.0")

                p_WriteElementString(writer, numeradosNoEmitidosCab.Codigo, "cbc:ID", "SerieNumero", "M")
                ' CDate converts the value using the current culture; a value it cannot convert
                ' throws, which is rewrapped with this section's name. Both dates are written in
                ' yyyy-MM-dd form.
                p_WriteElementString(writer, CDate(numeradosNoEmitidosCab.FechaEmision).ToString("yyyy-MM-dd"), "cbc:ReferenceDate", "FechaEmision", "M")
                p_WriteElementString(writer, CDate(numeradosNoEmitidosCab.FechaGeneracion).ToString("yyyy-MM-dd"), "cbc:IssueDate", "Fecha de Generacion de Documento", "M")

            End With

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the issuer block with the RUC, the fixed account type "6" and the company name inside
    ''' Party/PartyLegalEntity.
    ''' </summary>
    Private Sub p_Genera_DatosEmisor(ByRef writer As XmlTextWriter, ByVal empresa As ENEmpresa)

        _strGrupo = "p_Genera_DatosEmisor"
        Try

            With writer

                .WriteStartElement("cac:AccountingSupplierParty")

                p_WriteElementString(writer, empresa.Ruc, "cbc:CustomerAssignedAccountID", "Ruc", "M")
                .WriteElementString("cbc:AdditionalAccountID", "6") 'RUC

                .WriteStartElement("cac:Party")

                .WriteStartElement("cac:PartyLegalEntity")
                .WriteStartElement("cbc:RegistrationName")
                ' The company name goes into a CDATA section, so characters such as & are written
                ' as they are.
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
    ''' Writes one sac:VoidedDocumentsLine per list entry, in list order; an empty list adds no
    ''' lines, and a null list throws inside the Try and is rewrapped.
    ''' </summary>
    Private Sub p_Genera_DatosDetalle(ByVal writer As XmlTextWriter, ByVal listaNumeradosNoEmitidos As List(Of ENNumeradosNoEmitidos))

        _strGrupo = "p_Genera_DatosDetalle"
        Try

            With writer
                For Each oENNumeradosNoEmitidos As ENNumeradosNoEmitidos In listaNumeradosNoEmitidos
                    With writer
                        .WriteStartElement("sac:VoidedDocumentsLine")
                        ' Item is converted to text with CStr for the line number.
                        p_WriteElementString(writer, CStr(oENNumeradosNoEmitidos.Item), "cbc:LineID", "Id", "M")
                        p_WriteElementString(writer, oENNumeradosNoEmitidos.CodigoTipoDocumento, "cbc:DocumentTypeCode", "CodigoTipoDocumento", "M")
                        ' Series and number are trimmed before writing; MotivoBaja below is
                        ' written without trimming.
                        p_WriteElementString(writer, oENNumeradosNoEmitidos.SerieDocumento.Trim, "sac:DocumentSerialID", "SerieDocumento", "M")
                        p_WriteElementString(writer, oENNumeradosNoEmitidos.NumeroDocumento.Trim, "sac:DocumentNumberID", "NumeroDocumento", "M")
                        p_WriteElementString(writer, oENNumeradosNoEmitidos.MotivoBaja, "sac:VoidReasonDescription", "MotivoBaja", "M")
                        .WriteEndElement()
                    End With

                Next
            End With

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

End Class

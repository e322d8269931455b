' Builds or takes electronic billing XML files (invoices, receipts, credit and debit notes,
' voided-number and summary documents), checks them against an XSD schema and pulls out their
' signature value and hash. Proceso_GeneraValida writes a new file through a generator chosen by
' document type and UBL version, while Proceso_GeneraValida_XML works on a file that already
' exists at a full path; both then call ValGenProc to validate and to read the signature. The
' byte-array methods read a finished file back, one of them first rewriting it through
' fstr_Encriptar and another deleting it afterwards. Each method except f_transformar_decimales
' starts by replacing the non-local oENError with a new ENError and setting its Numero_Documento,
' so the last call made decides what that object holds. f_transformar_decimales is a standalone
' formatter for decimal amounts.
Imports ProyPruebaFirma_v1_2.ProyFirma
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.VisualBasic.DateAndTime
Imports Libreria.XML.Facturacion.ModGeneral
Imports log4net
Public Class ProcesaFactura
    ''' <summary>
    ''' Logger for this class; every failure path below writes here, and for
    ''' Proceso_GeneraValida_XML the log is the only place failure details go.
    ''' </summary>
    Private log As ILog = log4net.LogManager.GetLogger(GetType(ProcesaFactura))

    ''' <summary>
    ''' Permite generar firmar y validar el archivo XML; Facturas, boletas, Notas Credito, Notas debito
    ''' </summary>
    ''' <param name="objGeneral"></param>
    ''' <param name="strNombre"></param>
    ''' <param name="strRutaDestinoXml">ruta del archovo XML</param>
    ''' <param name="tipoDocumento"></param>
    ''' <param name="valorHash">valor del hash cadena a retornar; formato XML</param>
    ''' <returns>Valor de la firma digital, formato XML(retorna strFirma); en caso de error retorna un String Vacio</returns>
    ''' <remarks>
    ''' (retorna strFirma) Valor de la firma digital </remarks>
    Public Function Proceso_GeneraValida(ByVal objGeneral As General, ByVal strNombre As String, ByVal strRutaDestinoXml As String,
                                        ByVal tipoDocumento As TipoDocumento, ByRef valorHash As String, ByRef msgError As String) As String
        ' Any exception raised during setup, generation, validation or signature reading ends in
        ' the outer Catch, which replaces msgError and returns an empty string.
        Try
            Dim objValGenProc As New ValGenProc
            ' generador is typed Object, so the GeneraArchivoXml call below is late-bound and each
            ' generator class only needs a method of that name and signature. A tipoDocumento
            ' value not handled by the Select leaves it a plain Object; the call then throws and
            ' the outer Catch returns an empty string.
            Dim generador = New Object
            Dim strFirma As String = ""
            oENError = New ENError
            oENError.Tipo_Envio = "01"
            Dim namespaceEsquema = ""

            ' Each case sets the error label, the generator class and the UBL root namespace that
            ' the schema check expects; Factura and Boleta share the Invoice-2 namespace.
            Select Case tipoDocumento
                Case TipoDocumento.Factura
                    ' For example, Serie "F001" and Numero "123" give the label "FA-F001-123".
                    oENError.Numero_Documento = "FA-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
                    ' Only the exact text "2.1" selects the UBL 2.1 generator; any other value,
                    ' including Nothing or "2.0", uses the older generator.
                    If (objGeneral.oENComprobante.VersionUbl = "2.1") Then
                        generador = New GeneraXML_2_1()
                    Else
                        generador = New GeneraXML()
                    End If
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
                Case TipoDocumento.Boleta
                    oENError.Numero_Documento = "BO-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
                    If (objGeneral.oENComprobante.VersionUbl = "2.1") Then
                        generador = New GeneraBXML_2_1()
                    Else
                        generador = New GeneraBXML()
                    End If
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
                Case TipoDocumento.NotaCredito
                    oENError.Numero_Documento = "NC-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
                    If (objGeneral.oENComprobante.VersionUbl = "2.1") Then
                        generador = New GeneraNCXML_2_1()
                    Else
                        generador = New GeneraNCXML()
                    End If
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2"
                Case TipoDocumento.NotaDebito
                    oENError.Numero_Documento = "ND-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
                    If (objGeneral.oENComprobante.VersionUbl = "2.1") Then
                        generador = New GeneraNDXML_2_1()
                    Else
                        generador = New GeneraNDXML()
                    End If
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:DebitNote-2"
                ' Voided-number and summary documents each have a single generator, so VersionUbl
                ' is not consulted, and their label uses a code instead of series and number.
                Case TipoDocumento.NumeradoNoEmitido
                    oENError.Numero_Documento = "NN-" & objGeneral.oENNumeradosNoEmitidosCab.Codigo
                    generador = New GeneraNumeradasNoEmitidasXML()
                    namespaceEsquema = "urn:sunat:names:specification:ubl:peru:schema:xsd:VoidedDocuments-1"
                Case TipoDocumento.ConsolidadoBoletas
                    oENError.Numero_Documento = "CB-" & objGeneral.oENConsolidadoBoletas.CodigoGenerado
                    generador = New GeneraConsolidadoXML()
                    namespaceEsquema = "urn:sunat:names:specification:ubl:peru:schema:xsd:SummaryDocuments-1"
            End Select
            oENError.Fecha_Generacion = Now
            ' Removing any earlier file of the same name first means the validation and signature
            ' steps below read what this call's generator wrote.
            If File.Exists(strRutaDestinoXml & "\" & strNombre) Then
                File.Delete(strRutaDestinoXml & "\" & strNombre)
            End If
            log.Info("Validacion " & strNombre.Replace(".xml", "") & ": " & namespaceEsquema)
            ' msgError goes ByRef to both the generator and the validator; their text is kept
            ' because the two failure branches below append with &= rather than overwrite.
            If generador.GeneraArchivoXml(strRutaDestinoXml, strNombre, objGeneral, ParamConfRutaLog, ParamConfCertificado, msgError) = True Then
                log.Info("Se genero correctamente el archivo XML " & strNombre.Replace(".xml", ""))
                ' The XSD path comes from objGeneral.RutaParametro, and the namespace chosen above
                ' tells the validator which root schema applies.
                If objValGenProc.fbol_ValidarEsquemaXML(strRutaDestinoXml, strNombre, objGeneral.RutaParametro.ParamConfArchivoXSD, msgError, True, tipoDocumento, namespaceEsquema) = True Then
                    log.Info("Se valido correctamente el archivo XML. " & strNombre.Replace(".xml", ""))
                    Dim iResul As Integer
                    If (File.Exists(strRutaDestinoXml & "\" & strNombre)) Then
                        Dim msgEx As String = ""
                        ' ObtenerFirma fills valorHash and strFirma by reference and returns 0 on
                        ' success; a positive code identifies the field it could not read, mapped
                        ' to text below. A code outside 1 to 11 leaves msgEx empty.
                        iResul = objValGenProc.ObtenerFirma(strRutaDestinoXml & "\" & strNombre, tipoDocumento, objGeneral, valorHash, strFirma)
                        If iResul > 0 Then
                            Select Case iResul
                                Case 1
                                    msgEx = "el Ruc"
                                Case 2
                                    msgEx = "el Tipo de Documento"
                                Case 3
                                    msgEx = "la Serie del Documento"
                                Case 4
                                    msgEx = "el Numero del Documento"
                                Case 5
                                    msgEx = "el monto total IGV"
                                Case 6
                                    msgEx = "el monto total del Comprobante"
                                Case 7
                                    msgEx = "la fecha de Emision"
                                Case 8
                                    msgEx = "el tipo de documento Adquiriente"
                                Case 9
                                    msgEx = "el Numero del Documento Adquiriente"
                                Case 10
                                    msgEx = "el codigo Hash"
                                Case 11
                                    msgEx = "la firma"
                            End Select
                            log.Error("Error al recuperar la firma digital del archivo " & strNombre.Replace(".xml", "") & " : " & msgEx)

                            msgError = "Error al recuperar la firma digital del archivo " & strNombre.Replace(".xml", "") & " : " & msgEx
                            ' On a failed signature read msgError is overwritten, not appended, so
                            ' any earlier generator or validator text is replaced.
                            Return String.Empty
                        Else
                            Try
                                Return strFirma

                            Catch ex As Exception
                                log.Error("Error al recuperar la firma digital del archivo  " & strNombre.Replace(".xml", "") & " : " & ex.Message, ex)
                                msgError = "Error al recuperar la firma digital del archivo: " & ex.Message
                                Return String.Empty
                            End Try
                        End If
                    End If
                Else
                    log.Error("fbol_ValidarEsquemaXML: El archivo XML no pasó la validación. " & strNombre.Replace(".xml", "") & msgError.ToString())
                    msgError &= "fbol_ValidarEsquemaXML: El archivo XML no pasó la validación."
                    Return String.Empty
                End If
            Else
                log.Error("GeneraArchivoXml: Se produjo un error al tratar de generar el archivo XML." & strNombre.Replace(".xml", "") & msgError)
                msgError &= "GeneraArchivoXml: Se produjo un error al tratar de generar el archivo XML."
                Return String.Empty
            End If
        Catch ex As Exception
            log.Error("GeneraArchivoXml: Error al iniciar proceso " & strNombre.Replace(".xml", "") & ex.Message, ex)
            msgError = "GeneraArchivoXml: Error al iniciar proceso" & ex.Message
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Permite generar firmar y validar el archivo XML; Facturas, boletas, Notas Credito, Notas debito
    ''' </summary>
    ''' <param name="objEntiGeneral"></param>
    ''' <param name="strNombre"></param>
    ''' <param name="strRutaDestinoXml">ruta del archovo XML</param>
    ''' <param name="valorHash">valor del hash cadena a retornar; formato XML</param>
    ''' <returns>Valor de la firma digital, formato XML(retorna strFirma); en caso de error retorna un String Vacio</returns>
    ''' <remarks>
    ''' (retorna strFirma) Valor de la firma digital </remarks>
    Public Function Proceso_GeneraValida_XML(ByVal objentiGeneralXML As General_Xml, _
                                             ByVal strNombre As String, _
                                             ByVal ParamConfArchivoXSDRuta As String, _
                                             ByVal strRutaDestinoXml As String, _
                                             ByRef valorHash As String, Optional ByVal tblPrefijos As DataTable = Nothing) As String
        ' No XML is generated here: strRutaDestinoXml is the full path of an existing file, and
        ' there is no msgError parameter, so the caller sees failure only as a missing signature,
        ' with details in the log.
        Try
            Dim objValGenProc As New ValGenProc
            Dim strFirma As String = ""
            oENError = New ENError
            oENError.Tipo_Envio = "01"
            Dim namespaceEsquema = ""
            ' Only the codes "01", "03", "07" and "08" are handled; any other code leaves namespaceEsquema
            ' empty for the schema check.
            Select Case objentiGeneralXML.TipoDocumento
                Case "01" 'FACTURA
                    oENError.Numero_Documento = "FA-" & objentiGeneralXML.serie & "-" & objentiGeneralXML.numero
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
                Case "03" 'boleta
                    oENError.Numero_Documento = "BO-" & objentiGeneralXML.serie & "-" & objentiGeneralXML.numero
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
                Case "07" 'notas de credito
                    oENError.Numero_Documento = "NC-" & objentiGeneralXML.serie & "-" & objentiGeneralXML.numero
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2"
                Case "08" 'notas de debito
                    oENError.Numero_Documento = "ND-" & objentiGeneralXML.serie & "-" & objentiGeneralXML.numero
                    namespaceEsquema = "urn:oasis:names:specification:ubl:schema:xsd:DebitNote-2"
            End Select
            ' TipoXML is "1" when the trimmed series starts with E or e, otherwise "0". For
            ' example, " e001" gives "1", "F001" gives "0", and a Nothing or blank series stays
            ' "0". The validator receives it as its last argument.
            Dim TipoXML As String = "0"
            If (Not objentiGeneralXML.serie Is Nothing) Then
                If (objentiGeneralXML.serie.Trim().Length > 0) Then
                    If (objentiGeneralXML.serie.Trim().Substring(0, 1).ToUpper() = "E") Then
                        TipoXML = "1"
                    End If
                End If
            End If

            oENError.Fecha_Generacion = Now
            ' The third argument is an empty string literal, so any validator error text is not
            ' kept by this method.
            If objValGenProc.fbol_ValidarEsquemaXML_Adjunto(strRutaDestinoXml,
                                                     ParamConfArchivoXSDRuta,
                                                     "",
                                                     True,
                                                     objentiGeneralXML.TipoDocumento,
                                                     namespaceEsquema,
                                                     TipoXML) = True Then
                log.Info("Se valido correctamente el archivo XML.")
                Dim iResul As Integer
                ' The path is trimmed only for this existence check; the validator and
                ' ObtenerFirma_archivoXML receive it untrimmed.
                If (File.Exists(strRutaDestinoXml.Trim())) Then
                    Dim msgEx As String = ""
                    ' tblPrefijos, which is Nothing when omitted, is passed through unchanged.
                    ' This reader can also return 12, when the series-number is absent from the
                    ' XML.
                    iResul = objValGenProc.ObtenerFirma_archivoXML(strRutaDestinoXml, objentiGeneralXML, valorHash, strFirma, tblPrefijos)
                    If iResul > 0 Then
                        Select Case iResul
                            Case 1
                                msgEx = "el Ruc"
                            Case 2
                                msgEx = "el Tipo de Documento " & strNombre
                            Case 3
                                msgEx = "la Serie del Documento " & strNombre
                            Case 4
                                msgEx = "el Numero del Documento " & strNombre
                            Case 5
                                msgEx = "el monto total IGV " & strNombre
                            Case 6
                                msgEx = "el monto total del Comprobante " & strNombre
                            Case 7
                                msgEx = "la fecha de Emision " & strNombre
                            Case 8
                                msgEx = "el tipo de documento Adquiriente " & strNombre
                            Case 9
                                msgEx = "el Numero del Documento Adquiriente " & strNombre
                            Case 10
                                msgEx = "el codigo Hash " & strNombre
                            Case 11
                                msgEx = "la firma " & strNombre
                            Case 12
                                msgEx = "No existe en el XML el Serie-numero del comprobante " & strNombre
                        End Select
                        ' Unlike in Proceso_GeneraValida, msgEx here carries strNombre for every
                        ' code except 1.
                        log.Error("Error al recuperar la firma digital del archivo: No se Obtubo " & msgEx)
                        Return String.Empty
                    Else
                        Try
                            Return strFirma
                        Catch ex As Exception
                            log.Error("Error al recuperar la firma digital del archivo: " & strNombre & ex.Message, ex)
                            Return String.Empty
                        End Try
                    End If
                End If
            Else
                log.Error("Proceso_GeneraValida" & vbTab & vbTab & "fbol_ValidarEsquemaXML: El archivo XML no pasó la validación.")
                Return String.Empty
            End If
        Catch ex As Exception
            log.Error("GeneraArchivoXml: Error al iniciar proceso" & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Permite encriptar un archivo
    ''' </summary>
    ''' <param name="objGeneral"></param>
    ''' <param name="strNombre">Encriptar archivo con extension Zip</param>
    ''' <param name="strRutaDestinoXml">ruta del archivo a Encriptar</param>
    ''' <param name="tipoDocumento">Tipo de documento que se trabaja</param>
    ''' <returns>Devuelve un arreglo de byte; en caso de error retorna nothing</returns>
    ''' <remarks>Arreglo de byte</remarks>
    Public Function Proceso_EncriptaMensajeEVDARIA(ByVal objGeneral As General, ByVal strNombre As String, ByVal strRutaDestinoXml As String, ByVal tipoDocumento As TipoDocumento) As Byte()
        ' Rewrites the file in place: its text is read, passed through fstr_Encriptar, the
        ' original is deleted, the result is written under the same name, and the new file's bytes
        ' are returned. The file on disk stays in its rewritten form.
        Dim byt() As Byte = Nothing
        oENError = New ENError
        Select Case tipoDocumento
            Case TipoDocumento.Factura
                oENError.Numero_Documento = objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.Boleta
                oENError.Numero_Documento = objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.ConsolidadoBoletas
                oENError.Numero_Documento = objGeneral.oENConsolidadoBoletas.CodigoGenerado
            Case TipoDocumento.NotaCredito
                oENError.Numero_Documento = "NC-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.NotaDebito
                oENError.Numero_Documento = "ND-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.NumeradoNoEmitido
                oENError.Numero_Documento = "NN-" & objGeneral.oENNumeradosNoEmitidosCab.Codigo
        End Select

        ' strRutaDestinoXml is a folder and strNombre the file name, joined with a backslash;
        ' ReadToEnd loads the whole file as one string.
        Dim sr As New StreamReader(strRutaDestinoXml & "\" & strNombre)
        Dim strMensaje As String
        Dim strEncriptado As String
        strMensaje = sr.ReadToEnd()
        strEncriptado = fstr_Encriptar(strMensaje)
        ' The reader must be closed before EliminarArchivo runs, because an open StreamReader
        ' holds the file and deleting it would fail.
        sr.Close()
        sr.Dispose()

        EliminarArchivo(strRutaDestinoXml & "\" & strNombre)
        CrearArchivo(strRutaDestinoXml & "\" & strNombre, strEncriptado)
        Dim fs As New FileStream(strRutaDestinoXml & "\" & strNombre, FileMode.Open)
        ' ReDim to fs.Length - 1 sizes the array to exactly the file length: a 300-byte file gives
        ' indices 0 to 299, and an empty file gives a zero-length array.
        ReDim byt(fs.Length - 1)
        fs.Read(byt, 0, fs.Length)
        fs.Close()
        fs.Dispose()

        Return byt
    End Function

    ''' <summary>
    ''' Permite encriptar un archivo
    ''' </summary>
    ''' <param name="objGeneral"></param>
    ''' <param name="strNombre">Encriptar archivo con extension Zip</param>
    ''' <param name="strRutaDestinoXml">ruta del archovo XML</param>
    ''' <param name="tipoDocumento">Tipo de documento que se trabaja</param>
    ''' <returns>Devuelve un areglo de byte; en caso de error retorna nothing</returns>
    ''' <remarks>Arreglo de byte</remarks>
    Public Function Proceso_NO_EncriptaMensajeEVDARIA(ByVal objGeneral As General, _
                                                   ByVal strNombre As String, _
                                                   ByVal strRutaDestinoXml As String, _
                                                   ByVal tipoDocumento As TipoDocumento) As Byte()
        ' Returns the file's bytes as stored and then deletes the file, so the returned array is
        ' the only copy left.
        Dim byt() As Byte = Nothing
        oENError = New ENError
        Select Case tipoDocumento
            Case TipoDocumento.Factura
                oENError.Numero_Documento = objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.Boleta
                oENError.Numero_Documento = objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.ConsolidadoBoletas
                ' Labels here use "RD-" with the comprobante series and number for summaries and
                ' "CB-" for voided numbers.
                oENError.Numero_Documento = "RD-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.NotaCredito
                oENError.Numero_Documento = "NC-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.NotaDebito
                oENError.Numero_Documento = "ND-" & objGeneral.oENComprobante.Serie & "-" & objGeneral.oENComprobante.Numero
            Case TipoDocumento.NumeradoNoEmitido
                oENError.Numero_Documento = "CB-" & objGeneral.oENNumeradosNoEmitidosCab.Codigo
        End Select
        ' strRutaDestinoXml is a folder and strNombre the file name here, unlike in the _XML
        ' variants, where it is the full path.
        Dim fs As New FileStream(strRutaDestinoXml & "\" & strNombre, FileMode.Open)
        ReDim byt(fs.Length - 1)
        fs.Read(byt, 0, fs.Length)
        fs.Close()
        fs.Dispose()
        ' Deletion comes after the stream is closed, for the same file-lock reason as in
        ' Proceso_EncriptaMensajeEVDARIA.
        EliminarArchivo(strRutaDestinoXml & "\" & strNombre)
        Return byt
    End Function

    ''' <summary>
    ''' Permite encriptar un archivo
    ''' </summary>
    ''' <param name="objGeneral"></param>
    ''' <param name="strNombre">Encriptar archivo con extension Zip</param>
    ''' <param name="strRutaDestinoXml">ruta del archivo a Encriptar</param>
    ''' <returns>Devuelve un arreglo de byte; en caso de error retorna nothing</returns>
    ''' <remarks>Arreglo de byte</remarks>
    Public Function Proceso_EncriptaMensajeEVDARIA_XML(ByVal objGeneral As General_Xml, ByVal strNombre As String, ByVal strRutaDestinoXml As String) As Byte()
        ' strRutaDestinoXml is the full file path. The bytes are returned as stored, with no
        ' fstr_Encriptar step, and the file is left in place. Type codes other than "01", "03",
        ' "07" and "08" leave Numero_Documento unset.
        Dim byt() As Byte = Nothing
        oENError = New ENError

        Select Case objGeneral.TipoDocumento
            Case "01"
                oENError.Numero_Documento = objGeneral.serie & "-" & objGeneral.numero
            Case "03"
                oENError.Numero_Documento = objGeneral.serie & "-" & objGeneral.numero
            Case "07"
                oENError.Numero_Documento = "NC-" & objGeneral.serie & "-" & objGeneral.numero
            Case "08"
                oENError.Numero_Documento = "ND-" & objGeneral.serie & "-" & objGeneral.numero
        End Select

        Dim fs As New FileStream(strRutaDestinoXml, FileMode.Open)
        ReDim byt(fs.Length - 1)
        fs.Read(byt, 0, fs.Length)
        fs.Close()
        fs.Dispose()
        Return byt
    End Function

    ''' <summary>
    ''' Permite encriptar un archivo
    ''' </summary>
    ''' <param name="objGeneral"></param>
    ''' <param name="strNombre">Encriptar archivo con extension Zip</param>
    ''' <param name="strRutaDestinoXml">ruta del archivo a Encriptar</param>
    ''' <returns>Devuelve un arreglo de byte; en caso de error retorna nothing</returns>
    ''' <remarks>Arreglo de byte</remarks>
    Public Function Proceso_EncriptaMensajeEVDARIA_XML_No_ENC(ByVal objGeneral As General_Xml, ByVal strNombre As String, ByVal strRutaDestinoXml As String) As Byte()
        ' Same body as Proceso_EncriptaMensajeEVDARIA_XML: raw bytes, file kept.
        Dim byt() As Byte = Nothing
        oENError = New ENError

        Select Case objGeneral.TipoDocumento
            Case "01"
                oENError.Numero_Documento = objGeneral.serie & "-" & objGeneral.numero
            Case "03"
                oENError.Numero_Documento = objGeneral.serie & "-" & objGeneral.numero
            Case "07"
                oENError.Numero_Documento = "NC-" & objGeneral.serie & "-" & objGeneral.numero
            Case "08"
                oENError.Numero_Documento = "ND-" & objGeneral.serie & "-" & objGeneral.numero
        End Select

        Dim fs As New FileStream(strRutaDestinoXml, FileMode.Open)
        ReDim byt(fs.Length - 1)
        fs.Read(byt, 0, fs.Length)
        fs.Close()
        fs.Dispose()
        Return byt

    End Function

    ''' <summary>
    ''' Formats a decimal as text with at least two decimals: any further decimals are kept with
    ''' trailing zeros dropped, and at most ten are kept, by truncation. The scan looks for "." in
    ''' numero.ToString(), which follows the current culture; where the separator is a comma,
    ''' pos_punto stays 0 and the result is numero.ToString("#0.00"), rounded to two places.
    ''' </summary>
    Public Function f_transformar_decimales(ByVal numero As Decimal) As String
        Dim pos_num_ult As Integer = 0
        Dim pos_punto As Integer = 0
        ' Scanning right to left, pos_num_ult takes the index of the rightmost character that is
        ' not "0" (the "." itself counts), and pos_punto takes the index of the "."; the "= 0"
        ' guards keep the first hit. For "12.50" this gives pos_num_ult 3 and pos_punto 2.
        For x As Integer = numero.ToString.Length - 1 To 0 Step -1
            If numero.ToString.Substring(x, 1) <> "0" And pos_num_ult = 0 Then pos_num_ult = x
            If numero.ToString.Substring(x, 1) = "." And pos_punto = 0 Then pos_punto = x
        Next
        If pos_punto > 0 Then
            ' More than ten digits after the point are cut, not rounded: 1.123456789012345 keeps
            ' "1.1234567890".
            If (numero.ToString.Length - 1 - pos_punto) > 10 Then
                pos_num_ult = pos_punto + 10
            End If

            ' When all decimals are zero, as in "7.00", pos_num_ult equals pos_punto, so the cut
            ' yields "7." and the next step drops the dot to leave "7".
            Dim num = numero.ToString.Substring(0, pos_num_ult + 1)
            If num.Substring(num.Length - 1, 1) = "." Then
                num = num.Remove(num.Length - 1, 1)
            End If
            ' n is rebuilt through Double and is used only in the two-decimal branches below.
            Dim n = New Decimal(CDbl(num))

            ' Exactly one significant decimal is padded to two: "12.50" was cut to "12.5", and
            ' rounding n gives "12.50". Two or more decimals, as in "3.14159", are returned as
            ' cut.
            If pos_punto + 1 = pos_num_ult Then
                num = Math.Round(n, 2).ToString("#0.00")
            End If
            ' Handles the whole-number result of the dot removal, so "7" becomes "7.00".
            If Not num.Contains(".") Then
                num = Math.Round(n, 2).ToString("#0.00")
            End If

            Return num

        Else
            ' Reached when there is no ".", such as a decimal with no fractional digits: 5 returns
            ' "5.00".
            Return numero.ToString("#0.00")
        End If
    End Function
End Class

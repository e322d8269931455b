' Helper routines for the electronic-invoice process layer: they check recipient e-mail lists,
' normalize third-party mail entries, find the document type that a credit or debit note refers
' to, decrypt configuration text, classify a series and build the log line that opens a request.
' The methods do not depend on each other, and none needs another to run first; the only internal
' chain is fstr_Desencriptar deriving its key and IV through TruncateHash. Each LPMetodos instance
' builds its own set of data-access and business-logic objects in the fields below.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports DLL_LogicaNegocio
Imports System.Data
Imports Newtonsoft.Json
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Net.Mime

Partial Public Class LPMetodos

    Public oENxmlFACT As New ENxmlFACT
    Private oClsUtil As New ValidationDocument
    ''' <summary>
    ''' log4net logger keyed by the LPMetodos type, so its entries carry that class name as the
    ''' logger name.
    ''' </summary>
    Private log As log4net.ILog = log4net.LogManager.GetLogger(GetType(LPMetodos))
    Private oADComprobante As New ADComprobante
    Private oADNumeradosNoEmitidos As New DLL_AccesoDatos.ADNumeradosNoEmitidosCab
    Private oADResumenComprobante As New ADResumenComprobante
    Private oADRespuesta As New ADRespuesta
    Private oADTipoCambio As New ADTipoCambio
    Private oLNMoneda As New LNMoneda
    Private oLNTipoOperacion As New LNTipoOperacion
    Private oLNTipoComprobante As New LNTipoComprobante
    Private oLNTipoDocumentoIdentidad As New LNTipoDocumentoIdentidad
    Private oLNUnidadComercial As New LNUnidadComercial
    Private oLNTipoDocumentoReferencia As New LNTipoDocumentoReferencia
    Private oLNTipoTributo As New LNTipoTributo
    Private oLNCategoriaTributo As New LNCategoriaTributo
    Private oLNTipoAfectacionIgv As New LNTipoAfectacionIgv
    Private oLNTipoSistemaIsc As New LNTipoSistemaIsc
    Private oLNEmpresa As New LNEmpresa


    ''' <summary>
    ''' Returns True only if every comma-separated address matches the company's FormatoCorreo
    ''' regular expression; the offending addresses are returned in CadenaError. If that format is
    ''' blank, the format check is skipped and the result is True. Nivel "1" marks a sender address,
    ''' which must be a single one.
    ''' </summary>
    Public Function ValidarCorreo(ByVal correo As String, ByRef CadenaError As String, ByVal Nivel As String, ByVal Idempresa As String) As Boolean
        ' This local LNEmpresa hides the field of the same name, so the lookup uses a fresh
        ' instance.
        Dim oLNEmpresa As New LNEmpresa()
        Dim Validando As Boolean = True
        If correo Is Nothing Then
            CadenaError = "El correo electronico no puede estar vacio"
            Return False
        End If
        If correo.ToString().Length() = 0 Then
            CadenaError = "El correo electronico no puede estar vacio"
            Return False
        End If
        'Validamos el formato del correo segun la empresa
        Dim DtDatosCorreo As DataTable = oLNEmpresa.ValidarCorreo(Idempresa)
        ' When the company lookup gives no table, no format check happens and True is returned.
        If DtDatosCorreo IsNot Nothing Then
            If DtDatosCorreo.Rows(0)("FormatoCorreo").ToString().Trim().Length > 0 Then
                ' Addresses are split on comma only; a semicolon-separated list stays one item and
                ' is matched as a whole.
                Dim CorreoDestinatario As String() = correo.Split(",")
                ' The single-address rule is checked before any pattern matching, so a two-address
                ' sender fails at once with its own message.
                If Nivel = "1" Then
                    If CorreoDestinatario.Count > 1 Then
                        CadenaError = "El correo de origen debe ser solo 1 "
                        Return False
                    End If
                End If

                ' Every address is tested; the loop does not stop at the first failure, so all bad
                ' addresses are gathered.
                For i As Integer = 0 To CorreoDestinatario.Count - 1
                    If Not Regex.IsMatch(CorreoDestinatario(i).Trim().ToString(), DtDatosCorreo.Rows(0)("FormatoCorreo").ToString().Trim()) Then
                        CadenaError += CorreoDestinatario(i).ToString() + ","
                        Validando = False
                    End If
                Next
                ' Drops the trailing comma left by the loop, so "bad," becomes "bad".
                If Not String.IsNullOrWhiteSpace(CadenaError) Then
                    CadenaError = CadenaError.Remove(CadenaError.Length - 1)
                End If
            End If
        End If
        Return Validando
    End Function

    ''' <summary>
    ''' Returns either an error message or the input text unchanged. The caller tells the two apart
    ''' by comparing the result with what it passed.
    ''' </summary>
    Public Function ValidarDelimitadorCorreo(ByVal correo As String) As String
        Dim Errores As String = ""
        ' Only a semicolon anywhere in the trimmed text is rejected; other separators are not
        ' checked here.
        If correo.Trim.Contains(";") Then
            Errores = "El delimitador de correo es la coma"
        End If
        If Errores <> "" Then
            Return Errores
        End If
        Return correo

    End Function

    ''' <summary>
    ''' For credit and debit notes only, it finds the type of the document being corrected. It
    ''' matches each reason entry's SerieDocRef/NumeroDocRef against the referenced-document list.
    ''' Any other document type, or no match, gives an empty string.
    ''' </summary>
    Public Function fnTipoComprobanteReferenciado(ByVal oTipoComprobante As Libreria.XML.Facturacion.ModGeneral.TipoDocumento, oGeneral As Libreria.XML.Facturacion.General) As String
        Dim bEncontrado As Boolean = False
        Dim sTipoComprobanteGenerado As String = ""
        If (oTipoComprobante = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.NotaCredito Or oTipoComprobante = Libreria.XML.Facturacion.ModGeneral.TipoDocumento.NotaDebito) Then
            Dim sSerieDocRef As String
            Dim oENComprobanteMotivoDocumento As Libreria.XML.Facturacion.ENComprobanteMotivoDocumento
            Dim i As Integer
            sSerieDocRef = ""
            If oGeneral.oENComprobante.ComprobanteMotivosDocumentos IsNot Nothing Then
                For i = 0 To oGeneral.oENComprobante.ComprobanteMotivosDocumentos.Count - 1
                    oENComprobanteMotivoDocumento = oGeneral.oENComprobante.ComprobanteMotivosDocumentos(i)

                    ' Exit For ends only this inner search. If several reason entries find
                    ' matches, the type from the last one is returned.
                    For Each oENComprobanteNotaDocRef As Libreria.XML.Facturacion.ENComprobanteNotaDocRef In oGeneral.oENComprobante.ComprobanteNotaCreditoDocRef
                        ' A match needs both series and number to be equal. For example, F001-123
                        ' in a reason entry matches only a reference with series F001 and number
                        ' 123.
                        If oENComprobanteNotaDocRef.Serie = oENComprobanteMotivoDocumento.SerieDocRef And oENComprobanteNotaDocRef.Numero = oENComprobanteMotivoDocumento.NumeroDocRef Then
                            sTipoComprobanteGenerado = oENComprobanteNotaDocRef.TipoComprobante
                            bEncontrado = True
                            Exit For
                        End If
                    Next
                    oENComprobanteMotivoDocumento = Nothing
                Next
            End If
        End If
        Return sTipoComprobanteGenerado
    End Function

    ''' <summary>
    ''' Copies the entries of ListaterceroEvaluar into ListaterceroFinal, giving each a default
    ''' Template and a non-empty ToReceive. When validarLimiteCorreo is True, at most
    ''' cantidadValidarCorreo addresses are kept across all entries together. ListaterceroFinal must
    ''' already exist. The same entry objects are changed in place, not copied.
    ''' </summary>
    Public Function ListadoTercero(ByVal ListaterceroEvaluar As List(Of Libreria.XML.Facturacion.ENCorreoTerceros),
                                   ByVal validarLimiteCorreo As Boolean, ByVal cantidadValidarCorreo As Integer,
                                   ByRef errorValidacion As String, ByRef ListaterceroFinal As List(Of Libreria.XML.Facturacion.ENCorreoTerceros)) As Boolean
        'Este metodo se encarga de procesar el listado
        Dim BValidado As Boolean = True
        Dim oENCorreoTerceros As New Libreria.XML.Facturacion.ENCorreoTerceros
        Dim contador As Integer = 0
        'Para validar 5 correos por ejemplo
        Dim habilitarContador As Boolean = False
        ' With the limit off, habilitarContador makes both count checks always pass, so every
        ' address is kept.
        If validarLimiteCorreo = False Then
            habilitarContador = True
        End If
        Dim contadoCorreos As Integer = 0
        For i As Integer = 0 To ListaterceroEvaluar.Count - 1
            ' The address count is shared by all entries. With a limit of 5, "a,b,c" keeps all
            ' three, "d,e,f" keeps d and e, and a third entry is not visited.
            If contadoCorreos < cantidadValidarCorreo OrElse habilitarContador Then
                oENCorreoTerceros = ListaterceroEvaluar(i)
                If oENCorreoTerceros Is Nothing Then
                    BValidado = False
                    errorValidacion = "Ha instanciado a ENCorreoTerceros pero no le ha asignado los valores"
                    Exit For
                Else
                    Dim cadenaCorreo As String = ""
                    'Template como TRI o EST
                    If oENCorreoTerceros.Template Is Nothing OrElse oENCorreoTerceros.Template.Trim = "" Then
                        ' An entry with no template gets "EST".
                        oENCorreoTerceros.Template = "EST"
                    End If
                    'Validamos que el subject nunca quede en Nothing
                    If oENCorreoTerceros.Subject Is Nothing OrElse oENCorreoTerceros.Subject.Trim = "" Then
                        oENCorreoTerceros.Subject = ""
                    End If
                    'Toreceive
                    If oENCorreoTerceros.ToReceive Is Nothing OrElse oENCorreoTerceros.ToReceive.Trim.Length = 0 Then
                        ' A missing ToReceive stops the whole list: later entries are not copied,
                        ' and False is returned.
                        BValidado = False
                        errorValidacion = "ToReceive se ha mandado en blanco"
                        Exit For
                    End If
                    ' A semicolon is rejected here instead of being split, because only commas
                    ' separate addresses.
                    If oENCorreoTerceros.ToReceive.Trim.Contains(";") Then
                        BValidado = False
                        errorValidacion = "ToReceive Se ha encontrado un punto y coma, el delimitador es la coma"
                        Exit For
                    End If
                    'Listamos los correos separados por delimitador de coma
                    Dim array() As String

                    array = oENCorreoTerceros.ToReceive.Trim.Split(",")
                    For j As Integer = 0 To array.GetUpperBound(0)
                        ' Once the shared count reaches the limit, the remaining addresses of this
                        ' entry are dropped.
                        If contadoCorreos < cantidadValidarCorreo OrElse habilitarContador Then
                            ' An empty part from ",," or a trailing comma sets the error. It
                            ' leaves only this inner loop, so the entry is still added with the
                            ' addresses gathered so far, and later entries are still processed.
                            If array(j) Is Nothing OrElse array(j).ToString.Trim.Length = 0 Then
                                BValidado = False
                                errorValidacion = "ToReceive existe comas seguidos"
                                Exit For
                            End If
                            ' Builds "addr1,addr2," with a trailing comma, which is removed below.
                            cadenaCorreo = cadenaCorreo.Trim & array(j).Trim & ","
                            contadoCorreos += 1
                        Else
                            Exit For
                        End If
                    Next
                    'Validamos si esta vacio
                    If cadenaCorreo.Trim.Length > 0 Then
                        ' ToReceive is rewritten only when at least one address was kept;
                        ' otherwise it keeps its original text.
                        cadenaCorreo = cadenaCorreo.Trim
                        oENCorreoTerceros.ToReceive = cadenaCorreo.Remove(cadenaCorreo.Length - 1)
                    End If
                    ' Inserting at the running index puts the new entries, in order, ahead of
                    ' anything the list already held.
                    ListaterceroFinal.Insert(contador, oENCorreoTerceros)
                    contador += 1
                End If
            Else
                Exit For
            End If
        Next
        Return BValidado
    End Function
#Region "Gestion de Certificados Digitales"

    ''' <summary>
    ''' Returns a copy of the byte array without its final byte, or Nothing for Nothing. For
    ''' example, a 10-byte array gives the first 9 bytes.
    ''' </summary>
    Private Function ConversionImg_Java(img() As Byte) As Byte()
        If img Is Nothing Then
            Return Nothing
        End If
        ' In VB the bound is the last index, so Length - 2 makes an array one element shorter than
        ' img.
        Dim img_Tmp(img.Length() - 2) As Byte
        For i As Integer = 0 To img.Length() - 2
            img_Tmp(i) = img(i)
        Next
        Return img_Tmp

    End Function
#End Region

#Region "Agregando Metodo Desencriptacion"

    ''' <summary>
    ''' Turns Base64 text back into a string. It decrypts with TripleDES in the provider's default
    ''' mode and padding, using a key and IV derived by TruncateHash. The result is read as UTF-16
    ''' text. Any failure, such as bad Base64, a wrong key or bad padding, returns Nothing instead
    ''' of throwing.
    ''' </summary>
    Private Shared Function fstr_Desencriptar(ByVal CadenaCifrada As String) As String
        Dim CadenaSinCifrar As String = Nothing
        Dim Clave As String = "CLAVE_CIFRADO_PLACEHOLDER"

        Dim cifradoDES As New TripleDESCryptoServiceProvider()

        Try
            ' Establece la clave secreta para el algoritmo TripleDES.
            Dim vectorBytes As Byte() = Convert.FromBase64String(CadenaCifrada)

            Dim ms As New System.IO.MemoryStream()

            ' KeySize defaults to 192 bits, so 24 bytes are needed; the 20-byte SHA1 hash is
            ' padded with 4 zero bytes.
            cifradoDES.Key = TruncateHash(Clave, cifradoDES.KeySize \ 8)
            ' The IV uses the same hashing applied to an empty text, cut to BlockSize / 8 = 8
            ' bytes.
            cifradoDES.IV = TruncateHash("", cifradoDES.BlockSize \ 8)

            ' The decryptor writes its plaintext into ms. FlushFinalBlock processes the last block
            ' and checks the padding, so the output is complete only after that call.
            Dim cs As New CryptoStream(ms, cifradoDES.CreateDecryptor(), CryptoStreamMode.Write)
            cs.Write(vectorBytes, 0, vectorBytes.Length)
            cs.FlushFinalBlock()

            ' Decoding must use Unicode (UTF-16), to match how the plaintext bytes were produced;
            ' another encoding would garble the text.
            CadenaSinCifrar = System.Text.Encoding.Unicode.GetString(ms.ToArray())
            Return CadenaSinCifrar

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Hashes the UTF-16 bytes of key with SHA1 and fits the 20-byte result to length bytes.
    ''' </summary>
    Private Shared Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider()

        ' Hash the key. 
        Dim keyBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash. 
        ReDim Preserve hash(length - 1)
        ' ReDim Preserve keeps the existing bytes. A length of 8 keeps the first 8, and a length
        ' of 24 adds zero bytes after the 20.
        Return hash
    End Function
#End Region

    ''' <summary>
    ''' Classifies a series by whether CInt can read it as a number. Text that cannot be read, such
    ''' as "F001", gives True. A numeric series such as "0001", a "-", or an empty or blank value
    ''' gives False.
    ''' </summary>
    Private Function esElectronico(serie As String) As Boolean

        Dim result As Boolean
        Try

            If serie = "-" Then
                Return False
            End If
            If String.IsNullOrEmpty(serie) OrElse String.IsNullOrWhiteSpace(serie) Then
                Return False
            End If
            ' The converted value is not used; the call matters only for whether it throws.
            Dim numero As Integer = CInt(serie)
            result = False
        Catch ex As Exception
            ' Any conversion failure is taken to mean the series is not purely numeric.
            result = True
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Text of the request received, for the log. The arguments stand in the order of
    ''' LogEVDARIA.Iniciar (007), whose text this repeats: each caller passes one request and
    ''' Nothing for the rest.
    ''' </summary>
    Private Shared Function CapturarParametros(ByVal oENEnvioTipoCambio As ENEnvioTipoCambio, ByVal oENPeticion As ENPeticion, ByVal oENResumen As ENResumen,
                                               ByVal oENPeticionRespuestaResumen As ENPeticionRespuestaResumen, ByVal oENPeticionRpta As ENPeticionRpta,
                                               ByVal oENPeticionEstadoComprobante As ENPeticionEstadoComprobante, ByVal oENPeticionConfirmacion As ENPeticionConfirmacion,
                                               ByVal oENComprobante As Libreria.XML.Facturacion.ENComprobante, ByVal oENComprobanteConsulta As ENComprobanteConsulta,
                                               ByVal oENSRegistrarAdjunto As ENSRegistrarAdjunto, ByVal oENPeticionComprobanteAdjunto As ENPeticionComprobanteAdjunto,
                                               ByVal oENPeticionAdjunto As ENPeticionAdjunto, ByVal oENPeticionOtorgamiento As ENPeticionOtorgamiento,
                                               ByVal oENPeticionInformacionComprobante As ENPeticionInformacionComprobante, ByVal oGeneral As Libreria.XML.Facturacion.General) As String
        ' Each non-Nothing argument replaces the text built so far. If several were passed, the
        ' one checked last wins, except oGeneral, which appends.
        Dim parametros As String = ""
        If oENEnvioTipoCambio IsNot Nothing Then
            With oENEnvioTipoCambio
                parametros = "Ruc: " & .Ruc & "| CodigoMoneda: " & .CodigoMoneda & "| TipoCambio: " & .TipoCambio & "| FechaTipoCambio: " & .FechaTipoCambio
            End With
        End If
        If oENPeticion IsNot Nothing Then
            With oENPeticion
                parametros = "Ruc: " & .Ruc & "| TipoComprobante: " & .TipoComprobante & "| Serie: " & .Serie & "| Numero: " & .Numero
            End With
        End If
        If oENResumen IsNot Nothing Then
            With oENResumen
                parametros = "Ruc: " & .RucEmpresa & "| Correlativo: " & .Correlativo & "| TipoDocumento: " & .TipoDocumento & "| FechaEmision: " & .FechaEmision & "| FechaGeneracion: " & .FechaGeneracion
            End With
        End If
        If oENPeticionRespuestaResumen IsNot Nothing Then
            With oENPeticionRespuestaResumen
                parametros = "Ruc: " & .RucEmpresa & "| Codigo: " & .Codigo & "| FechaPeticion: " & .FechaPeticion
            End With
        End If
        If oENPeticionRpta IsNot Nothing Then
            With oENPeticionRpta
                parametros = "Ruc: " & .RucEmpresa & "| Codigo: " & .Codigo & "| FechaPeticion: " & .FechaPeticion
            End With
        End If
        If oENPeticionEstadoComprobante IsNot Nothing Then
            parametros = "Ruc: " & oENPeticionEstadoComprobante.RucEmpresa & "| CantidadComprobantes: " & oENPeticionEstadoComprobante.CantidadComprobantes
        End If
        If oENPeticionConfirmacion IsNot Nothing Then
            ' Lists are logged by their count only, or as empty text when the list is Nothing.
            parametros = "Ruc: " & oENPeticionConfirmacion.RucEmpresa & "| ListaConfirmacionComprobante: " & If(oENPeticionConfirmacion.ListaConfirmacionComprobante Is Nothing, "", oENPeticionConfirmacion.ListaConfirmacionComprobante.Count.ToString())
        End If
        If oENComprobante IsNot Nothing Then
            parametros = "Comprobante  " & oENComprobante.Ruc & "-" & oENComprobante.TipoComprobante & "-" & oENComprobante.Serie & "-" & oENComprobante.Numero
        End If
        If oENComprobanteConsulta IsNot Nothing Then
            parametros = "Ruc: " & oENComprobanteConsulta.RucEmpresa & "| TipoConsulta: " & oENComprobanteConsulta.TipoConsulta
        End If
        If oENSRegistrarAdjunto IsNot Nothing Then
            With oENSRegistrarAdjunto
                parametros = "Ruc: " & .Ruc & "| TipoComprobante: " & .TipoComprobante & "| Serie: " & .Serie & "| Numero: " & .Numero & "| ListaAdjunto: " & If(.ListaAdjunto Is Nothing, "", .ListaAdjunto.Count.ToString())
            End With
        End If
        If oENPeticionComprobanteAdjunto IsNot Nothing Then
            With oENPeticionComprobanteAdjunto
                parametros = "Ruc: " & .Ruc & "| TipoPeticion: " & .TipoPeticion & "| Codigo: " & .Codigo & "| FechaConsulta: " & .FechaConsulta
            End With
        End If
        If oENPeticionAdjunto IsNot Nothing Then
            With oENPeticionAdjunto
                parametros = "RucEmisor: " & .RucEmisor & "| RucReceptor: " & .RucReceptor & "| TipoComprobante: " & .TipoComprobante & "| Serie: " & .Serie & "| Numero: " & .Numero & "| TipoPeticion: " & .TipoPeticion & "| Item: " & .Item
            End With
        End If
        If oENPeticionOtorgamiento IsNot Nothing Then
            parametros = "Ruc: " & oENPeticionOtorgamiento.RucEmpresa & "| ListaAdjunto: " & If(oENPeticionOtorgamiento.ENComprobanteOtorgar Is Nothing, "", oENPeticionOtorgamiento.ENComprobanteOtorgar.Count.ToString())
        End If
        If oENPeticionInformacionComprobante IsNot Nothing Then
            With oENPeticionInformacionComprobante
                parametros = "RucEmisor: " & .RucEmisor & "| TipoComprobante: " & .TipoComprobante & "| Serie: " & .Serie & "| Numero: " & .Numero
            End With
        End If
        If oGeneral IsNot Nothing Then
            ' This text is appended with no separator after any earlier text, and the "|
            ' TipoComprobante" part follows only when oENComprobante exists.
            If oGeneral.oENEmpresa IsNot Nothing Then parametros = parametros & "Ruc: " & oGeneral.oENEmpresa.Ruc
            If oGeneral.oENComprobante IsNot Nothing Then parametros = parametros & "| TipoComprobante:" & oGeneral.oENComprobante.TipoComprobante & "| Serie: " & oGeneral.oENComprobante.Serie & "-" & oGeneral.oENComprobante.Numero
        End If
        ' With no argument set, the result is just "Proceso Iniciado". Given an ENPeticion with
        ' Serie F001 and Numero 123, it ends in "…| Serie: F001| Numero: 123".
        Return "Proceso Iniciado" & If(parametros <> String.Empty, ", parámetros recibidos: " & parametros, "")
    End Function

End Class

Imports DLL_AccesoDatos
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports Libreria.XML.Facturacion.General
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net.Mail


Partial Public Class ValidationDocument

    ''' <summary>
    ''' Records a validation failure in ErrorList, which Validation later reads to build its
    ''' message, and also sends the message text to the error log.
    ''' </summary>
    Private Sub AddError(ByVal ErrorCode As String, ByVal ErrorEntity As String, ByVal ErrorLocation As String, ByVal ErrorMessage As String)

        Dim _ENError_ As New ENError_
        _ENError_ = New ENError_
        _ENError_.ErrorCode = ErrorCode
        _ENError_.ErrorEntity = ErrorEntity
        _ENError_.ErrorLocation = ErrorLocation
        _ENError_.ErrorMessage = ErrorMessage
        ErrorList.Add(_ENError_)

        log.Error(ErrorMessage)

    End Sub

    ''' <summary>
    ''' Returns True when GenerateMessage succeeds. Otherwise it returns False and fills Message
    ''' with each entry in ErrorList, each followed by a comma, so errors "A" and "B" give "Error
    ''' :A,B,".
    ''' </summary>
    Public Function Validation(ByVal objGeneral As Libreria.XML.Facturacion.General, ByRef Message As String, ByVal TipoDocumento As Libreria.XML.Facturacion.ModGeneral.TipoDocumento, ByVal Activos As DLL_EntidadNegocio.ENMaestrosActivos) As Boolean

        If GenerateMessage(objGeneral, TipoDocumento, Activos) = False Then

            Message = "Error :"
            Validation = False

            For Each item As ENError_ In ErrorList

                Message = Message & item.ErrorMessage & ","

            Next

        Else

            Validation = True

        End If

    End Function

    ''' <summary>
    ''' Decodes the Base64 input, decrypts it with TripleDES using a key and IV built by
    ''' TruncateHash, and reads the plaintext bytes as UTF-16 (Encoding.Unicode). Any failure, such
    ''' as bad Base64, bad padding or a wrong key, is caught and yields an empty string.
    ''' </summary>
    Function fstr_Desencriptar(ByVal CadenaCifrada As String) As String
        Dim Clave As String = "YOUR_DECRYPTION_KEY"
        Dim CadenaSClara As String = ""

        Dim objServiceProvider As New TripleDESCryptoServiceProvider

        Dim bCadCifrada As Byte()


        Try
            bCadCifrada = Convert.FromBase64String(CadenaCifrada)


            Dim ObjMemoryStream As New MemoryStream
            ' TripleDES defaults to a 192-bit key, so 24 bytes are requested and TruncateHash pads
            ' the 20-byte SHA-1 hash. The IV is hashed from a constant input, so every call uses
            ' the same IV, and it must match the one used to encrypt.
            objServiceProvider.Key = TruncateHash(Clave, objServiceProvider.KeySize \ 8)
            objServiceProvider.IV = TruncateHash("", objServiceProvider.BlockSize \ 8)

            Dim ObjCryptoStream As New CryptoStream(ObjMemoryStream, objServiceProvider.CreateDecryptor, CryptoStreamMode.Write)
            ObjCryptoStream.Write(bCadCifrada, 0, bCadCifrada.Length)
            ' FlushFinalBlock decrypts the last block and strips the padding. Without it the
            ' memory stream would lack the final bytes.
            ObjCryptoStream.FlushFinalBlock()
            CadenaSClara = System.Text.Encoding.Unicode.GetString(ObjMemoryStream.ToArray)
        Catch ex As Exception

        End Try
        Return CadenaSClara
    End Function


    ''' <summary>
    ''' Hashes the UTF-16 bytes of key with SHA-1 (20 bytes) and resizes the result to length. For
    ''' 24 it gives the hash plus four zero bytes; for 8 it gives the first eight hash bytes.
    ''' </summary>
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim SHA1 As New SHA1CryptoServiceProvider

        Dim KeyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim HashKey() As Byte = SHA1.ComputeHash(KeyBytes)
        ReDim Preserve HashKey(length - 1)
        Return HashKey
    End Function

    ''' <summary>
    ''' Checks Valor against the regular expression in the catalog row for Tipo. Only Proceso 1
    ''' loads a catalog; any other value falls through to the not-found message, appended to
    ''' whatever Mensaje already held. Returns 2 when valid, 0 when invalid or not in the catalog,
    ''' and 1 on an exception, with Mensaje replaced by the exception text.
    ''' </summary>
    Public Function ValidarDatosEstructura(ByVal Valor As String, ByVal Tipo As String, ByVal Proceso As Integer, ByRef Mensaje As String) As Integer
        Dim ListaEstructuras As DataTable
        Dim Estructura As String
        Dim objEstructuras As New DLL_AccesoDatos.ADMaestroGeneral
        ListaEstructuras = New DataTable
        Try
            Select Case Proceso.ToString
                Case "1"
                    ListaEstructuras = objEstructuras.Listar_TipoDocumento(Tipo)
                    Mensaje = "El Tipo de Documento "
                Case Else

            End Select
            If ListaEstructuras IsNot Nothing AndAlso ListaEstructuras.Columns.Count > 0 AndAlso ListaEstructuras.Rows.Count > 0 Then
                Estructura = ListaEstructuras.Rows(0).Item("Estructura").ToString()
                If Valor IsNot Nothing Then Valor = Valor.Trim
                ' For Tipo "1", the value "--" is accepted without checking the pattern.
                If Valor = "--" And Tipo = "1" Then
                    Return 2
                ElseIf fbol_ValidaExpresion(Estructura, Valor) Then
                    Return 2
                Else
                    Mensaje = Mensaje & ListaEstructuras.Rows(0).Item("Descripcion").ToString & " ingresado, no cumple con la estructura"
                    Return 0
                End If
            Else
                Mensaje = Mensaje & "no existe en el catalogo"
                Return 0
            End If

        Catch ex As Exception
            Mensaje = ex.Message.ToString
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Requires the first match to cover the whole string. For example, pattern \d{8} against
    ''' "123456789" matches "12345678", which differs from the input, so the result is False. A
    ''' Nothing strCadena makes Regex.Match throw.
    ''' </summary>
    Public Function fbol_ValidaExpresion(ByVal strExpresion As String, ByVal strCadena As String) As Boolean
        Dim objRegEx As New Regex(strExpresion, RegexOptions.Compiled)
        Dim objResult As Match = objRegEx.Match(strCadena)
        If objResult.Success And objResult.Value = strCadena Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Both lookups pass straight through to ADComprobante and return its DataTable unchanged.
    ''' </summary>
    Public Function Validar_Tipo_Plantilla(ByVal oENComprobante As Libreria.XML.Facturacion.ENComprobante) As DataTable
        Dim objADComprobante As New ADComprobante
        Dim dt As DataTable = objADComprobante.Validar_Tipo_Plantilla(oENComprobante)
        Return dt
    End Function
    Public Function Validar_Logo(ByVal Idempresa As Integer, ByVal CodigoLogo As String) As DataTable
        Dim objADComprobante As New ADComprobante
        Dim dt As DataTable = objADComprobante.Validar_Logo(Idempresa, CodigoLogo)
        Return dt
    End Function
    ''' <summary>
    ''' Extracts only the .xml entries (any case) of a zip into directorio. It returns the full path
    ''' of the last one written, or an empty string if none was found or an error came first.
    ''' </summary>
    Public Function Descomprimir(ByVal directorio As String, Optional ByVal zipFic As String = "") As String

        ''  Variables
        Dim zipStream As ZipInputStream = Nothing
        Dim zipEntry As ZipEntry
        Dim fileStream As FileStream = Nothing

        Dim archivoXML As String = String.Empty
        Try

            ' When zipFic is not a .zip name, including the empty default, the first .zip file
            ' listed in the directory is used. If there is none, the indexing throws and the catch
            ' returns an empty string.
            If Not zipFic.ToLower.EndsWith(".zip") Then
                zipFic = Path.GetFileName(Directory.GetFiles(If(directorio = "", ".", directorio), "*.zip")(0))
            End If

            If directorio = "" Then
                directorio = "." ''  Directorio en curso (extracción por defecto).
            End If

            ''  Creamos la instancia al stream que debe descomprimir.
            zipStream = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(directorio & "\" & zipFic))

            ''  Obtenemos el objeto del zip
            While True

                zipEntry = zipStream.GetNextEntry()

                ''  Controlamos que haya más entrada, si es null no hay mas elementos, en caso contrario,
                ''  continuamos descomprimiendo y guardando datos.
                If zipEntry Is Nothing Then
                    Exit While
                End If

                Dim directoryName As String
                Dim fileName As String
                Dim targetFile As String

                ''  Obtenemos el nombre del directorio.
                directoryName = directorio
                ' Path.GetFileName drops any folders inside the entry name, so every file lands
                ' directly in directorio and entries with the same name overwrite each other.
                fileName = Path.GetFileName(zipEntry.Name)

                ''  Nombre del archivo destino.
                targetFile = directoryName & "\" & fileName

                'Generar archivo XML'
                If Not Directory.Exists(targetFile) Then
                    If System.IO.Path.GetExtension(targetFile).ToString.ToUpper = ".XML" Then
                        archivoXML = targetFile
                        fileStream = Nothing
                        Try
                            fileStream = File.Create(targetFile)

                        Catch e As System.IO.DirectoryNotFoundException
                            ' If the target folder doesn't exist, it is created and the file
                            ' creation is retried once.
                            Dim rutaXML As String
                            rutaXML = System.IO.Path.GetDirectoryName(targetFile)
                            System.IO.Directory.CreateDirectory(rutaXML)
                            fileStream = File.Create(targetFile)
                        End Try

                        ' buff(2048) has 2049 elements. Each Read copies the current entry's
                        ' decompressed bytes until it returns 0 at the end of the entry.
                        Dim buff(2048) As Byte
                        Dim size As Integer

                        While True
                            size = zipStream.Read(buff, 0, buff.Length)
                            If size > 0 Then
                                fileStream.Write(buff, 0, size)
                            Else
                                Exit While
                            End If
                        End While

                        fileStream.Close()
                    End If

                End If


            End While

            zipStream.Close()

            Return archivoXML

        Catch ex As Exception
            ' Streams are closed here because the success path closes them only at its end. The
            ' returned path is whatever was last assigned before the failure.
            log.Error("Catch: " & ex.Message, ex)
            If fileStream IsNot Nothing Then fileStream.Close()
            If zipStream IsNot Nothing Then zipStream.Close()

            Return archivoXML
        End Try
    End Function
    ''' <summary>
    ''' Writes the bytes to ruta\nombrearchivo, replacing any existing file. Closing the
    ''' BinaryWriter also closes the FileStream under it.
    ''' </summary>
    Public Sub EscribirCarpetaArchivo(ByVal ruta As String, ByVal nombrearchivo As String, ByVal archivo_bytes As Byte())
        Dim xml_writer As New System.IO.FileStream(ruta & "\" & nombrearchivo, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        Dim binary_writer As New System.IO.BinaryWriter(xml_writer)
        Try
            binary_writer.Write(archivo_bytes)
        Finally
            binary_writer.Close()
        End Try
    End Sub

End Class

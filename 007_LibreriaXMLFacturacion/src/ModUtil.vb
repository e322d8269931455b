Imports System.IO
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports log4net
Imports System.Text.RegularExpressions

Module ModUtil
    ''' <summary>
    ''' Logger for this module; only Descomprimir writes to it, logging any failure before it
    ''' returns an empty string.
    ''' </summary>
    Dim log As ILog = LogManager.GetLogger(GetType(ModUtil))

    ''' <summary>
    ''' Encrypts a string with Triple DES and returns Base64 text. The string is first turned into
    ''' UTF-16 bytes, so fstr_Desencriptar must decode with the same encoding, key and IV to get the
    ''' text back.
    ''' </summary>
    Function fstr_Encriptar(ByVal cadenaDescifrada As String) As String

        Dim objDES As New TripleDESCryptoServiceProvider

        Try

            Dim byt() As Byte

            byt = System.Text.Encoding.Unicode.GetBytes(cadenaDescifrada)
            ' Key and IV come from TruncateHash of fixed strings. fstr_Desencriptar derives them
            ' the same way, so any change here must also be made there or old values will no
            ' longer decrypt.
            objDES.Key = TruncateHash("CLAVE_SECRETA_PLACEHOLDER", objDES.KeySize \ 8)
            objDES.IV = TruncateHash("", objDES.BlockSize \ 8)

            Dim msResultado As New MemoryStream

            Dim csfCrypto As New CryptoStream(msResultado, objDES.CreateEncryptor(), CryptoStreamMode.Write)
            csfCrypto.Write(byt, 0, byt.Length)
            ' FlushFinalBlock adds the padding and writes the last block into msResultado; reading
            ' the stream before this would give an incomplete ciphertext.
            csfCrypto.FlushFinalBlock()

            fstr_Encriptar = Convert.ToBase64String(msResultado.ToArray)

        Catch ex As Exception
            ' Any failure, including a Nothing input reaching GetBytes, comes back to the caller
            ' as a plain Exception with no message or inner exception.
            Throw New System.Exception
        End Try

    End Function

    ''' <summary>
    ''' Reverses fstr_Encriptar: Base64 decode, Triple DES decrypt with the same derived key and IV,
    ''' then UTF-16 decode. Unlike encryption, it never throws; any error gives Nothing.
    ''' </summary>
    Function fstr_Desencriptar(ByVal cadenaCifrada As String) As String
        Dim objDES As New TripleDESCryptoServiceProvider

        Try
            Dim byt() As Byte

            byt = Convert.FromBase64String(cadenaCifrada)
            Dim msResultado As New System.IO.MemoryStream
            objDES.Key = TruncateHash("CLAVE_SECRETA_PLACEHOLDER", objDES.KeySize \ 8)
            objDES.IV = TruncateHash("", objDES.BlockSize \ 8)

            Dim csfCrypto As New CryptoStream(msResultado, objDES.CreateDecryptor, CryptoStreamMode.Write)
            csfCrypto.Write(byt, 0, byt.Length)
            ' Padding is checked and stripped here, so a wrong key or altered ciphertext usually
            ' fails at this point and falls to the Catch.
            csfCrypto.FlushFinalBlock()

            Return System.Text.Encoding.Unicode.GetString(msResultado.ToArray)

        Catch ex As Exception
            ' Bad Base64, a Nothing input and decryption errors all end here, so callers must test
            ' the result for Nothing.
            fstr_Desencriptar = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes the files directly inside the folder but leaves subfolders and their contents alone.
    ''' A missing folder is not an error, but a failure on any file stops the loop and throws a
    ''' plain Exception.
    ''' </summary>
    Sub EliminarTodosArchivos(ByVal strDirectorio As String)
        Try
            If System.IO.Directory.Exists(strDirectorio) Then
                For Each strArchivo As String In System.IO.Directory.GetFiles(strDirectorio)
                    System.IO.File.Delete(strArchivo)
                Next
            End If

        Catch ex As Exception
            Throw New Exception
        End Try

    End Sub

    Sub EliminarArchivo(ByVal strFile As String)
        Try
            If System.IO.File.Exists(strFile) Then
                System.IO.File.Delete(strFile)
            End If

        Catch ex As Exception
            Throw New Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes strFile as one line of text to the path in strPath, replacing any existing file; the
    ''' second parameter is the content, not a file name.
    ''' </summary>
    Sub CrearArchivo(ByVal strPath As String, ByVal strFile As String)
        Try
            Dim fs As New StreamWriter(strPath)
            fs.WriteLine(strFile)
            fs.Flush()
            fs.Dispose()

        Catch ex As Exception
            Throw New Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a zip at strArchivoSalida that holds one entry with the whole input file, stored
    ''' under its bare file name.
    ''' </summary>
    Sub ComprimirUnArchivo(ByVal strArchivoEntrada As String, ByVal strArchivoSalida As String)

        Try

            Dim osZip As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(strArchivoSalida))
            ' SharpZipLib compression levels run from 0 to 9, so 9 asks for the strongest
            ' compression.
            osZip.SetLevel(9)

            Dim fs As FileStream = File.OpenRead(strArchivoEntrada)
            ' VB array bounds are upper indexes, so Length - 1 gives an array of exactly Length
            ' bytes; a 10-byte file gives longitud 9 and a 10-element buffer, and an empty file
            ' gives an empty array.
            Dim longitud As Integer = CType(fs.Length - 1, Integer)
            Dim buffer(longitud) As Byte
            fs.Read(buffer, 0, buffer.Length)

            ' Keeps only the text after the last backslash, so "C:\tmp\f.xml" becomes the entry
            ' name "f.xml" and no folders are stored in the zip.
            strArchivoEntrada = strArchivoEntrada.Substring(strArchivoEntrada.LastIndexOf("\", StringComparison.Ordinal) + 1)
            Dim entry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(strArchivoEntrada)
            entry.DateTime = DateTime.Now
            entry.Size = fs.Length
            fs.Close()

            osZip.PutNextEntry(entry)
            osZip.Write(buffer, 0, buffer.Length)
            ' Finish writes the zip central directory; without it the archive cannot be read.
            osZip.Finish()
            osZip.Flush()
            osZip.Close()

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Hashes the UTF-16 bytes of key with SHA-1 (20 bytes) and resizes the result to Length bytes.
    ''' With Triple DES defaults, the 192-bit key gives Length 24, so four zero bytes are appended,
    ''' and the 64-bit block gives Length 8, so the hash is cut down.
    ''' </summary>
    Private Function TruncateHash(ByVal key As String, ByVal Length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider

        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)
        ReDim Preserve hash(Length - 1)

        Return hash
    End Function

    ''' <summary>
    ''' Extracts every entry of strRutaZip\strNombreZip into strRutaZip, keeping the folder
    ''' structure of the archive. It returns False on any exception, leaving whatever was already
    ''' written in place.
    ''' </summary>
    Public Function p_DescomprimirZip(ByVal strRutaZip As String, ByVal strNombreZip As String) As Boolean
        Try
            Dim fsIn As New FileStream(strRutaZip & "\" & strNombreZip, FileMode.Open, FileAccess.Read)
            Dim zipInStream As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(fsIn)
            Dim entryIn As ICSharpCode.SharpZipLib.Zip.ZipEntry = zipInStream.GetNextEntry()
            Dim fsOut As FileStream
            Dim size As Integer
            Dim buffer() As Byte
            ' Adding the trailing backslash before GetFullPath makes the prefix test below match
            ' only paths inside the folder, not sibling folders whose names start the same way.
            Dim rutaBase As String = Path.GetFullPath(strRutaZip & "\")
            Dim rutaSalida As String
            While Not (entryIn Is Nothing)
                rutaSalida = Path.GetFullPath(strRutaZip & "\" & entryIn.Name)
                ' An entry whose name resolves outside strRutaZip, such as "..\x.txt", fails this
                ' test and is skipped silently.
                If rutaSalida.StartsWith(rutaBase, StringComparison.OrdinalIgnoreCase) Then
                    ' Creates the parent folder for every accepted entry. A directory entry only
                    ' gets its parent made here, since IsFile is false for it.
                    Directory.CreateDirectory(Path.GetDirectoryName(rutaSalida))
                    If entryIn.IsFile Then
                        fsOut = File.Create(rutaSalida)
                        ' ReDim with upper bound 2048 gives a 2049-byte buffer; each Read returns
                        ' 0 at the end of the current entry, which ends the copy loop.
                        ReDim buffer(2048)
                        size = zipInStream.Read(buffer, 0, buffer.Length)
                        While size > 0
                            fsOut.Write(buffer, 0, size)
                            size = zipInStream.Read(buffer, 0, buffer.Length)
                        End While
                        fsOut.Close()
                    End If
                End If
                entryIn = zipInStream.GetNextEntry
            End While
            zipInStream.Close()

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Extracts a zip into directorio and returns the full path of the last file written, or an
    ''' empty string on failure. An empty directorio means the current folder.
    ''' </summary>
    Function Descomprimir(directorio As String, Optional zipFic As String = "") As String
        Dim archivoDescomprimido As String = String.Empty

        Try
            ' When zipFic is empty or lacks ".zip", the first *.zip found in the folder is used;
            ' with none, indexing (0) throws and the Catch returns an empty string.
            If zipFic.ToLower.EndsWith(".zip") = False Then
                zipFic = System.IO.Path.GetFileName(System.IO.Directory.GetFiles(If(directorio = "", ".", directorio), "*.zip")(0))
            End If

            If directorio = "" Then
                directorio = "."
            End If

            Dim isoZIP As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(directorio + "\" + zipFic))
            Dim entrada As ICSharpCode.SharpZipLib.Zip.ZipEntry
            Dim ficSalida As System.IO.FileStream
            Dim directorioSalida As String
            Dim size As Integer
            Dim datosFicheroEntrada() As Byte
            Dim nombre As String

            While True
                entrada = isoZIP.GetNextEntry()

                If entrada IsNot Nothing Then
                    If entrada.IsDirectory Then Continue While
                    ' Only the file name of each entry is kept, so all files land directly in
                    ' directorio, and a later entry with the same name overwrites an earlier one.
                    nombre = System.IO.Path.GetFileName(entrada.Name)
                    directorioSalida = directorio + "\" + nombre
                    archivoDescomprimido = directorioSalida

                    ' If File.Create reports a missing folder, the folder is created and the call
                    ' is retried once. Any other error goes to the outer Catch.
                    Try
                        ficSalida = System.IO.File.Create(directorioSalida)
                    Catch ex As System.IO.DirectoryNotFoundException
                        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(directorioSalida))
                        ficSalida = System.IO.File.Create(directorioSalida)
                    End Try

                    ' New Byte(2048) also means upper bound 2048, so the buffer holds 2049 bytes.
                    datosFicheroEntrada = New Byte(2048) {}

                    While True
                        size = isoZIP.Read(datosFicheroEntrada, 0, datosFicheroEntrada.Length)
                        If size > 0 Then
                            ficSalida.Write(datosFicheroEntrada, 0, size)
                        Else
                            Exit While
                        End If
                    End While
                    ficSalida.Close()
                Else
                    Exit While
                End If
            End While

            isoZIP.Close()

            Return archivoDescomprimido

        Catch ex As Exception
            log.Error(ex.Message, ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns True for any string that is not blank after trimming. For example, "0" gives True,
    ''' while "   " and Nothing give False. The Val test only runs on blank text, and Val("") is 0.
    ''' </summary>
    Public Function p_ValidaNuloVacio(ByVal valor As String) As Boolean
        If IsDBNull(valor) Or valor Is Nothing Then
            Return False
        ElseIf valor.ToString.Trim.Length > 0 OrElse Val(valor.ToString) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same as p_ValidaNuloVacio but without the numeric test: True exactly when the trimmed text
    ''' is non-empty.
    ''' </summary>
    Public Function p_ValidaNuloVacio_Cadena(ByVal valor As String) As Boolean
        If IsDBNull(valor) Or valor Is Nothing Then
            Return False
        ElseIf valor.ToString.Trim.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Val reads the leading number with "." as the decimal point, whatever the culture. So
    ''' "12.5abc" gives True, "0", "-3" and "abc" give False, and Nothing makes ToString throw,
    ''' which the Catch turns into False.
    ''' </summary>
    Public Function p_ValidaMontos(ByVal valor As String) As Boolean
        Try
            If Val(valor.ToString()) > 0 Then
                p_ValidaMontos = True
            Else
                p_ValidaMontos = False
            End If
        Catch ex As Exception
            p_ValidaMontos = False
        End Try
    End Function

    ''' <summary>
    ''' writer is late-bound, so any object with a WriteElementString(name, value) method works,
    ''' such as an XmlWriter, and a missing method fails only at run time. strOpcion "M" marks a
    ''' mandatory field.
    ''' </summary>
    Public Sub p_WriteElementString(ByRef writer As Object, ByVal dt As String, ByVal localName As String, ByVal nombreCampo As String, Optional strOpcion As String = "")

        ' Mandatory mode: Nothing or blank text throws an Exception naming nombreCampo; otherwise
        ' the value is written untrimmed.
        If strOpcion = "M" Then
            If dt Is Nothing OrElse dt.ToString.Trim.Length = 0 Then
                Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
            Else
                Select Case dt.Trim
                    Case "" : Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")

                End Select
                writer.WriteElementString(localName, dt.ToString)

            End If
        Else
            ' Optional mode: Nothing or blank text writes nothing. The "%" is stripped before Val,
            ' so a value like "18%" would still count as numeric.
            If IsDBNull(dt) Or dt Is Nothing Then
                Exit Sub

            ElseIf dt.ToString.Trim.Length > 0 OrElse (Val(dt.ToString.Replace("%", "")) > 0) Then
                Select Case dt
                    Case ""
                        Exit Sub

                End Select
                writer.WriteElementString(localName, dt.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same contract as p_WriteElementString, except that optional values are written only when
    ''' non-blank, with no numeric test.
    ''' </summary>
    Public Sub p_WriteElementStringNulo(ByRef writer As Object, ByVal dt As String, ByVal localName As String, ByVal nombreCampo As String, Optional strOpcion As String = "")

        If strOpcion = "M" Then
            If dt.ToString.Trim.Length = 0 Then
                Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
            Else
                Select Case dt.Trim
                    Case "" : Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")

                End Select
                writer.WriteElementString(localName, dt.ToString)

            End If
        Else
            ' Optional branch: Nothing and whitespace-only strings produce no element.
            If IsDBNull(dt) Or dt Is Nothing Then
                Exit Sub

            ElseIf dt.ToString.Trim.Length > 0 Then
                Select Case dt
                    Case ""
                        Exit Sub

                End Select
                writer.WriteElementString(localName, dt.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds an attribute to the element the writer currently has open. For an XmlWriter, it must
    ''' come after WriteStartElement and before any content of that element.
    ''' </summary>
    Public Sub p_WriteAtributotString(ByRef writer As Object, ByVal dt As String, ByVal localName As String, ByVal nombreCampo As String, Optional strOpcion As String = "")

        If strOpcion = "M" Then
            If dt.ToString.Trim.Length = 0 Then
                Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
            Else
                Select Case dt
                    Case "" : Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")

                End Select
                ' The attribute value is written exactly as given, including any surrounding
                ' spaces.
                writer.WriteAttributeString(localName, dt.ToString)

            End If
        Else
            If IsDBNull(dt) Or dt Is Nothing Then
                Exit Sub
            ElseIf dt.ToString.Trim.Length > 0 OrElse Val(dt.ToString) > 0 Then
                Select Case dt
                    Case ""
                        Exit Sub
                End Select
                writer.WriteAttributeString(localName, dt.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes dt as text content of the element the writer currently has open, under the same
    ''' mandatory or optional rules as the element helpers.
    ''' </summary>
    Public Sub p_WriteValues(ByRef writer As Object, ByVal dt As String, ByVal nombreCampo As String, Optional strOpcion As String = "")
        If strOpcion = "M" Then
            If dt.ToString.Trim.Length = 0 Then
                Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
            Else
                Select Case dt
                    Case "" : Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
                End Select
                writer.WriteValue(dt.ToString)

            End If
        Else
            If IsDBNull(dt) Or dt Is Nothing Then
                Exit Sub
            End If

            If dt.ToString.Trim.Length > 0 OrElse Val(dt.ToString) > 0 Then
                Select Case dt
                    Case ""
                        Exit Sub

                End Select
                writer.WriteValue(dt.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same as p_WriteValues, but an optional value counts as present only when it is non-blank,
    ''' with no numeric test.
    ''' </summary>
    Public Sub p_WriteValuesT(ByRef writer As Object, ByVal dt As String, ByVal nombreCampo As String, Optional strOpcion As String = "")
        If strOpcion = "M" Then
            If dt.ToString.Trim.Length = 0 Then
                Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
            Else
                Select Case dt
                    Case "" : Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
                End Select
                writer.WriteValue(dt.ToString)

            End If
        Else
            If IsDBNull(dt) Or dt Is Nothing Then
                Exit Sub

            ElseIf dt.ToString.Trim.Length > 0 Then
                Select Case dt
                    Case ""
                        Exit Sub

                End Select
                writer.WriteValue(dt.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes dt inside a CDATA section of the current element, so characters such as "&lt;" and
    ''' "&amp;" are kept without escaping.
    ''' </summary>
    Public Sub p_WriteCData(ByRef writer As Object, ByVal dt As String, ByVal nombreCampo As String, Optional strOpcion As String = "")

        If strOpcion = "M" Then
            If dt.ToString.Trim.Length = 0 Then
                Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
            Else
                Select Case dt
                    Case "" : Throw New Exception("El campo " & nombreCampo & " debe ser obligatorio")
                End Select
                writer.WriteCData(dt.ToString)

            End If
        Else
            If IsDBNull(dt) Or dt Is Nothing Then
                Exit Sub

            ElseIf dt.ToString.Trim.Length > 0 OrElse Val(dt.ToString) > 0 Then
                Select Case dt
                    Case ""
                        Exit Sub

                End Select
                writer.WriteCData(dt.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Trims the value, then removes every line feed and carriage return. For example, " a\r\nb "
    ''' becomes "ab", and Nothing becomes "".
    ''' </summary>
    Public Function p_QuitarSaltoDeLinea(ByVal valor As String) As String
        p_QuitarSaltoDeLinea = If(valor IsNot Nothing, valor.Trim, "")
        p_QuitarSaltoDeLinea = Regex.Replace(p_QuitarSaltoDeLinea, "\n", "")
        p_QuitarSaltoDeLinea = Regex.Replace(p_QuitarSaltoDeLinea, "\r", "")
        ' By this point both characters are already gone, so this pattern finds nothing more to
        ' replace.
        p_QuitarSaltoDeLinea = Regex.Replace(p_QuitarSaltoDeLinea, "\r\n", "")
    End Function

    ''' <summary>
    ''' Genera el factor de un IGV, ISC OTROS
    ''' </summary>
    Public Function GenerarFactor(ByVal numero As Double) As String
        ' Turns a percentage into a factor; 18 gives 0.18 and 18.5 gives 0.185.
        Dim factor As Double = numero / 100
        ' The "#0.#####" format already rounds to at most five decimals, so the text checked below
        ' never has more than five digits after the separator.
        Dim valor As String = DoubleToString(factor)
        Dim simbolo As String = "."
        ' ToString uses the current culture. Where the decimal separator is a comma, no "." is
        ' found, and the Else branch formats the value with the same pattern.
        If valor.Contains(simbolo) Then
            Dim decimales() As String = valor.Split(CChar(simbolo))
            Dim parteDecimal As String = decimales(1)
            If parteDecimal.Length > 5 Then
                Return DoubleToString(factor)
            Else
                ' Math.Round with no mode uses round-half-to-even before formatting, while the
                ' format string alone rounds midpoints away from zero, so the two branches can
                ' differ at the fifth decimal.
                Return Math.Round(factor, 5).ToString("#0.#####")
            End If
        Else
            Return Math.Round(factor, 5).ToString("#0.#####")
        End If
    End Function

    ''' <summary>
    ''' Formats with up to five decimals and no trailing zeros, using the current culture: 0.18
    ''' gives "0.18", and 1 gives "1".
    ''' </summary>
    Private Function DoubleToString(ByVal numero As Double) As String
        Return numero.ToString("#0.#####")
    End Function

End Module

' Looks up a stored voucher record through the data-access layer and turns its first row into a
' response with a status, a description and, when there is a file, a file name and XML bytes.
' ConsultarXmlComprobante picks the branch from TipoConsulta. "XCE" returns the stored XML. "RCE"
' returns the stored reply, either as plain XML or as a zip that is unpacked in the folder given
' by RutaProcesaOk. The zip helpers write and delete temporary files in that folder, so two calls
' with the same folder and file name at the same time would collide.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports DLL_EntidadNegocio.ConsultarXML
Imports System.Text
Imports System.IO
Public Class LNConsultarXmlComprobante
    ''' <summary>
    ''' The caller always gets a response rather than an exception. A Nothing table keeps the
    ''' generic error text, an empty table gives a "not found" message, and any exception becomes
    ''' Resultado False with the exception message. Only the first row is read.
    ''' </summary>
    Public Function ConsultarXmlComprobante(ByVal objEntidadSolicitud As ENSConsultarXMLComprobante, RutaProcesaOk As String) As ENRConsultarXMLComprobante
        Dim objDa As New ADConsultarXmlComprobante
        Dim objEntidadRespuesta As New ENRConsultarXMLComprobante
        Try

            With objEntidadRespuesta
                .Resultado = False
                .Descripcion = "Ocurrio un error al obtener las respuestas"
            End With

            Dim dt As DataTable
            dt = objDa.ConsultarXmlComprobante(objEntidadSolicitud)
            If dt Is Nothing Then
                Return objEntidadRespuesta
            End If
            
            ' A fresh response replaces the preset error, so only the RCE and XCE branches set the
            ' description. For any other TipoConsulta, Resultado becomes True and Descripcion is
            ' whatever the new instance holds.
            objEntidadRespuesta = New ENRConsultarXMLComprobante
            If dt.Rows.Count = 0 Then
                With objEntidadRespuesta
                    .Resultado = False
                    .Descripcion = "No existe los datos del comprobante ingresado"
                End With
            Else
                With objEntidadRespuesta
                    .Resultado = True
                    If objEntidadSolicitud.TipoConsulta = "RCE" Then
                        ' For RCE, a CodigoRespuesta of "-" sets Resultado False, but the stored
                        ' description is still returned.
                        If dt.Rows(0).Item("CodigoRespuesta").ToString = "-" Then
                            .Resultado = False
                        End If
                        .Descripcion = dt.Rows(0).Item("DescripcionRespuesta").ToString
                    ElseIf objEntidadSolicitud.TipoConsulta = "XCE" Then
                        .Descripcion = "Se genero correctamente el archivo Xml"
                        .NombreXML = dt.Rows(0).Item("NombreArchivo").ToString
                        .Resultado = True
                    End If

                    ' A DBNull cell converts to an empty string, so this branch runs only when
                    ' Archivo holds a value. A byte array converts to its type name, which is
                    ' never empty.
                    If dt.Rows(0).Item("Archivo").ToString.Trim.Length() > 0 Then
                        If objEntidadSolicitud.TipoConsulta = "XCE" Then
                            .NombreXML = dt.Rows(0).Item("NombreArchivo").ToString
                            .ArchivoXML = CType(dt.Rows(0).Item("Archivo"), Byte())
                            .ArchivoXML = GenerarXmlBytes(.ArchivoXML)
                        End If

                        If objEntidadSolicitud.TipoConsulta = "RCE" Then
                            ' With code "2" the stored bytes are read as plain XML text, and any
                            ' other code treats them as a zip archive. Both branches prefix the
                            ' name, so "A.xml" becomes "R-A.xml".
                            If dt.Rows(0).Item("CodigoRespuesta").ToString() = "2" Then
                                .NombreXML = "R-" & dt.Rows(0).Item("NombreArchivo").ToString
                                .ArchivoXML = CType(dt.Rows(0).Item("Archivo"), Byte())
                                .ArchivoXML = GenerarXmlBytesRespuesta(.ArchivoXML)
                            Else
                                Dim libreria As New ValidationDocument
                                .NombreXML = "R-" & dt.Rows(0).Item("NombreArchivo").ToString()
                                .ArchivoXML = CType(dt.Rows(0).Item("Archivo"), Byte())
                                ' If unpacking fails the exception reaches the Catch below,
                                ' which sets Resultado False.
                                .ArchivoXML = GenerarXmlDesdeZipRespuesta(.NombreXML, RutaProcesaOk, .ArchivoXML)
                            End If
                        End If

                    End If
                End With
            End If

        Catch ex As Exception
            With objEntidadRespuesta
                .Resultado = False
                .Descripcion = ex.Message.ToString
            End With
        End Try
        Return objEntidadRespuesta
    End Function

    ''' <summary>
    ''' Decodes the bytes with the reader's default UTF-8 and byte-order-mark detection, removes
    ''' null characters and surrounding whitespace, then re-encodes as UTF-8; GetBytes adds no byte
    ''' order mark. For example, "&lt;a/&gt;" followed by two null bytes comes back as "&lt;a/&gt;".
    ''' The encoder's second argument makes GetBytes throw on invalid surrogates instead of
    ''' substituting them.
    ''' </summary>
    Private Function GenerarXmlBytes(archivoXml As Byte()) As Byte()
        Dim utf8 As System.Text.Encoding = New System.Text.UTF8Encoding(True, True)
        'convertimos los bytes a strings
        Dim guardarXml As Stream = New MemoryStream(archivoXml)
        Dim streamReader As New StreamReader(guardarXml)
        Dim contenidoArchivo = streamReader.ReadToEnd().Trim
        'Eliminar char \0 al final de la cadena 
        Dim sRet As String = contenidoArchivo.Replace(vbNullChar, "").Trim
        ' Trim does not count the null character as whitespace, which is why the Replace runs
        ' first. The Replace removes nulls anywhere in the text, not only at the end.
        sRet = sRet.Trim
        'convertimos la cadena a bytes
        Return utf8.GetBytes(sRet)

    End Function
    ''' <summary>
    ''' Follows the same steps as GenerarXmlBytes but names UTF-8 as the reader's encoding; a byte
    ''' order mark in the input still decides the decoding.
    ''' </summary>
    Private Function GenerarXmlBytesRespuesta(archivoXml As Byte()) As Byte()
        Dim utf8 As System.Text.Encoding = New System.Text.UTF8Encoding(True, True)
        'convertimos los bytes a strings
        Dim guardarXml As Stream = New MemoryStream(archivoXml)
        Dim streamReader As New StreamReader(guardarXml, System.Text.Encoding.UTF8)
        Dim contenidoArchivo = streamReader.ReadToEnd().Trim
        'Eliminar char \0 al final de la cadena 
        Dim sRet As String = contenidoArchivo.Replace(vbNullChar, "").Trim
        sRet = sRet.Trim
        'convertimos la cadena a bytes
        Return utf8.GetBytes(sRet)

    End Function
    ''' <summary>
    ''' Writes the bytes as a zip, unpacks it, and returns the extracted XML file's raw bytes,
    ''' without removing null characters. Any exception is swallowed, the result is then Nothing,
    ''' and files already written stay in the folder.
    ''' </summary>
    Private Function GenerarXmlDesdeZip(nombreArchivoZip As String, rutaProcesaOk As String, archivo As Byte()) As Byte()
        Dim bytesXml As Byte() = Nothing
        Try
            ' Replace changes every ".xml" in the name, not only the extension.
            Dim nombreZip As String = nombreArchivoZip.Replace(".xml", ".zip")
            Dim libreria As New ValidationDocument
            libreria.EscribirCarpetaArchivo(rutaProcesaOk, nombreZip, archivo)
            libreria.Descomprimir(rutaProcesaOk, nombreZip)
            If (File.Exists(rutaProcesaOk & "\" & nombreZip)) Then
                File.Delete(rutaProcesaOk & "\" & nombreZip)
            End If
            Dim infoFile As System.IO.FileInfo = New System.IO.FileInfo(rutaProcesaOk & "\" & nombreZip.Replace(".zip", ".xml"))
            Dim largoArchivo As Long = infoFile.Length
            Dim patharchivo As String = rutaProcesaOk & "\" & nombreZip
            Dim fstream As FileStream = New FileStream(rutaProcesaOk & "\" & nombreZip.Replace(".zip", ".xml"), FileMode.Open, FileAccess.Read)
            Dim breader As BinaryReader = New BinaryReader(fstream)
            ' The FileInfo length is cast to Integer so ReadBytes reads the whole file at once.
            Dim bytes As Byte() = breader.ReadBytes(CInt(largoArchivo))
            bytesXml = bytes
            fstream.Dispose()
            If (File.Exists(rutaProcesaOk & "\" & nombreZip.Replace(".zip", ".xml"))) Then
                File.Delete(rutaProcesaOk & "\" & nombreZip.Replace(".zip", ".xml"))
            End If
        Catch ex As Exception

        End Try
        Return bytesXml
    End Function

    ''' <summary>
    ''' The zip entry must be named like the archive with ".xml". For "R-A.xml", the files are
    ''' "R-A.zip", extracted "R-A.xml" and rewritten "RR-A.xml", and all three are deleted on
    ''' success. Any exception is rethrown, and files already written stay in rutaProcesaOk.
    ''' </summary>
    Private Function GenerarXmlDesdeZipRespuesta(nombreArchivoZip As String, rutaProcesaOk As String, archivo As Byte()) As Byte()
        Dim bytesXml As Byte() = Nothing
        Try
            Dim nombreZip As String = nombreArchivoZip.Replace(".xml", ".zip")
            Dim libreria As New ValidationDocument
            libreria.EscribirCarpetaArchivo(rutaProcesaOk, nombreZip, archivo)
            libreria.Descomprimir(rutaProcesaOk, nombreZip)
            If (File.Exists(rutaProcesaOk & "\" & nombreZip)) Then
                File.Delete(rutaProcesaOk & "\" & nombreZip)
            End If

            Dim contenidoXml As String = ""
            Dim sr As StreamReader = New StreamReader((rutaProcesaOk & "\" & nombreZip.Replace(".zip", ".xml")), System.Text.Encoding.UTF8)
            contenidoXml = sr.ReadToEnd()
            ' Null characters are removed and the text is trimmed before it is written back out.
            contenidoXml = contenidoXml.Replace(vbNullChar, "").Trim
            sr.Dispose()

            Dim nombreNuevoArchivo As String = rutaProcesaOk & "\R" & nombreZip.Replace(".zip", ".xml")
            ' WriteAllText with Encoding.UTF8 writes a byte order mark, so the bytes read back and
            ' returned begin with it, unlike the bytes from GenerarXmlBytesRespuesta.
            System.IO.File.WriteAllText(nombreNuevoArchivo, contenidoXml, System.Text.Encoding.UTF8)

            Dim infoFile As System.IO.FileInfo = New System.IO.FileInfo(nombreNuevoArchivo)
            Dim largoArchivo As Long = infoFile.Length
            Dim patharchivo As String = nombreNuevoArchivo
            Dim fstream As FileStream = New FileStream(nombreNuevoArchivo, FileMode.Open, FileAccess.Read)
            ' ReadBytes returns raw bytes, so the encoding given to BinaryReader has no effect on
            ' the result.
            Dim breader As BinaryReader = New BinaryReader(fstream, System.Text.Encoding.UTF8)
            ' CInt throws for files over Integer.MaxValue bytes. The Catch then rethrows it.
            Dim bytes As Byte() = breader.ReadBytes(CInt(largoArchivo))
            bytesXml = bytes
            fstream.Dispose()

            If (File.Exists(rutaProcesaOk & "\" & nombreZip.Replace(".zip", ".xml"))) Then
                File.Delete(rutaProcesaOk & "\" & nombreZip.Replace(".zip", ".xml"))
            End If
            If (File.Exists(nombreNuevoArchivo)) Then
                File.Delete(nombreNuevoArchivo)
            End If
        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace for the caller's Catch.
            Throw
        End Try
        Return bytesXml
    End Function
End Class

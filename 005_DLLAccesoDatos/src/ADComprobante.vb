' Data access for electronic receipts (comprobantes), built on SQL Server stored procedures. Most
' methods copy fields from an entity into a new SqlCommand's parameter list and hand it to
' ADMetodosADO with a procedure name. Lookups that fail log the error and rethrow. The
' registration methods take a caller's connection and transaction, and return Nothing when they
' fail. A separate shared path loads settings: CargarClase reads an XML file, decrypts the first
' row of each of its tables with the TripleDES helpers, and copies the connection fields into an
' ENxmlFACT. AsignarConfiguracion then fills that object's paths and options from configuration
' rows through VerificarDatos.
Imports Libreria.XML.Facturacion
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.text
Imports System.IO

Public Class ADComprobante
    ''' <summary>
    ''' Instance-level ENxmlFACT objects created with each ADComprobante. The shared configuration
    ''' methods below take their ENxmlFACT as an argument and do not read these fields.
    ''' </summary>
    Public ParamConf As New ENxmlFACT
    Public oENxmlFACT As New ENxmlFACT

    ''' <summary>
    ''' Per-type log4net logger. It is an instance field, so only instance methods use it. The
    ''' shared methods report problems through their Boolean results and ByRef message strings
    ''' instead.
    ''' </summary>
    Private log As log4net.ILog = log4net.LogManager.GetLogger(GetType(ADComprobante))

    ''' <summary>
    ''' Loads connection and configuration settings into oENConfigXml and returns True only when the
    ''' whole chain succeeds. Cadena is written only when an exception is caught. A missing file, a
    ''' failed decryption or a False from AsignarConfiguracion returns False and leaves Cadena as
    ''' the caller passed it. The msgError text from AsignarConfiguracion is not copied into Cadena.
    ''' </summary>
    Public Shared Function CargarClase(ByVal oENConfigXml As ENxmlFACT, ByRef Cadena As String) As Boolean
        Dim Clase As String = "ADComprobante"
        Dim objDatos As DataSet
        Try

            ' Without the file there is nothing to decrypt, so the method falls through to Return
            ' False with no message.
            If File.Exists(oENConfigXml.RutaXml) Then
                objDatos = New DataSet
                objDatos.ReadXml(oENConfigXml.RutaXml)

                ' The values in the file are stored encrypted. Decryption replaces the first row
                ' of every table in place, so the CStr reads below see plain text. If any single
                ' cell fails to decrypt, the whole load stops here.
                If Not DesencriptarDatos_DataSet(objDatos) Then Return False

                ' DesencriptarDatos_DataSet has already returned False for a DataSet with no
                ' tables, so reaching this point means at least one table exists. Table 0 must
                ' also hold a row, or the Rows(0) reads below throw and end in the Catch with the
                ' message in Cadena.
                If objDatos.Tables.Count > 0 Then

                    With oENConfigXml
                        ' Only row 0 of table 0 is read. A missing column named Servidor,
                        ' BaseDatos, Usuario or Contrasenia raises an exception that is reported
                        ' through Cadena.
                        .Servidor = CStr(objDatos.Tables(0).Rows(0).Item("Servidor"))
                        .BaseDatos = CStr(objDatos.Tables(0).Rows(0).Item("BaseDatos"))
                        .Usuario = CStr(objDatos.Tables(0).Rows(0).Item("Usuario"))
                        .Contrasenia = CStr(objDatos.Tables(0).Rows(0).Item("Contrasenia"))
                    End With
                    Dim oLNxmlFACT As New LNxmlFACT

                    ' ObtenerConfiguracion runs twice. The first call sees only the four
                    ' connection fields set above. The second call runs after AsignarConfiguracion
                    ' has filled the paths and options, so it sees the completed object.
                    oLNxmlFACT.ObtenerConfiguracion(oENConfigXml)
                    Dim msgError As String = ""
                    ' The "ALL" key is passed unchanged to ADSeguridad.ListarConfiguracion inside
                    ' AsignarConfiguracion. Any missing required configuration code makes the
                    ' whole load return False.
                    If Not AsignarConfiguracion("ALL", oENConfigXml, msgError) Then Return False
                    oLNxmlFACT.ObtenerConfiguracion(oENConfigXml)
                    Return True
                End If
            End If

            Return False

        Catch ex As Exception
            ' Only the exception message is kept. The stack trace is not logged here, because a
            ' shared method cannot reach the instance logger.
            Cadena = "Error: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the directory, including any missing parent folders, if it does not exist yet.
    ''' Errors are logged and swallowed, so the caller cannot tell from this call whether the path
    ''' now exists.
    ''' </summary>
    Public Sub ValidaExisteCreaRuta(ByVal Direccion As String)
        Try
            If Not (Directory.Exists(Direccion)) Then
                Directory.CreateDirectory(Direccion)
                log.Info("Se creo la ruta correctamente : " & Direccion)
            End If
        Catch ex As Exception
            log.Error(ex.Message.ToString(), ex)

        End Try
    End Sub


    ''' <summary>
    ''' Lists the stored XML for one receipt, identified by company id, type, series and number.
    ''' Fixed VarChar sizes mean ADO.NET sends at most 2, 6 and 20 characters; a longer Serie or
    ''' Numero is cut to that length before it reaches the procedure.
    ''' </summary>
    Public Function ListarXML(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = oENComprobante.IdEmpresa
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_ObtenerListarXML_lst", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            ' The error is rethrown as a plain Exception that carries only the message. Callers
            ' therefore cannot catch SqlException or read the original stack trace; the full
            ' exception is only in the log. The other lookup methods follow the same pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Checks whether a receipt is already registered. Unlike ListarXML, the issuer is identified
    ''' by its 11-character Ruc rather than by IdEmpresa.
    ''' </summary>
    Public Function ValidaRegistro(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = oENComprobante.Ruc
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_Comprobante_ValidarRegistro", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks one tracking record, by IdSeguimiento, as having had its XML obtained. The result of
    ''' ExecuteNonQuery is discarded. The method returns True whenever no exception occurs and never
    ''' returns False, because failures are thrown.
    ''' </summary>
    Public Function ActualizarObtencionXML(ByVal oENComprobante As ENComprobante) As Boolean
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@IdSeguimiento", SqlDbType.Int)).Value = oENComprobante.IdSeguimiento
        End With
        Try

            Call ADMetodosADO.ExecuteNonQuery("Facturacion.usp_ObtencionXML_upd", oSqlCmd)
            Return True

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Validates a referenced receipt against both issuer and receiver. RucReceptora is allowed up
    ''' to 15 characters while the issuer Ruc is capped at 11, so longer identity documents can be
    ''' passed for the receiver.
    ''' </summary>
    Public Function ValidarAceptacionComprobanteReferencia(ByVal oENComprobante As ENComprobante, ByVal RucReceptora As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = oENComprobante.Ruc
            .Add(New SqlParameter("@RucReceptora", SqlDbType.VarChar, 15)).Value = RucReceptora
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_Validar_Comprobante_Notas", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored status of one receipt. It takes the same four keys, with the same sizes,
    ''' as ValidaRegistro, but calls a different procedure.
    ''' </summary>
    Public Function Obtener_EstadoComprobante(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = oENComprobante.Ruc
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_Obtener_EstadoComprobante", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Validates a note's referenced receipt for a company and currency. Serie and Numero are
    ''' capped at 4 and 8 characters here, against 6 and 20 in ValidaRegistro. For example, a Numero
    ''' of "123456789" reaches the procedure as "12345678".
    ''' </summary>
    Public Function ValidarComprobanteReferencia(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = oENComprobante.IdEmpresa
            .Add(New SqlParameter("@Moneda", SqlDbType.VarChar, 10)).Value = oENComprobante.Moneda
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_Validar_Nota", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the status of a referenced receipt and returns whatever ADMetodosADO.ExecuteNonQuery
    ''' returns for the procedure.
    ''' </summary>
    Public Function ActualizarEstadoComRef(ByVal oENComprobante As ENComprobante) As Integer
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 20)).Value = oENComprobante.TipoComprobante
            ' IdEmpresa is declared as VarChar(20) here, so ADO.NET sends the integer id converted
            ' to text. TipoComprobante is likewise widened to 20 characters.
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.VarChar, 20)).Value = oENComprobante.IdEmpresa
        End With

        Try

            Return ADMetodosADO.ExecuteNonQuery("[Facturacion].[usp_ComprobanteRef_upd_Estado]", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Decrypts, in place, the first row of every table that has rows. Tables with no rows are
    ''' skipped. It returns False for Nothing or for a DataSet with no tables, and as soon as any
    ''' cell fails to decrypt. Cells already replaced before that failure stay decrypted, so a False
    ''' result can leave the DataSet partly changed.
    ''' </summary>
    Public Shared Function DesencriptarDatos_DataSet(ByRef dt As DataSet) As Boolean
        If dt Is Nothing Then : Return False : End If
        If dt.Tables.Count < 1 Then : Return False : End If

        For i = 0 To dt.Tables.Count - 1
            ' Only Rows(0) of each table is processed. Rows after the first keep their stored,
            ' encrypted text.
            If dt.Tables(i) Is Nothing OrElse dt.Tables(i).Rows.Count < 1 Then : Continue For : End If

            For j As Integer = 0 To dt.Tables(i).Columns.Count - 1
                ' Each cell is decrypted twice: once to test for failure and once for the value
                ' written back. A Nothing result from fstr_Desencriptar ends the whole method with
                ' False.
                If fstr_Desencriptar(dt.Tables(i).Rows(0).Item(j).ToString) Is Nothing Then : Return False : End If
                Dim cad As String = fstr_Desencriptar(dt.Tables(i).Rows(0).Item(j).ToString)
                dt.Tables(i).Rows(0).Item(j) = cad
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reverses fstr_Encriptar. The cell text is Base64-decoded, then run through TripleDES with
    ''' the default CBC mode and PKCS7 padding. The key is 24 bytes and the IV 8 bytes, both made by
    ''' TruncateHash. The plain bytes are read back as UTF-16 (Encoding.Unicode). Any failure
    ''' returns Nothing rather than throwing: text that is not Base64, a length that is not a
    ''' multiple of 8, or bad padding.
    ''' </summary>
    Private Shared Function fstr_Desencriptar(ByVal CadenaCifrada As String) As String
        Dim sClave As String = "<CLAVE_CIFRADO>"
        Dim sCadenaDecifrada As String = Nothing
        Dim des As New TripleDESCryptoServiceProvider

        Try
            ' Declara el byte[] que almacenará la cadena cifrada
            Dim baCadenaCifrada As Byte() = Convert.FromBase64String(CadenaCifrada)
            ' Declara el MemoryStream en el que se almacenarán los datos descifrados
            Dim Stream As New MemoryStream

            ' Prepara la clave secreta.
            des.Key = TruncateHash(sClave, des.KeySize \ 8)
            ' Prepara el vector de inicialización.
            des.IV = TruncateHash("", des.BlockSize \ 8)

            ' Se prepara el objeto criptográfico
            Dim Flujo As New CryptoStream(Stream, _
                des.CreateDecryptor(), CryptoStreamMode.Write)

            Flujo.Write(baCadenaCifrada, 0, baCadenaCifrada.Length)
            ' FlushFinalBlock processes the last block and checks its padding. Without it the tail
            ' of the data would stay in the CryptoStream and the result would be short. A wrong
            ' key or corrupted data usually surfaces here as a CryptographicException, which the
            ' Catch turns into Nothing.
            Flujo.FlushFinalBlock()

            ' Decifra los datos y los vuelca a una cadena
            'convierte los datos de un array de bytes anativo al programador
            'con el flag unicode
            sCadenaDecifrada = System.Text.Encoding.Unicode.GetString(Stream.ToArray())
            Return sCadenaDecifrada
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Encrypts a string into Base64 with the same key and IV as fstr_Desencriptar, so its output
    ''' round-trips through that method. Worked size: "abc" becomes 6 UTF-16 bytes, PKCS7 pads them
    ''' to one 8-byte block, and Base64 turns that into 12 characters. "abcd" is exactly 8 bytes, so
    ''' a full extra padding block is added, giving 16 bytes and 24 Base64 characters.
    ''' </summary>
    Private Shared Function fstr_Encriptar(ByVal CadenaDescifrada As String) As String
        ' Define la clave empleada para cifrar la cadena
        Dim sClave As String = "<CLAVE_CIFRADO>"
        Dim baCadenaDecifrada As Byte()
        Dim sCadenaCifrada As String = Nothing
        Dim des As New TripleDESCryptoServiceProvider

        Try
            'convierte los datos de un array de bytes anativo al programador
            'con el flag unicode
            baCadenaDecifrada = System.Text.Encoding.Unicode.GetBytes(CadenaDescifrada)


            ' Prepara la clave secreta.
            des.Key = TruncateHash(sClave, des.KeySize \ 8)
            ' Prepara el vector de inicialización.
            des.IV = TruncateHash("", des.BlockSize \ 8)

            ' Declara el MemoryStream en el que se almacenarán los datos cifrados
            Dim Stream As New MemoryStream
            ' Se prepara el objeto criptográfico
            Dim Flujo As New CryptoStream(Stream, _
                des.CreateEncryptor(), CryptoStreamMode.Write)

            ' Cifra el texto en array de bytes y lo guarda en el stream
            Flujo.Write(baCadenaDecifrada, 0, baCadenaDecifrada.Length)
            ' Without FlushFinalBlock the final padded block would never be written to Stream, and
            ' ToArray would return incomplete ciphertext.
            Flujo.FlushFinalBlock()
            ' Para volcar el contenido del stream a una cadena
            sCadenaCifrada = Convert.ToBase64String(Stream.ToArray())

            Return sCadenaCifrada

        Catch
            ' Any failure yields Nothing. A Nothing input, for example, makes GetBytes throw, so
            ' the method returns Nothing instead.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Public entry point for encryption, used to produce values that DesencriptarDatos_DataSet can
    ''' later read back. It returns Nothing on failure, like fstr_Encriptar.
    ''' </summary>
    Public Shared Function f_Encriptar(ByVal Cadena As String) As String
        Return fstr_Encriptar(Cadena)
    End Function

    ''' <summary>
    ''' Derives fixed-length key material from text. The string is encoded as UTF-16, hashed with
    ''' SHA-1 into 20 bytes, and the array is resized to length. For the 24-byte TripleDES key, the
    ''' 20 hash bytes are kept and 4 zero bytes are appended. For the 8-byte IV, only the first 8
    ''' hash bytes are kept. The same input always gives the same bytes.
    ''' </summary>
    Private Shared Function TruncateHash(ByVal key As String, _
        ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider

        ' Cambia la cadena empleada para generar el Hash a un array de bytes.
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' ReDim Preserve both truncates and extends. Extending fills the new slots with 0. A
        ' length of 0 leaves an empty array.
        ReDim Preserve hash(length - 1)
        Return hash

    End Function

    ''' <summary>
    ''' Looks up a receipt's internal id. It uses the narrower 4/8-character Serie and Numero sizes
    ''' and the integer IdEmpresa.
    ''' </summary>
    Public Function ObtenerIdComprobante(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = oENComprobante.IdEmpresa
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_ObtenerIdComprobante_lst", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function ObternerPDF(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@IdComprobante", SqlDbType.Int)).Value = oENComprobante.IdComprobante
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@TipoObtencion", SqlDbType.Int)).Value = oENComprobante.OpcionBuscar
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_ComprobanteObtenerRepresentacion_lst", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Registers the grant date for a receipt. The company id comes from the separate IdEmpresa
    ''' argument rather than from the entity, and TipoComprobante may be up to 10 characters here.
    ''' </summary>
    Public Function OtorgarComprobante(ByVal oENComprobante As DLL_EntidadNegocio.ENComprobanteOtorgar, ByVal IdEmpresa As Integer) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 10)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@FechaOtorgamiento", SqlDbType.DateTime)).Value = oENComprobante.FechaOtorgamiento
        End With

        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_comprobanteOtorgar_ins", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Checks a receipt's status before it is granted. The Short company id is widened into an Int
    ''' parameter. It calls the same procedure, with the same four parameters, as
    ''' ComprobanteValidarEstado.
    ''' </summary>
    Public Function ValidarEstadoComprobante(ByVal oENComprobante As DLL_EntidadNegocio.ENComprobanteOtorgar, ByVal IdEmpresa As Short) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
        End With

        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_ComprobanteValidarEstado_lst", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same query as ValidarEstadoComprobante, but it reads its keys, including IdEmpresa, from an
    ''' ENComprobante.
    ''' </summary>
    Public Function ComprobanteValidarEstado(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoComprobante
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = oENComprobante.IdEmpresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_ComprobanteValidarEstado_lst", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Function Validar_Tipo_Plantilla(ByVal oENComprobante As ENComprobante) As DataTable
        Dim oSqlCmd As New SqlCommand

        With oSqlCmd.Parameters
            .Add(New SqlParameter("@valor", SqlDbType.VarChar, 10)).Value = oENComprobante.TipoPlantilla
        End With
        Try

            Return ADMetodosADO.FillDataTable("Facturacion.usp_valida_Tipo_plantilla", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Checks that a logo code of at most 3 characters is registered for the given company.
    ''' </summary>
    Public Function Validar_Logo(ByVal Idempresa As Integer, ByVal CodigoLogo As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Idempresa", SqlDbType.Int)).Value = Idempresa
            .Add(New SqlParameter("@CodigoLogo", SqlDbType.VarChar, 3)).Value = CodigoLogo
        End With
        Try
            Return ADMetodosADO.FillDataTable("MAESTRO.USP_ValidaLogo", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads a configuration entry by its code through the Seguridad schema procedure.
    ''' </summary>
    Public Function RutaMapeoSoap(ByVal Codigo As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Codigo", SqlDbType.VarChar, 20)).Value = Codigo
        End With
        Try
            Return ADMetodosADO.FillDataTable("Seguridad.uspMostrarConfiguracion", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks the mapping records for an issuer identified by its 11-character Ruc.
    ''' </summary>
    Public Function ValidarRegistroMapeo(ByVal RucEmisor As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = RucEmisor
        End With
        Try
            Return ADMetodosADO.FillDataTable("Maestro.uspVerificacionMapeos", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "comprobante"

    ''' <summary>
    ''' Writes the header row of a new receipt inside the caller's transaction and returns the
    ''' procedure's result table. Any exception is logged and turned into Nothing, so the caller
    ''' must test for Nothing before running RegistrarDetalles_A, B or C on the same oConexion and
    ''' oTra. Several optional values are normalised to "" or to defaults before they are sent.
    ''' </summary>
    Public Function RegistrarCabecera(ByVal oENComprobante As ENComprobante, ByVal oENMontoAdicionales As DLL_EntidadNegocio.ENMontosAdicionales, _
                                      ByVal IdComprobanteCliente As Integer, ByVal sOtorgar As String, ByVal FlDocRef As Integer, _
                                      ByVal oENCliente As DLL_EntidadNegocio.ENCliente, ByVal oTra As SqlTransaction, ByRef oConexion As SqlConnection) As DataTable
        ' Selects the UBL 2.0 rules. When set, the tax and net totals come from
        ' oENMontoAdicionales instead of the receipt entity.
        Dim flag As Boolean = oENComprobante.VersionUbl = "2.0"
        Dim oSqlCmd As New SqlCommand

        Try


            ' Prepago is 1 only when the entity has a non-empty prepayment list, and otherwise
            ' stays 0. It decides below whether @Prepago is sent at all.
            Dim prepago As Integer
            If Not oENComprobante.Prepago Is Nothing Then
                If oENComprobante.Prepago.Count > 0 Then
                    prepago = 1
                End If
            End If

            With oSqlCmd.Parameters
                .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 15)).Value = oENComprobante.Ruc
                .Add(New SqlParameter("@RazonSocial", SqlDbType.VarChar)).Value = oENComprobante.RazonSocial
                .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
                .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
                .Add(New SqlParameter("@FechaEmision", SqlDbType.DateTime)).Value = oENComprobante.FechaEmision
                ' IsDBNull only matches a DBNull value, so an ordinary numeric amount passes
                ' through unchanged, and a DBNull is sent as 0.
                .Add(New SqlParameter("@DescuentoGlobal", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.DescuentoGlobal), 0, oENComprobante.DescuentoGlobal)
                ' In VB, comparing Nothing with String.Empty using = is True, so both a Nothing
                ' and an empty Glosa are sent as "". The same applies to ClienteDireccion and
                ' ConceptoDetraccion.
                .Add(New SqlParameter("@Glosa", SqlDbType.VarChar, 300)).Value = IIf(oENComprobante.Glosa = String.Empty, "", oENComprobante.Glosa)
                .Add(New SqlParameter("@TotalCargo", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.TotalCargo), 0, oENComprobante.TotalCargo)
                .Add(New SqlParameter("@ImporteTotal", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.ImporteTotal), 0, oENComprobante.ImporteTotal)
                .Add(New SqlParameter("@Moneda", SqlDbType.VarChar, 50)).Value = oENComprobante.Moneda
                .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 50)).Value = oENComprobante.TipoComprobante
                .Add(New SqlParameter("@TipoDocumentoIdentidad", SqlDbType.VarChar, 50)).Value = oENComprobante.TipoDocumentoIdentidad
                .Add(New SqlParameter("@IdEmpresa", SqlDbType.VarChar, 50)).Value = oENComprobante.IdEmpresa
                .Add(New SqlParameter("@DireccionCliente", SqlDbType.VarChar, 200)).Value = IIf(oENComprobante.ClienteDireccion = String.Empty, "", oENComprobante.ClienteDireccion)
                .Add(New SqlParameter("@ConceptoDetraccion", SqlDbType.VarChar, 500)).Value = IIf(oENComprobante.ConceptoDetraccion = String.Empty, "", oENComprobante.ConceptoDetraccion)

                .Add(New SqlParameter("@Otorgar", SqlDbType.Char, 1)).Value = sOtorgar

                .Add(New SqlParameter("@CodigoDeBarras", SqlDbType.VarChar)).Value = oENComprobante.CodigodeBarras
                .Add(New SqlParameter("@ValorHash", SqlDbType.VarChar)).Value = oENComprobante.ValorHash
                ' The replacement is written to the entity itself, so after this call the caller's
                ' CorreoElectronico is "" rather than Nothing.
                If oENComprobante.CorreoElectronico Is Nothing Then
                    oENComprobante.CorreoElectronico = ""
                End If
                .Add(New SqlParameter("@CorreoElectronico", SqlDbType.VarChar, 100)).Value = oENComprobante.CorreoElectronico

                .Add(New SqlParameter("@IdComprobanteCliente", SqlDbType.Int)).Value = IdComprobanteCliente
                .Add(New SqlParameter("@IdCliente", SqlDbType.Int)).Value = oENCliente.IdCliente
                .Add(New SqlParameter("@ContContactos", SqlDbType.Int)).Value = oENCliente.Contacto

                .Add(New SqlParameter("@NombreArchivoXML", SqlDbType.VarChar, 50)).Value = oENComprobante.NombreArchivoXML
                .Add(New SqlParameter("@ArchivoXML", SqlDbType.VarBinary)).Value = oENComprobante.ArchivoXML
                ' IIf evaluates both branches before choosing one, so oENMontoAdicionales is read
                ' even when flag is False. It therefore must not be Nothing, or the call ends in
                ' the Catch and returns Nothing.
                .Add(New SqlParameter("@TotalImpuesto", SqlDbType.Decimal)).Value = IIf(flag = True, oENMontoAdicionales.TotalImpuesto, oENComprobante.TotalImpuesto)


                '**agergado 2.1 total neto
                Dim total_neto As Double = 0
                ' For UBL 2.1 the net total is the sum of whichever of the four amount groups are
                ' present. Example: Gravado.Total 100 and Exonerado.Total 50, with the other
                ' groups Nothing, gives 150. For any version other than 2.0 or 2.1, the total
                ' stays 0.
                If oENComprobante.VersionUbl = "2.1" Then
                    If Not oENComprobante.MontosTotales Is Nothing Then
                        If Not oENComprobante.MontosTotales.Gravado Is Nothing Then
                            total_neto = total_neto + oENComprobante.MontosTotales.Gravado.Total
                        End If
                        If Not oENComprobante.MontosTotales.Inafecto Is Nothing Then
                            total_neto = total_neto + oENComprobante.MontosTotales.Inafecto.Total
                        End If
                        If Not oENComprobante.MontosTotales.Exonerado Is Nothing Then
                            total_neto = total_neto + oENComprobante.MontosTotales.Exonerado.Total
                        End If
                        If Not oENComprobante.MontosTotales.Exportacion Is Nothing Then
                            total_neto = total_neto + oENComprobante.MontosTotales.Exportacion.Total
                        End If
                    End If
                End If
                ' For 2.0 the net total comes from oENMontoAdicionales.TotalNeto. Otherwise it is
                ' the total_neto computed above.
                .Add(New SqlParameter("@TotalNeto", SqlDbType.Decimal)).Value = IIf(flag = True, oENMontoAdicionales.TotalNeto, total_neto)
                .Add(New SqlParameter("@alias", SqlDbType.VarChar)).Value = oENComprobante.ComprobanteAlias
                ' @FlDocRef is added only when the flag is 1, and @Prepago and
                ' @CodigoAutenticacionCorreo are likewise conditional. When any of them is left
                ' out, SQL Server uses the procedure's declared default for that parameter, so
                ' those defaults must exist.
                If FlDocRef = 1 Then
                    .Add(New SqlParameter("@FlDocRef", SqlDbType.Int)).Value = FlDocRef
                End If
                ' A receipt with no integration data is recorded as "WS" with an empty flat-file
                ' name.
                If oENComprobante.Integracion Is Nothing Then
                    .Add(New SqlParameter("@TipoIntegracion", SqlDbType.VarChar, 3)).Value = "WS"
                    .Add(New SqlParameter("@NombreArchivoPlano", SqlDbType.VarChar, 33)).Value = ""
                Else
                    .Add(New SqlParameter("@TipoIntegracion", SqlDbType.VarChar, 3)).Value = oENComprobante.Integracion.TipoIntegracion
                    If oENComprobante.Integracion.ArchivoPlano Is Nothing Then
                        .Add(New SqlParameter("@NombreArchivoPlano", SqlDbType.VarChar, 33)).Value = ""
                    Else
                        .Add(New SqlParameter("@NombreArchivoPlano", SqlDbType.VarChar, 33)).Value = oENComprobante.Integracion.ArchivoPlano
                    End If

                End If
                ' Each optional text value that is Nothing is sent as "" rather than as a missing
                ' value.
                If oENComprobante.CorreoJsonTercero Is Nothing Then
                    .Add(New SqlParameter("@CorreoJson", SqlDbType.VarChar)).Value = ""
                Else
                    .Add(New SqlParameter("@CorreoJson", SqlDbType.VarChar)).Value = oENComprobante.CorreoJsonTercero
                End If
                If oENComprobante.TipoPlantillaCorreo Is Nothing Then
                    .Add(New SqlParameter("@PlantillaCorreo", SqlDbType.VarChar)).Value = ""
                Else
                    .Add(New SqlParameter("@PlantillaCorreo", SqlDbType.VarChar)).Value = oENComprobante.TipoPlantillaCorreo
                End If
                If oENComprobante.CorreoEmisorMascara Is Nothing Then
                    .Add(New SqlParameter("@CorreoEmisorMascara", SqlDbType.VarChar)).Value = ""
                Else
                    .Add(New SqlParameter("@CorreoEmisorMascara", SqlDbType.VarChar)).Value = oENComprobante.CorreoEmisorMascara
                End If
                If oENComprobante.SucursalEmision Is Nothing Then
                    .Add(New SqlParameter("@Sucursal", SqlDbType.VarChar)).Value = ""
                Else
                    .Add(New SqlParameter("@Sucursal", SqlDbType.VarChar)).Value = oENComprobante.SucursalEmision
                End If
                If oENComprobante.SistemaEmision Is Nothing Then
                    .Add(New SqlParameter("@SistemaEmision", SqlDbType.VarChar)).Value = ""
                Else
                    .Add(New SqlParameter("@SistemaEmision", SqlDbType.VarChar)).Value = oENComprobante.SistemaEmision
                End If

                If prepago = 1 Then
                    .Add(New SqlParameter("@Prepago", SqlDbType.Int)).Value = prepago
                End If
                .Add(New SqlParameter("@TipoPlantilla", SqlDbType.VarChar, 10)).Value = oENComprobante.TipoPlantilla

                ' The authentication code is sent only when it is present and not blank after
                ' trimming. A code of "   " therefore counts as absent.
                If Not oENComprobante.AutenticacionCorreo Is Nothing Then
                    If Not oENComprobante.AutenticacionCorreo.Codigo Is Nothing Then
                        If oENComprobante.AutenticacionCorreo.Codigo.Trim().Length > 0 Then
                            .Add(New SqlParameter("@CodigoAutenticacionCorreo", SqlDbType.VarChar, 3)).Value = oENComprobante.AutenticacionCorreo.Codigo
                        End If
                    End If
                End If
            End With

            ' FillDataTable_cn runs the command on the caller's open connection and transaction.
            ' This method does not commit or roll back anything itself.
            Return ADMetodosADO.FillDataTable_cn(oConexion, "Facturacion.usp_Comprobante_regCab", oSqlCmd, oTra)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends the detail lines, their taxes, discounts and charges, foreign-trade data and the
    ''' perception table to the A-part detail procedure, all as table-valued parameters tied to
    ''' IdComprobante. It runs in the same transaction as the header, and an exception is logged and
    ''' returned as Nothing.
    ''' </summary>
    Public Function RegistrarDetalles_A(ByVal oENComprobante As ENComprobante, ByVal oENComprobante_dt As DLL_EntidadNegocio.ENComprobante_dt _
                                        , ByVal IdComprobante As Integer, ByVal oTra As SqlTransaction, ByVal ActivarCantidadDetalle As Integer _
                                        , ByRef oConexion As SqlConnection, ByVal TablaPercepcion As DataTable) As DataTable
        Dim oSqlCmd As New SqlCommand

        Try

            With oSqlCmd.Parameters
                .Add(New SqlParameter("@IdComprobante", SqlDbType.Int)).Value = IdComprobante
                ' Structured parameters send a whole DataTable. SQL Server maps its columns by
                ' position to the table type the procedure declares, so column order in these
                ' tables matters.
                .Add(New SqlParameter("@ComercioExterior", SqlDbType.Structured)).Value = oENComprobante.dtComercioExterior
                .Add(New SqlParameter("@ComercioExteriorDetalle", SqlDbType.Structured)).Value = oENComprobante.dtComercioExteriorDetalle

                .Add(New SqlParameter("@ComprobanteDetalle", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteDetalle
                .Add(New SqlParameter("@ComprobanteDetalleImpuesto", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteDetalleImpuesto

                .Add(New SqlParameter("@ComprobanteDescuentoCargoDetalle", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteDescuentoCargoDetalle


                .Add(New SqlParameter("@FlagCantidadActivo", SqlDbType.Int)).Value = ActivarCantidadDetalle
                .Add(New SqlParameter("@TablaPercepcion", SqlDbType.Structured)).Value = TablaPercepcion
            End With

            Return ADMetodosADO.FillDataTable_cn(oConexion, "Facturacion.usp_Comprobante_regDet_A", oSqlCmd, oTra)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Second detail pass. It covers guides, other documents, taxes, reasons, header discounts and
    ''' charges, additional properties, extra amounts, detraction, lodging, payment terms, vehicles
    ''' and sellers. Contact data and exchange rate are read from oENComprobante_dt; every other
    ''' table comes from oENComprobante. Failures are logged and returned as Nothing.
    ''' </summary>
    Public Function RegistrarDetalles_B(ByVal oENComprobante As ENComprobante, ByVal oENComprobante_dt As DLL_EntidadNegocio.ENComprobante_dt _
                                       , ByVal IdComprobante As Integer, ByVal oTra As SqlTransaction, ByRef oConexion As SqlConnection) As DataTable
        Dim oSqlCmd As New SqlCommand
        Try
            With oSqlCmd.Parameters
                .Add(New SqlParameter("@IdComprobante", SqlDbType.Int)).Value = IdComprobante

                .Add(New SqlParameter("@ComprobanteGuia", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteGuia
                .Add(New SqlParameter("@ComprobanteOtrosDocumentos", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteOtrosDocumentos


                .Add(New SqlParameter("@ComprobanteImpuestos", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteImpuestos
                .Add(New SqlParameter("@ComprobanteMotivoDocumento", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteMotivoDocumento
                .Add(New SqlParameter("@ComprobanteDescuentoCargoCabecera", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteDescuentoCargoCabecera
                .Add(New SqlParameter("@ComprobanteMotivoDocumentoSustento", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteMotivoDocumentoSustento
                .Add(New SqlParameter("@ComprobanteNotaCreditoDocRef", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteNotaCreditoDocRef
                .Add(New SqlParameter("@ComprobantePropiedadesAdicionales", SqlDbType.Structured)).Value = oENComprobante.dtComprobantePropiedadesAdicionales
                .Add(New SqlParameter("@ComprobantePropiedadesAdicionalesInvoice", SqlDbType.Structured)).Value = oENComprobante.dtComprobantePropiedadesAdicionalesInvoice
                'Monto Adicional
                .Add(New SqlParameter("@ComprobanteMontosAdicionales", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteMontosAdicionales

                'Detraccion            
                .Add(New SqlParameter("@ComprobanteDetraccion", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteDetraccion
                'hospedaje 
                .Add(New SqlParameter("@ComprobanteHospedaje", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteHospedaje

                .Add(New SqlParameter("@ComprobanteDatoContacto", SqlDbType.Structured)).Value = oENComprobante_dt.dtDatoContacto

                .Add(New SqlParameter("@ComprobanteTipoCambio", SqlDbType.Structured)).Value = oENComprobante_dt.dtTipoCambio
                .Add(New SqlParameter("@ComprobanteTerminoFormaPago", SqlDbType.Structured)).Value = oENComprobante.dtTerminosFormaPago
                '---aparadores para los vehiculos
                .Add(New SqlParameter("@vehiculo", SqlDbType.Structured)).Value = oENComprobante.dtvehiculos

                .Add(New SqlParameter("@vendedor", SqlDbType.Structured)).Value = oENComprobante.dtvendedor


            End With
            Return ADMetodosADO.FillDataTable_cn(oConexion, "Facturacion.usp_Comprobante_regDet_B", oSqlCmd, oTra)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Third detail pass. It sends the extra header data and a prepayment table built here from the
    ''' entity's Prepago list. Failures are logged and returned as Nothing, like the other
    ''' registration steps.
    ''' </summary>
    Public Function RegistrarDetalles_C(ByVal oENComprobante As ENComprobante _
                                        , ByVal oENComprobante_dt As DLL_EntidadNegocio.ENComprobante_dt _
                                        , ByVal IdComprobante As Integer, ByVal oTra As SqlTransaction _
                                        , ByRef oConexion As SqlConnection) As DataTable

        Dim oSqlCmd As New SqlCommand

        Try
            ' The table is sent as a structured parameter, so its three columns must stay in this
            ' order to match the procedure's table type. The first column receives
            ' oENPrepago.Codigo, not a split value.
            Dim dtprepago As New DataTable
            dtprepago.Columns.Add("TipoComprobante", GetType(String))
            dtprepago.Columns.Add("Serie", GetType(String))
            dtprepago.Columns.Add("Numero", GetType(String))
            If Not oENComprobante.Prepago Is Nothing Then
                If oENComprobante.Prepago.Count > 0 Then
                    For Each oENPrepago As ENPrepago In oENComprobante.Prepago
                        If Not oENPrepago Is Nothing Then
                            If Not oENPrepago.CodigoInstruccion Is Nothing Then
                                If oENPrepago.CodigoInstruccion.ToString.Trim.Length > 0 Then
                                    ' CodigoInstruccion is read as serie-numero. Example:
                                    ' "F001-123" adds the row (oENPrepago.Codigo, "F001", "123"), and
                                    ' "F001-12-3" keeps only "F001" and "12". A value without "-",
                                    ' a blank value or a Nothing entry adds no row.
                                    Dim arrInstruccion As String() = oENPrepago.CodigoInstruccion.Split("-"c)
                                    If arrInstruccion.GetUpperBound(0) >= 1 Then
                                        dtprepago.Rows.Add(oENPrepago.Codigo, arrInstruccion(0).Trim(), arrInstruccion(1).Trim())

                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If


            ' An empty dtprepago is still sent when there are no usable prepayments, so the
            ' procedure always receives the parameter.
            With oSqlCmd.Parameters
                .Add(New SqlParameter("@IdComprobante", SqlDbType.Int)).Value = IdComprobante
                .Add(New SqlParameter("@ComprobanteCabeceraAdicional", SqlDbType.Structured)).Value = oENComprobante_dt.dtCabeceraComprobanteCabecera
                .Add(New SqlParameter("@ComprobantePrepago", SqlDbType.Structured)).Value = dtprepago

            End With

            Return ADMetodosADO.FillDataTable_cn(oConexion, "Facturacion.usp_Comprobante_regDet_C", oSqlCmd, oTra)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lists supplier receipts for a company Ruc, a 2-character code and a query date.
    ''' </summary>
    Public Function ListarComprobantesProveedor(ByVal entidad As DLL_EntidadNegocio.ENPeticionRpta) As DataTable
        Dim oSqlCmd As New SqlCommand

        With oSqlCmd.Parameters
            .Add(New SqlParameter("@ruc", SqlDbType.VarChar, 11)).Value = entidad.RucEmpresa
            .Add(New SqlParameter("@codigo", SqlDbType.VarChar, 2)).Value = entidad.Codigo
            .Add(New SqlParameter("@FechaConsulta", SqlDbType.DateTime)).Value = entidad.FechaPeticion
        End With

        Try
            Return ADMetodosADO.FillDataTable("FacturacionProveedor.usp_consultarComprobantesProveedor", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)

        End Try
    End Function


    ''' <summary>
    ''' Fetches a supplier receipt's stored file. TipoArchivo is a 2-character selector that the
    ''' procedure uses to choose which file is returned.
    ''' </summary>
    Public Function ObternerPDF_XML_Proveedor(ByVal oENPeticion As DLL_EntidadNegocio.ENPeticion, ByVal TipoArchivo As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@serie", SqlDbType.VarChar, 6)).Value = oENPeticion.Serie
            .Add(New SqlParameter("@numero", SqlDbType.VarChar, 20)).Value = oENPeticion.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENPeticion.TipoComprobante
            .Add(New SqlParameter("@ruc_emisor", SqlDbType.VarChar, 15)).Value = oENPeticion.Ruc
            .Add(New SqlParameter("@tipo_archivo", SqlDbType.VarChar, 2)).Value = TipoArchivo
        End With
        Try
            Return ADMetodosADO.FillDataTable("facturacionProveedor.usp_mostrar_pdf", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overload for received supplier receipts. It sends only the detail lines and the
    ''' additional-data table, to the FacturacionProveedor schema's detail procedure, inside the
    ''' caller's transaction. Errors give Nothing.
    ''' </summary>
    Public Function RegistrarDetalles_A(ByVal oENComprobante As ENComprobante _
                                        , ByVal IdComprobante As Integer, ByVal oTra As SqlTransaction _
                                        , ByRef oConexion As SqlConnection) As DataTable
        Dim oSqlCmd As New SqlCommand

        Try
            With oSqlCmd.Parameters
                .Add(New SqlParameter("@IdComprobante", SqlDbType.Int)).Value = IdComprobante
                .Add(New SqlParameter("@ComprobanteDetalle", SqlDbType.Structured)).Value = oENComprobante.dtComprobanteDetalle
                .Add(New SqlParameter("@tablaadicionales", SqlDbType.Structured)).Value = oENComprobante.dtAdicionales

            End With

            Return ADMetodosADO.FillDataTable_cn(oConexion, "FacturacionProveedor.usp_Comprobante_regDet_A", oSqlCmd, oTra)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Errors here are logged but not rethrown; the caller just gets Nothing.
    ''' </summary>
    Public Function Validar_Ruc(ByVal empresa As Integer) As System.Data.DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@empresa", SqlDbType.Int)).Value = empresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("FacturacionProveedor.sp_valida_ruc", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores a received receipt's header together with its XML and PDF files in the caller's
    ''' transaction. Failures are logged with a descriptive message and returned as Nothing. Unlike
    ''' RegistrarCabecera, CorreoElectronico is not replaced when it is Nothing, and it is capped at
    ''' 50 characters.
    ''' </summary>
    Public Function RegistrarCabecera_XML_PDF(ByVal oENComprobante As ENComprobante _
                                              , ByVal IdComprobanteCliente As Integer, ByVal contacto As String, ByVal oTra As SqlTransaction _
                                              , ByRef oConexion As SqlConnection) As DataTable
        Dim oSqlCmd As New SqlCommand

        Try

            With oSqlCmd.Parameters
                .Add(New SqlParameter("@IdEmpresa", SqlDbType.VarChar, 50)).Value = oENComprobante.IdEmpresa
                .Add(New SqlParameter("@TipoDocumento", SqlDbType.VarChar, 50)).Value = oENComprobante.TipoDocumentoIdentidad
                .Add(New SqlParameter("@nrodocumento", SqlDbType.VarChar, 15)).Value = oENComprobante.nrodocumento
                .Add(New SqlParameter("@RazonSocial", SqlDbType.VarChar)).Value = oENComprobante.RazonSocial
                .Add(New SqlParameter("@DireccionCliente", SqlDbType.VarChar, 200)).Value = IIf(oENComprobante.ClienteDireccion = String.Empty, "", oENComprobante.ClienteDireccion)

                .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 50)).Value = oENComprobante.TipoComprobante
                .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
                .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
                .Add(New SqlParameter("@FechaEmision", SqlDbType.DateTime)).Value = oENComprobante.FechaEmision
                .Add(New SqlParameter("@Glosa", SqlDbType.VarChar, 300)).Value = IIf(oENComprobante.Glosa = String.Empty, "", oENComprobante.Glosa)
                .Add(New SqlParameter("@DescuentoGlobal", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.DescuentoGlobal), 0, oENComprobante.DescuentoGlobal)
                .Add(New SqlParameter("@TotalCargo", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.TotalCargo), 0, oENComprobante.TotalCargo)
                .Add(New SqlParameter("@ImporteTotal", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.ImporteTotal), 0, oENComprobante.ImporteTotal)

                .Add(New SqlParameter("@Moneda", SqlDbType.VarChar, 50)).Value = oENComprobante.Moneda


                .Add(New SqlParameter("@CorreoElectronico", SqlDbType.VarChar, 50)).Value = oENComprobante.CorreoElectronico
                .Add(New SqlParameter("@CodigoDeBarras", SqlDbType.VarChar)).Value = oENComprobante.CodigodeBarras
                .Add(New SqlParameter("@ValorHash", SqlDbType.VarChar)).Value = oENComprobante.ValorHash
                ' Val reads the leading numeric part of the text. "12" gives 12, "12abc" gives 12,
                ' and "" or "abc" gives 0, so a bad contact value becomes 0 rather than an error.
                .Add(New SqlParameter("@ContContactos", SqlDbType.Int)).Value = Val(contacto)

                .Add(New SqlParameter("@NombreArchivoxml", SqlDbType.VarChar, 50)).Value = oENComprobante.NombreArchivoXML
                .Add(New SqlParameter("@ArchivoxML", SqlDbType.VarBinary)).Value = oENComprobante.ArchivoXML
                .Add(New SqlParameter("@FechaObtencion", SqlDbType.DateTime)).Value = oENComprobante.FechaObtencion
                .Add(New SqlParameter("@tipo_subida", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoSubida
                .Add(New SqlParameter("@NombreArchivopdf", SqlDbType.VarChar, 50)).Value = oENComprobante.nombrepd
                .Add(New SqlParameter("@Archivopdf", SqlDbType.VarBinary)).Value = oENComprobante.archivopdf

            End With

            Return ADMetodosADO.FillDataTable_cn(oConexion, "FacturacionProveedor.usp_Comprobante_regCab", oSqlCmd, oTra)

        Catch ex As Exception
            log.Error("Error al insertar respaldo de informacion del comprobante; Informacion tecnica: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns hash and barcode data for one receipt of the given company.
    ''' </summary>
    Public Function ConsultarEstadoComprobante(ByVal objpar As DLL_EntidadNegocio.ENPeticionInformacionComprobante, ByVal idempresa As Integer) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = idempresa
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = objpar.serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = objpar.numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 50)).Value = objpar.TipoComprobante
        End With
        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_obtener_hash_barra", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks an integration type code of up to 3 characters.
    ''' </summary>
    Public Function ValidarTipoIntegracion(ByVal objpar As Libreria.XML.Facturacion.ENIntegracion) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@codigo", SqlDbType.VarChar, 3)).Value = objpar.TipoIntegracion
        End With
        Try
            Return ADMetodosADO.FillDataTable("FACTURACION.USP_ValidaIntegracion", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stores a received receipt with its XML, PDF, mail data, attachments and tax amounts in one
    ''' procedure call, inside the caller's transaction. Failures are logged and returned as
    ''' Nothing.
    ''' </summary>
    Public Function RegistrarCabeceraXmlPdfAdjunto(ByVal oENComprobante As ENComprobante _
                                           , ByVal contacto As Integer _
                                           , ByVal oTra As SqlTransaction _
                                           , ByRef oConexion As SqlConnection _
                                           , ByVal correo As DLL_EntidadNegocio.ENCorreo) As DataTable
        Dim oSqlCmd As New SqlCommand

        Try

            With oSqlCmd.Parameters
                .Add(New SqlParameter("@IdEmpresa", SqlDbType.VarChar, 50)).Value = oENComprobante.IdEmpresa
                .Add(New SqlParameter("@TipoDocumento", SqlDbType.VarChar, 50)).Value = oENComprobante.TipoDocumentoIdentidad
                .Add(New SqlParameter("@nrodocumento", SqlDbType.VarChar, 15)).Value = oENComprobante.nrodocumento
                .Add(New SqlParameter("@RazonSocial", SqlDbType.VarChar)).Value = oENComprobante.RazonSocial
                .Add(New SqlParameter("@DireccionCliente", SqlDbType.VarChar, 200)).Value = IIf(oENComprobante.ClienteDireccion = String.Empty, "", oENComprobante.ClienteDireccion)
                .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 50)).Value = oENComprobante.TipoComprobante
                .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobante.Serie
                .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobante.Numero
                ' A receipt with no Serie gets the current time for both FechaEmision and
                ' FechaObtencion instead of the entity's dates. The same test is repeated below
                ' for FechaObtencion.
                If oENComprobante.Serie Is Nothing Then
                    .Add(New SqlParameter("@FechaEmision", SqlDbType.DateTime)).Value = Now
                Else
                    .Add(New SqlParameter("@FechaEmision", SqlDbType.DateTime)).Value = oENComprobante.FechaEmision
                End If

                .Add(New SqlParameter("@Glosa", SqlDbType.VarChar, 300)).Value = IIf(oENComprobante.Glosa = String.Empty, "", oENComprobante.Glosa)
                .Add(New SqlParameter("@DescuentoGlobal", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.DescuentoGlobal), 0, oENComprobante.DescuentoGlobal)
                .Add(New SqlParameter("@TotalCargo", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.TotalCargo), 0, oENComprobante.TotalCargo)
                .Add(New SqlParameter("@ImporteTotal", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.ImporteTotal), 0, oENComprobante.ImporteTotal)
                .Add(New SqlParameter("@Moneda", SqlDbType.VarChar, 50)).Value = oENComprobante.Moneda


                .Add(New SqlParameter("@CorreoElectronico", SqlDbType.VarChar, 50)).Value = oENComprobante.CorreoElectronico
                .Add(New SqlParameter("@CodigoDeBarras", SqlDbType.VarChar)).Value = oENComprobante.CodigodeBarras
                .Add(New SqlParameter("@ValorHash", SqlDbType.VarChar)).Value = oENComprobante.ValorHash
                ' contacto is already an Integer. Val converts it to text and back to a Double
                ' with the same value, which the Int parameter then receives.
                .Add(New SqlParameter("@ContContactos", SqlDbType.Int)).Value = Val(contacto)

                .Add(New SqlParameter("@NombreArchivoxml", SqlDbType.VarChar, 50)).Value = oENComprobante.NombreArchivoXML
                .Add(New SqlParameter("@ArchivoxML", SqlDbType.VarBinary)).Value = oENComprobante.ArchivoXML

                If oENComprobante.Serie Is Nothing Then
                    .Add(New SqlParameter("@FechaObtencion", SqlDbType.DateTime)).Value = Now
                Else
                    .Add(New SqlParameter("@FechaObtencion", SqlDbType.DateTime)).Value = oENComprobante.FechaObtencion
                End If

                .Add(New SqlParameter("@tipo_subida", SqlDbType.VarChar, 2)).Value = oENComprobante.TipoSubida
                .Add(New SqlParameter("@NombreArchivopdf", SqlDbType.VarChar, 50)).Value = oENComprobante.nombrepd
                .Add(New SqlParameter("@Archivopdf", SqlDbType.VarBinary)).Value = oENComprobante.archivopdf

                .Add(New SqlParameter("@IdCorreoRecepcion", SqlDbType.Int)).Value = oENComprobante.IdCorreoRecepcion
                .Add(New SqlParameter("@IdComprobanteCabecera", SqlDbType.Int)).Value = oENComprobante.IdComprobanteCabecera
                ' Without a mail object, the subject, body and sender are sent as "".
                If correo Is Nothing Then
                    .Add(New SqlParameter("@Asunto", SqlDbType.VarChar, 500)).Value = ""
                    .Add(New SqlParameter("@Cuerpo", SqlDbType.VarChar)).Value = ""
                    .Add(New SqlParameter("@EmailEmisor", SqlDbType.VarChar, 150)).Value = ""
                Else
                    .Add(New SqlParameter("@Asunto", SqlDbType.VarChar, 500)).Value = correo.Asunto
                    .Add(New SqlParameter("@Cuerpo", SqlDbType.VarChar)).Value = correo.Cuerpo
                    .Add(New SqlParameter("@EmailEmisor", SqlDbType.VarChar, 150)).Value = correo.CorreoEmisor
                End If
                ' The attachments table goes over as a structured parameter, so its columns must
                ' match the procedure's table type in order.
                .Add(New SqlParameter("@TablaAdjuntos", SqlDbType.Structured)).Value = oENComprobante.TablaAdjuntos
                .Add(New SqlParameter("@IdComp", SqlDbType.BigInt)).Value = oENComprobante.IdComp
                .Add(New SqlParameter("@IdTipoOrigen", SqlDbType.Int)).Value = oENComprobante.IdTipoOrigen
                ' Each tax amount falls back to 0 only when it is DBNull. Other values are sent as
                ' they are.
                .Add(New SqlParameter("@Grabadas", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.Grabadas), 0, oENComprobante.Grabadas)
                .Add(New SqlParameter("@MontoInafecto", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.MontoInafecto), 0, oENComprobante.MontoInafecto)
                .Add(New SqlParameter("@MontoExonerado", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.MontoExonerado), 0, oENComprobante.MontoExonerado)
                .Add(New SqlParameter("@MontoGratuito", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.MontoGratuito), 0, oENComprobante.MontoGratuito)
                .Add(New SqlParameter("@MontoISC", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.MontoISC), 0, oENComprobante.MontoISC)
                .Add(New SqlParameter("@MontoIGV", SqlDbType.Decimal)).Value = IIf(IsDBNull(oENComprobante.MontoIGV), 0, oENComprobante.MontoIGV)
            End With
            Return ADMetodosADO.FillDataTable_cn(oConexion, "FacturacionProveedor.usp_ComprobanteRegDocumentos", oSqlCmd, oTra)

        Catch ex As Exception
            log.Error("Error al insertar respaldo de informacion del comprobante; Informacion tecnica: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a receipt identified by series, number and type has already been received for
    ''' the company.
    ''' </summary>
    Public Function ValidarComprobanteRecibido(ByVal objpar As DLL_EntidadNegocio.ENComprobanteRecepcion, ByVal Idempresa As Integer) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@serie", SqlDbType.VarChar, 6)).Value = objpar.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = objpar.Numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = objpar.TipoComprobante
            .Add(New SqlParameter("@Idempresa", SqlDbType.Int)).Value = Idempresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("FacturacionProveedor.usp_ValidarComprobanteRecibido", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks an origin type code of up to 3 characters.
    ''' </summary>
    Public Function ValidarTipoOrigen(ByVal Codigo As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@cod", SqlDbType.VarChar, 3)).Value = Codigo
        End With
        Try
            Return ADMetodosADO.FillDataTable("FACTURACION.uspCodigoTipoOrigen", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a PDF was received for the header with the given 64-bit id.
    ''' </summary>
    Public Function ValidarPDFRecepcionado(ByVal IdComprobante As Long) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@idcomprobantecabecera", SqlDbType.BigInt)).Value = IdComprobante
        End With
        Try
            Return ADMetodosADO.FillDataTable("FACTURACION.UspVerificaPDF", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Runs a parameterless procedure in the Seguridad schema. The command carries no parameters.
    ''' </summary>
    Public Function SacarNetwork() As DataTable
        Dim oSqlCmd As New SqlCommand

        Try
            Return ADMetodosADO.FillDataTable("Seguridad.SacarNetwork", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists the sender and receiver mail settings for a company.
    ''' </summary>
    Public Function ListarCorreoEmisorReceptor(ByVal Idempresa As Integer) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Idempresa", SqlDbType.Int)).Value = Idempresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("Facturacion.UspValidaCorreo", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the mail template types. The command carries no parameters.
    ''' </summary>
    Public Function ListarTipoPlantillasCorreos() As DataTable
        Dim oSqlCmd As New SqlCommand

        Try
            Return ADMetodosADO.FillDataTable("CORREO.UspListaTipoPlantilla", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills paramConf's paths and options from the configuration rows returned for sServ. It needs
    ''' at least one row and one column. The required codes are checked in a fixed order, and the
    ''' first missing one returns False with its name in msgError. Fields assigned before that point
    ''' keep their new values. Any exception also returns False, with the exception text in
    ''' msgError.
    ''' </summary>
    Public Shared Function AsignarConfiguracion(ByVal sServ As String, ByRef paramConf As ENxmlFACT, ByRef msgError As String) As Boolean
        Try

            Dim dtConfig As DataTable = New ADSeguridad().ListarConfiguracion(sServ, 0)
            If Not dtConfig Is Nothing Then
                If dtConfig.Rows.Count >= 1 Then
                    If dtConfig.Columns.Count >= 1 Then
                        With paramConf
                            ' Each call scans for one code and writes its Valor into the named
                            ' paramConf member through the ByRef argument. The required codes are
                            ' RutaRptaProcesado, RutaProcesaOk, RutaRepositorio, RutaOutputXML,
                            ' ArchivoXSD and ReintentoRegistro.
                            If VerificarDatos(.RutaRptaProcesado, "RutaRptaProcesado", msgError, dtConfig) = False Then
                                Return False
                            End If
                            If VerificarDatos(.RutaProcesaOk, "RutaProcesaOk", msgError, dtConfig) = False Then
                                Return False
                            End If
                            If VerificarDatos(.RutaRepositorio, "RutaRepositorio", msgError, dtConfig) = False Then
                                Return False

                            End If
                            If VerificarDatos(.RutaOutputXML, "RutaOutputXML", msgError, dtConfig) = False Then
                                Return False
                            End If
                            If VerificarDatos(.ArchivoXSD, "ArchivoXSD", msgError, dtConfig) = False Then
                                Return False
                            End If
                            ' The configuration code is ReintentoRegistro, but its value lands in
                            ' ReintentoComunicadoBaja.
                            If VerificarDatos(.ReintentoComunicadoBaja, "ReintentoRegistro", msgError, dtConfig) = False Then
                                Return False
                            End If
                            ' ValidadorXML is optional. When its code is missing and the field is
                            ' still Nothing, it defaults to "0". An existing value is kept.
                            If VerificarDatos(.ValidadorXML, "ValidadorXML", msgError, dtConfig) = False Then
                                If paramConf.ValidadorXML Is Nothing Then
                                    paramConf.ValidadorXML = "0"
                                End If

                            End If
                            ' WSValidadorXML is optional too and defaults to "". A missing
                            ' optional code still leaves VerificarDatos' message in msgError, so
                            ' msgError can hold text even when the method returns True.
                            If VerificarDatos(.WSValidadorXML, "WSValidadorXML", msgError, dtConfig) = False Then
                                If paramConf.WSValidadorXML Is Nothing Then
                                    paramConf.WSValidadorXML = ""
                                End If
                            End If
                        End With
                        Return True
                    Else
                        msgError = "Error en obtener la configuracion"
                        Return False
                    End If
                Else
                    msgError = "Error en obtener la configuracion"
                    Return False
                End If
            Else
                msgError = "Error en obtener la configuracion"
                Return False
            End If

        Catch ex As Exception
            msgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Linear search of the configuration table. The first row whose CodigoConfiguracion equals
    ''' Config supplies the value, and later duplicates are ignored. A DBNull Valor becomes ""
    ''' through ToString. When no row matches, msgError names the code and dato is left unchanged.
    ''' </summary>
    Private Shared Function VerificarDatos(ByRef dato As String, ByVal Config As String, ByRef msgError As String, ByVal dt As DataTable) As Boolean
        Try
            For index = 0 To dt.Rows.Count - 1
                If dt.Rows(index).Item("CodigoConfiguracion").ToString = Config Then
                    dato = dt.Rows(index).Item("Valor").ToString
                    Return True
                End If
            Next

            msgError = "El codigo de configuracion '" & Config & "' No existe asigando en la bd"
            Return False
        Catch ex As Exception
            ' Reached when, for example, the table lacks a CodigoConfiguracion or Valor column.
            ' The code name is still reported, with the exception text appended.
            msgError = "El codigo de configuracion '" & Config & "' No existe asigando en la bd. Catch: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks whether the daily summary cutoff applies to a company, for the fixed type
    ''' "eReceptor_Web". It returns False when there are no rows or on any error. Errors are logged,
    ''' not thrown.
    ''' </summary>
    Public Function ValidarCorteResumenDiario(ByVal RucEmpresa As String) As Boolean
        Dim resultado As Boolean = False
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Tipo", SqlDbType.VarChar, 20)).Value = "eReceptor_Web"
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = RucEmpresa
        End With
        Try
            Dim dt As New DataTable
            dt = ADMetodosADO.FillDataTable("Facturacion.ValidarCorteResumenDiario", oSqlCmd)

            If dt.Rows.Count > 0 Then
                ' Only the first cell of the first row is read. Convert.ToBoolean accepts a bit or
                ' number (nonzero is True) or the text "True"/"False". A DBNull or other text
                ' throws, and the Catch turns that into False.
                resultado = Convert.ToBoolean(dt.Rows(0).Item(0))
            End If

        Catch ex As Exception
            resultado = False
            log.Error("Catch: " & ex.Message.ToString(), ex)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Inserts a temporary record for a receipt key: Ruc, type, series and number. It pairs with
    ''' EliminarComprobanteTemporal, which takes the same four values with the same sizes.
    ''' </summary>
    Public Function RegistrarComprobanteTemporal(ByVal rucEmpresa As String, _
                                                 ByVal tipoComprobante As String, _
                                                 ByVal serieComprobante As String, _
                                                 ByVal numeroComprobante As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 20)).Value = rucEmpresa
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 50)).Value = tipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 20)).Value = serieComprobante
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = numeroComprobante
        End With

        Try

            Return ADMetodosADO.FillDataTable("Seguridad.usp_InsertarComprobanteTemporal", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the temporary record created by RegistrarComprobanteTemporal for the same four key
    ''' values.
    ''' </summary>
    Public Function EliminarComprobanteTemporal(ByVal rucEmpresa As String, _
                                                 ByVal tipoComprobante As String, _
                                                 ByVal serieComprobante As String, _
                                                 ByVal numeroComprobante As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 20)).Value = rucEmpresa
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 50)).Value = tipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 20)).Value = serieComprobante
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = numeroComprobante
        End With

        Try

            Return ADMetodosADO.FillDataTable("Seguridad.usp_EliminarComprobanteTemporal", oSqlCmd)

        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks a generation type code of up to 3 characters, using the same parameter name as
    ''' ValidarTipoIntegracion but a different procedure.
    ''' </summary>
    Public Function ValidarTipoGeneracion(ByVal TipoIntegracion As String) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@codigo", SqlDbType.VarChar, 3)).Value = TipoIntegracion
        End With
        Try
            Return ADMetodosADO.FillDataTable("FACTURACION.USP_ValidaGeneracion", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks a mail authentication code, as sent by RegistrarCabecera, for a company.
    ''' </summary>
    Public Function ValidarTipoAutenticacion(ByVal CodigoAutenticacion As String, ByVal IdEmpresa As Integer) As DataTable
        Dim oSqlCmd As New SqlCommand
        With oSqlCmd.Parameters
            .Add(New SqlParameter("@codigo", SqlDbType.VarChar, 3)).Value = CodigoAutenticacion
            .Add(New SqlParameter("@Idempresa", SqlDbType.Int)).Value = IdEmpresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_AutenticacionCorreo_Valida", oSqlCmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Verifica si el cliente solicita la anualacion automatica
    ''' </summary>
    ''' <param name="idEmpresa">
    ''' Identificador de la empresa de facturacion
    ''' </param>
    ''' <param name="idCliente">
    ''' Identificador del cliente
    ''' </param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' 1 - Si el cliente solicita la anulacion automatica
    ''' 0 - Si el cliente no solicita la anulacion automatica
    ''' </remarks>
    Public Function VerificarSolicitudDeAnulacion(ByVal idEmpresa As Integer, ByVal idCliente As Integer) As Integer
        Dim oSqlCmd As New SqlCommand

        With oSqlCmd.Parameters
            .Add(New SqlParameter("@idEmpresa", SqlDbType.Int)).Value = idEmpresa
            .Add(New SqlParameter("@idCliente", SqlDbType.Int)).Value = idCliente
        End With

        Try
            ' ExecuteScalar's first value is converted to text and parsed as an Integer. A missing
            ' or DBNull result, or a non-numeric one, throws, and the error is rethrown with only
            ' its message.
            Return Integer.Parse(ADMetodosADO.ExecuteScalar("Facturacion.usp_VerificarSolicitudDeAnulacion", oSqlCmd))
        Catch ex As Exception
            log.Error("Catch: " & ex.Message.ToString(), ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class

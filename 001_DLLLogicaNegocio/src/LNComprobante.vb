' Business layer for electronic vouchers that hands requests to the data access classes
' ADComprobante and ADAdjunto. It covers stored XML and PDF files, attachments, status checks,
' mail templates and mapping settings. Most methods pass the DataTable result straight through, or
' reduce it to a flag, a string or a number. Registro_Total is the only multi-step operation: it
' writes a header and then three detail stages on one transactional connection, with each step
' gated on the previous step's result table. It commits only when every step succeeds and rolls
' back otherwise. Each method builds its own data access object, so calls share no state.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion

Public Class LNComprobante
    ''' <summary>
    ''' Saves a whole voucher inside one SQL transaction, in the order header, detail stage A, stage
    ''' B, stage C. It returns True only after the commit. Every failure path rolls back, logs
    ''' through ErrorLog and leaves MsgError as "Grupo:&lt;origin&gt;| Mensaje:&lt;text&gt;".
    ''' cantidadFilasDetalle is filled from stage A's result. ActivarCantidadDetalle and
    ''' TablaPercepcion are passed only to that stage.
    ''' </summary>
    Public Function Registro_Total(ByVal oENComprobante As Libreria.XML.Facturacion.ENComprobante, ByVal oENMontoAdicionales As DLL_EntidadNegocio.ENMontosAdicionales, ByVal oENComprobante_dt As DLL_EntidadNegocio.ENComprobante_dt, ByVal IdComprobanteCliente As Integer, ByVal sOtorgar As String, ByVal FlDocRef As Integer, ByVal oENCliente As DLL_EntidadNegocio.ENCliente, ByRef MsgError As String, ByRef cantidadFilasDetalle As Integer, ByVal ActivarCantidadDetalle As Integer, ByVal TablaPercepcion As DataTable) As Boolean
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtComprobante As DataTable
        Dim oSqlTransaction As SqlClient.SqlTransaction = Nothing
        ' Built here so the Finally block can read cn.State even if fetching the transactional
        ' connection throws before cn is reassigned.
        Dim cn As New SqlClient.SqlConnection
        Dim oADMetodosADO As New DLL_AccesoDatos.ADMetodosADO

        Try

            ' The connection may already be open, so Open is called only when it is closed. A
            ' failure to open is logged and returns False before any transaction exists.
            cn = oADMetodosADO.fcn_ObtenerConexionTransaccion()
            If cn.State = ConnectionState.Closed Then
                Try
                    cn.Open()
                Catch ex As Exception
                    Dim oErrorLog As ErrorLog = New ErrorLog
                    oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.Comunicacion"
                    oErrorLog.Errores = "No se pudo obtener la conexion"
                    MsgError = "Grupo:" & "Conexion" & "| Mensaje:" & "Intento de conexion a BD"
                    ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                    Return False
                End Try
            End If

            Dim IdComprobante As Integer = 0
            Dim exito As Integer
            dtComprobante = New DataTable

            ' All four writes share this transaction and connection, so on Commit they become
            ' visible together, and on Rollback they are undone together.
            oSqlTransaction = cn.BeginTransaction
            dtComprobante = oADComprobante.RegistrarCabecera(oENComprobante, oENMontoAdicionales, IdComprobanteCliente, sOtorgar, FlDocRef, oENCliente, oSqlTransaction, cn)
            ' Preset text that each failure branch below overwrites and success replaces. If an
            ' exception occurs after this point, the Catch block appends the database error to
            ' this text.
            MsgError = "Error en el proceso de almacenar la información"
            ' The check fails when the result is Nothing, has no columns, or has no rows. OrElse
            ' stops at the first true test, so Rows is never read on a Nothing table.
            If Not (dtComprobante IsNot Nothing AndAlso dtComprobante.Columns.Count > 0) OrElse Not (dtComprobante.Rows.Count > 0) Then
                oSqlTransaction.Rollback()
                Dim oErrorLog As ErrorLog = New ErrorLog
                oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegCab"
                oErrorLog.Errores = "No se pudo obtener registro del Comprobante"
                MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                Return False
            End If

            ' The header's new key is read as text and converted implicitly to Integer. A value of
            ' 0 or less is treated as a rejection, and the reason is in the same row's Mensaje
            ' column.
            IdComprobante = dtComprobante.Rows(0)("IdComprobante").ToString

            If IdComprobante > 0 Then
                exito = 0
                ' Stage A receives the new header key, the option controlling detail-row counting,
                ' and the perception table.
                dtComprobante = oADComprobante.RegistrarDetalles_A(oENComprobante, oENComprobante_dt, IdComprobante, oSqlTransaction, ActivarCantidadDetalle, cn, TablaPercepcion)
                If Not (dtComprobante IsNot Nothing AndAlso dtComprobante.Columns.Count > 0) OrElse Not (dtComprobante.Rows.Count > 0) Then
                    oSqlTransaction.Rollback()
                    Dim oErrorLog As ErrorLog = New ErrorLog
                    oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegDetA"
                    oErrorLog.Errores = "No se pudo obtener registro del Comprobante"
                    MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                    ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                    Return False
                End If
                ' In the detail stages the IdComprobante column is checked as a status flag: 1
                ' lets the next stage run, and anything else stops. Example: a stage A row with
                ' IdComprobante 1 and CantidadDetalle 5 continues to stage B and reports 5 rows to
                ' the caller.
                exito = dtComprobante.Rows(0)("IdComprobante").ToString
                cantidadFilasDetalle = dtComprobante.Rows(0)("CantidadDetalle").ToString
            Else
                ' Reached when the header row carries IdComprobante of 0 or less; that row's
                ' Mensaje text becomes the logged and returned reason.
                oSqlTransaction.Rollback()
                Dim oErrorLog As ErrorLog = New ErrorLog
                oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegCab"
                oErrorLog.Errores = dtComprobante.Rows(0)("Mensaje").ToString
                MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                Return False
            End If


            ' Gate on stage A's flag before running stage B.
            If exito = 1 Then

                exito = 0
                Dim listComprobanteMotivos As IList(Of ENComprobanteMotivoDocumento) = oENComprobante.ComprobanteMotivosDocumentos
                dtComprobante = oADComprobante.RegistrarDetalles_B(oENComprobante, oENComprobante_dt, IdComprobante, oSqlTransaction, cn)
                If Not (dtComprobante IsNot Nothing AndAlso dtComprobante.Columns.Count > 0) OrElse Not (dtComprobante.Rows.Count > 0) Then
                    oSqlTransaction.Rollback()
                    Dim oErrorLog As ErrorLog = New ErrorLog
                    oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegDetB"
                    oErrorLog.Errores = "No se pudo obtener registro del Comprobante"
                    MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                    ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                    Return False
                End If
                exito = dtComprobante.Rows(0)("IdComprobante").ToString

            Else

                ' dtComprobante still holds stage A's result here, so stage A's Mensaje text is
                ' what gets logged and returned.
                oSqlTransaction.Rollback()
                Dim oErrorLog As ErrorLog = New ErrorLog
                oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegDetA"
                oErrorLog.Errores = dtComprobante.Rows(0)("Mensaje").ToString
                MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                Return False

            End If

            ' Gate on stage B's flag before running stage C; the Else branch reports stage B's
            ' Mensaje.
            If exito = 1 Then

                exito = 0
                dtComprobante = oADComprobante.RegistrarDetalles_C(oENComprobante, oENComprobante_dt, IdComprobante, oSqlTransaction, cn)
                If Not (dtComprobante IsNot Nothing AndAlso dtComprobante.Columns.Count > 0) OrElse Not (dtComprobante.Rows.Count > 0) Then
                    oSqlTransaction.Rollback()
                    Dim oErrorLog As ErrorLog = New ErrorLog
                    oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegDetC"
                    oErrorLog.Errores = "No se pudo obtener registro del Comprobante"
                    MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                    ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                    Return False
                End If
                exito = dtComprobante.Rows(0)("IdComprobante").ToString

            Else

                oSqlTransaction.Rollback()
                Dim oErrorLog As ErrorLog = New ErrorLog
                oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegDetB"
                oErrorLog.Errores = dtComprobante.Rows(0)("Mensaje").ToString
                MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                Return False

            End If

            ' After stage C only a flag of exactly 0 rolls back. Any other value falls through to
            ' the commit.
            If exito = 0 Then

                oSqlTransaction.Rollback()
                Dim oErrorLog As ErrorLog = New ErrorLog
                oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total.RegDetC"
                oErrorLog.Errores = dtComprobante.Rows(0)("Mensaje").ToString
                MsgError = "Grupo:" & oErrorLog.AccesoDatos & "| Mensaje:" & oErrorLog.Errores
                ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
                Return False

            End If
            ' MsgError is set before Commit. If Commit throws, the Catch block composes its
            ' message from this text, or from the closing-error text if the rollback also fails.
            MsgError = "Registrado Correctamente"
            oSqlTransaction.Commit()

            Return True

        Catch ex As Exception
            ' The rollback has its own Try. If it throws, MsgError is replaced with the
            ' closing-error text before the database error is appended. Finally closes the
            ' connection on every path.
            Try
                oSqlTransaction.Rollback()
            Catch ex2 As Exception
                MsgError = "Error Al cerrar la conexion, "
            End Try
            Dim oErrorLog As ErrorLog = New ErrorLog
            oErrorLog.AccesoDatos = "DLL_LogicaNegocio.LNComprobante.Registro_Total"
            oErrorLog.Errores = ex.Source & " - " & ex.Message
            ErrorLog.GuardarErrores(oErrorLog, ErrorLog.Mensaje.ErrorAccesoDatos)
            MsgError = MsgError & "Error al registrar en la Base de Datos - " & ex.Message
            Return False
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Obtiene el archivo XML a descargar según la identidad del comprobante.
    ''' </summary>
    Public Function ListarXML(ByRef oENComprobante As ENComprobante) As Boolean
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim oDataTable As New DataTable

        ' oENComprobante, passed ByRef, is filled in place from the first row only. The Encoding
        ' column is stored in CodigoCliente, and ArchivoXML must hold binary data for the Byte()
        ' cast to succeed.
        oDataTable = oADComprobante.ListarXML(oENComprobante)
        If oDataTable.Rows.Count >= 1 Then
            oENComprobante.NombreArchivoXML = oDataTable.Rows(0)("NombreArchivoXML").ToString
            oENComprobante.ArchivoXML = CType(oDataTable.Rows(0)("ArchivoXML"), Byte())
            oENComprobante.CodigoCliente = oDataTable.Rows(0)("Encoding").ToString
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ActualizarObtencionXML(ByVal oENComprobante As ENComprobante) As Boolean
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        ' The update's outcome is not inspected. The function returns True once the call
        ' completes without an exception.
        oADComprobante.ActualizarObtencionXML(oENComprobante)
        Return True
    End Function

    ''' <summary>
    ''' Returns the stored key converted from its text form, or 0 when the lookup gives Nothing or
    ''' no rows, so 0 means "not found" to callers.
    ''' </summary>
    Public Function ObtenerIdComprobante(ByRef oENComprobante As Libreria.XML.Facturacion.ENComprobante) As Integer
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim oDataTable As New DataTable

        oDataTable = oADComprobante.ObtenerIdComprobante(oENComprobante)
        If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count >= 1 Then
            Return CType(oDataTable.Rows(0)("IdComprobante").ToString, Integer)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Obtiene el archivo PDF a descargar según los parámetros enviados (RucEmisor-Serie-Numero-TipoComprobante).
    ''' </summary>
    Public Function ObternerPDF(ByVal oENComprobante As Libreria.XML.Facturacion.ENComprobante) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        ObternerPDF = oADComprobante.ObternerPDF(oENComprobante)
    End Function

    ''' <summary>
    ''' TipoArchivo is forwarded unchanged and is not checked at this layer.
    ''' </summary>
    Public Function ObternerPDF_XML_Proveedor(ByVal oENPeticion As ENPeticion, ByVal TipoArchivo As String) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        ObternerPDF_XML_Proveedor = oADComprobante.ObternerPDF_XML_Proveedor(oENPeticion, TipoArchivo)
    End Function

    ''' <summary>
    ''' Consulta si un comprobante ya fue otorgado
    ''' </summary>
    Public Function OtorgarComprobante(ByVal oENComprobanteOtorgar As ENComprobanteOtorgar, ByVal IdEmpresa As Integer) As ENComprobanteOtorgado
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim oDataTable As DataTable
        ' The reply echoes Serie, Numero and TipoComprobante before the lookup. Even an exception
        ' therefore returns them, together with a fixed message.
        Dim oENComprobanteOtorgado As New ENComprobanteOtorgado
        Try
            oENComprobanteOtorgado.Serie = oENComprobanteOtorgar.Serie
            oENComprobanteOtorgado.Numero = oENComprobanteOtorgar.Numero
            oENComprobanteOtorgado.TipoComprobante = oENComprobanteOtorgar.TipoComprobante
            oENComprobanteOtorgado.Mensaje = ""
            oDataTable = oADComprobante.OtorgarComprobante(oENComprobanteOtorgar, IdEmpresa)
            If oDataTable IsNot Nothing AndAlso oDataTable.Rows.Count >= 1 Then
                oENComprobanteOtorgado.Mensaje = oDataTable.Rows(0)("Motivo").ToString
                ' Estado "1" sets Registro to False, and any other value sets it to True. With no
                ' rows, Mensaje stays empty and Registro is not assigned here.
                If oDataTable.Rows(0)("Estado").ToString = "1" Then
                    oENComprobanteOtorgado.Registro = False
                Else
                    oENComprobanteOtorgado.Registro = True
                End If
            End If
        Catch ex As Exception
            oENComprobanteOtorgado.Registro = False
            oENComprobanteOtorgado.Mensaje = "Error al intento de Otorgarlo"
        End Try
        Return oENComprobanteOtorgado
    End Function

    ''' <summary>
    ''' Verifica el estado o la existencia de un comprobante
    ''' </summary>
    Public Function ValidarEstadoComprobante(ByVal oENComprobante As Libreria.XML.Facturacion.ENComprobante, ByRef CadenaError As String) As Boolean
        Dim oADComprobante As New ADComprobante
        ' The first cell of the first row decides the result: above 0 rejects, with the second
        ' cell as the reason, and 0 or below passes. Example: a row (2, text) returns False with
        ' CadenaError set to that text. A Nothing result rejects with a fixed message.
        Dim oDataTable As DataTable = oADComprobante.ComprobanteValidarEstado(oENComprobante)
        If oDataTable IsNot Nothing Then
            If CInt(oDataTable.Rows(0)(0).ToString) > 0 Then
                CadenaError = oDataTable.Rows(0)(1).ToString
                Return False
            End If
        Else
            CadenaError = "Error al validar estado del comprobante"
            Return False
        End If
        Return True
    End Function

    Public Function ListarComprobantesProveedor(ByVal entidad As DLL_EntidadNegocio.ENPeticionRpta) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Return oADComprobante.ListarComprobantesProveedor(entidad)
    End Function

    Public Function Registro_Adjuntos(ByVal oENComprobanteAdjuntos As ENSRegistrarAdjunto, ByVal lista As DataTable) As Boolean
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        Return oADAdjunto.Registro_Adjuntos(oENComprobanteAdjuntos, lista)
    End Function

    Public Function validar_Adjuntos(ByVal oENComprobanteAdjuntos As ENSRegistrarAdjunto) As String
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        ' Returns the first cell of the first row as text, without parsing it.
        Dim SMaximoAdjuntos As String = oADAdjunto.validar_adjuntos(oENComprobanteAdjuntos).Rows(0)(0).ToString()
        Return SMaximoAdjuntos
    End Function

    Public Function validar_TamañoMB_Empresa(ruc As String) As Double
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        ' The first cell is parsed with CDbl, which follows the current culture's decimal
        ' separator.
        Return CDbl(oADAdjunto.validar_tamaño_MB(ruc).Rows(0)(0).ToString())
    End Function

    Public Function ListaDocumentoAdjunto(ByVal IdEmpresa As Integer, ByVal TipoConsulta As Integer, ByVal TipoConsultaComprobante As Integer, ByVal FechaConsulta As Date) As DataTable
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        ' A table that has columns but no rows is still returned. Only Nothing or a table without
        ' columns becomes Nothing.
        Dim ltsAdjuntos As DataTable = oADAdjunto.ListaDocumentoAdjunto(IdEmpresa, TipoConsulta, TipoConsultaComprobante, FechaConsulta)
        If ltsAdjuntos IsNot Nothing Then
            If ltsAdjuntos.Columns.Count >= 1 Then
                Return ltsAdjuntos
            End If
        End If
        Return Nothing
    End Function

    Public Function ActualizarListaDocumentoAdjunto(ByVal TipoConsulta As Integer, ByVal TipoConsultaComprobante As Integer, ByVal FechaConsulta As Date, ByVal dtAdjuntos As DataTable) As Boolean
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        Return oADAdjunto.ActualizarListaDocumentoAdjunto(TipoConsulta, TipoConsultaComprobante, FechaConsulta, dtAdjuntos)
    End Function

    Public Function ConsultarAdjunto(ByVal IdEmpresa As Integer, ByVal oENPeticion As ENPeticionAdjunto) As DataTable
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        Dim ltsAdjuntos As DataTable = oADAdjunto.ConsultarAdjunto(IdEmpresa, oENPeticion)
        If ltsAdjuntos IsNot Nothing Then
            ' Unlike ListaDocumentoAdjunto, an empty table also maps to Nothing here, so callers
            ' need only a Nothing check.
            If ltsAdjuntos.Rows.Count >= 1 And ltsAdjuntos.Columns.Count >= 1 Then
                Return ltsAdjuntos
            End If
        End If
        Return Nothing
    End Function

    Public Function ValidarExtenciones(ByVal Idempresa As Integer, extencion As String) As DataTable
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        Dim sExtencion As String = ""
        ' The trimmed extension loses its first character, so ".pdf" becomes "pdf". A blank or
        ' whitespace-only value is sent as an empty string.
        If extencion.Trim().Length > 0 Then
            sExtencion = extencion.Trim().Remove(0, 1)
        Else
            sExtencion = ""
        End If

        Dim dtTabla As DataTable = oADAdjunto.ValidarExtenciones(Idempresa, sExtencion)

        Return dtTabla
    End Function

    Public Function ConsultarEstadoComprobante(ByVal objpar As ENPeticionInformacionComprobante, idempresa As Integer) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.ConsultarEstadoComprobante(objpar, idempresa)
        Return dtResultado
    End Function

    Public Function ValidarTipoIntegracion(ByVal objpar As Libreria.XML.Facturacion.ENIntegracion) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.ValidarTipoIntegracion(objpar)
        Return dtResultado
    End Function

    Public Function SacarNetwork() As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.SacarNetwork()
        Return dtResultado
    End Function

    Public Function ListarCorreoEmisorReceptor(ByVal Idempresa As Integer) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.ListarCorreoEmisorReceptor(Idempresa)
        Return dtResultado
    End Function

    Public Function ListarTipoPlantillasCorreos() As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.ListarTipoPlantillasCorreos()
        Return dtResultado
    End Function

    ''' <summary>
    ''' Checks each requested template code against the catalogue. It returns 1 when all codes
    ''' match, which includes an empty list. It returns -1 at the first Nothing or empty Template,
    ''' and 0 at the first code missing from the catalogue. The scan stops at the first problem, so
    ''' an unknown code earlier in the list hides an empty one later.
    ''' </summary>
    Public Function ValidarExistenciaTipoPlantilla(ByVal ListaCorreosTerceros As System.Collections.Generic.List(Of ENCorreoTerceros)) As Int32
        Dim Existe As Int32 = 1
        Dim correcto As Boolean = False

        ' The catalogue is loaded once before the loop and reused for every entry.
        Dim dtTipoPlantillas As DataTable = ListarTipoPlantillasCorreos()
        For i = 0 To ListaCorreosTerceros.Count - 1
            correcto = False
            If ListaCorreosTerceros(i).Template Is Nothing OrElse ListaCorreosTerceros(i).Template = "" Then
                Existe = -1
                Exit For
            End If
            For j = 0 To dtTipoPlantillas.Rows.Count - 1
                ' Both sides are upper-cased, so the comparison ignores case: "abc" matches a
                ' codigo of "ABC".
                If ListaCorreosTerceros(i).Template.ToUpper = dtTipoPlantillas.Rows(j)("codigo").ToString.ToUpper Then
                    correcto = True
                    Exit For
                End If
            Next
            If correcto = False Then
                Existe = 0
                Exit For
            End If
        Next
        Return Existe
    End Function

    Public Function RutaMapeoSoap(ByVal Codigo As String) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.RutaMapeoSoap(Codigo)
        Return dtResultado
    End Function

    ''' <summary>
    ''' The RUC comes from oGeneral's company, but a non-null oENResumen.RucEmpresa overrides it.
    ''' With neither, an empty string is sent to the lookup.
    ''' </summary>
    Public Function ValidarRegistroMapeo(ByVal Codigo As String, Optional oGeneral As General = Nothing, Optional oENResumen As ENResumen = Nothing) As Boolean
        Dim RucEmpresa As String = ""
        Dim vMapear As Boolean = False
        If oGeneral IsNot Nothing Then
            If oGeneral.oENEmpresa IsNot Nothing Then
                If oGeneral.oENEmpresa.Ruc IsNot Nothing Then
                    RucEmpresa = oGeneral.oENEmpresa.Ruc
                End If
            End If
        End If

        If oENResumen IsNot Nothing Then
            If oENResumen.RucEmpresa IsNot Nothing Then
                RucEmpresa = oENResumen.RucEmpresa
            End If
        End If
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.ValidarRegistroMapeo(RucEmpresa)
        ' Codigo names a column of the settings row, and its text must parse as Boolean. With no
        ' settings row, mapping defaults to True; a Nothing result gives False.
        If dtResultado IsNot Nothing Then
            If dtResultado.Rows.Count > 0 Then
                If CBool(dtResultado.Rows(0)(Codigo).ToString) Then
                    vMapear = True
                End If
            Else
                vMapear = True
            End If
        End If

        Return vMapear
    End Function

    Public Function ValidarTipoGeneracion(ByVal TipoIntegracion As String) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.ValidarTipoGeneracion(TipoIntegracion)
        Return dtResultado
    End Function

    Public Function ValidarTipoAutenticacion(ByVal CodigoAutenticacion As String, ByVal IdEmpresa As Integer) As DataTable
        Dim oADComprobante As New DLL_AccesoDatos.ADComprobante
        Dim dtResultado As DataTable = oADComprobante.ValidarTipoAutenticacion(CodigoAutenticacion, IdEmpresa)
        Return dtResultado
    End Function

    Public Function ValidarNombre_Adjunto(ByVal oENComprobanteAdjunto As ENSRegistrarAdjunto, ByVal NombreActualArchivo As String) As Boolean
        Dim oADAdjunto As New DLL_AccesoDatos.ADAdjunto
        Return oADAdjunto.ValidarNombre_Adjunto(oENComprobanteAdjunto, NombreActualArchivo)
    End Function

    Function VerificarSolicitudDeAnulacion(ByVal idEmpresa As Integer, ByVal idCliente As Integer) As Integer
        Dim lADComprobante = New DLL_AccesoDatos.ADComprobante
        Return lADComprobante.VerificarSolicitudDeAnulacion(idEmpresa, idCliente)
    End Function


End Class

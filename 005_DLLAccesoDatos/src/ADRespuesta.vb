' Reads response, error and retry data for billing tracking records through stored procedures in
' the Facturacion schema. Each method fills a SqlCommand with parameters only and hands it, with
' the procedure name, to ADMetodosADO.FillDataTable. Listar maps rows into ADRespuestaLista
' objects, the summary methods return the raw DataTable, and the error and retry lookups flatten
' one column into a list of strings. On failure, Listar and ListaRespuestasResumen log and return
' Nothing, while the lookups by IdSeguimiento log and rethrow.
Imports DLL_EntidadNegocio
Imports System.Data
Imports log4net
Public Class ADRespuesta
    Public ParamConf As New ENxmlFACT
    Public oENxmlFACT As New ENxmlFACT
    ''' <summary>
    ''' Logger tied to ADRespuesta; every Catch in this class writes the full exception here.
    ''' </summary>
    Private log As ILog = LogManager.GetLogger(GetType(ADRespuesta))

	''' <summary>
	''' Lists responses for the company in MaestroActivos, filtered by a one-character Codigo and a
	''' request date. Every column goes through ToString, so DBNull becomes an empty string and
	''' dates and ids arrive as text.
	''' </summary>
	Public Function Listar(ByVal oENPeticionRpta As ENPeticionRpta, ByVal MaestroActivos As ENMaestrosActivos) As List(Of ADRespuestaLista)
		Dim cmd As New SqlClient.SqlCommand
		Dim oADRespuestaLista As New ADRespuestaLista
		Dim lstRespuesta As New List(Of ADRespuestaLista)
		With cmd.Parameters
			.Add(New SqlClient.SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = MaestroActivos.IdEmpresa
			.Add(New SqlClient.SqlParameter("@Codigo", SqlDbType.Char, 1)).Value = oENPeticionRpta.Codigo
			.Add(New SqlClient.SqlParameter("@FechaPeticion", SqlDbType.DateTime)).Value = oENPeticionRpta.FechaPeticion
		End With
		Try
			' The command carries only parameters; FillDataTable is given the procedure name to
			' run it under.
			Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_Respuestas_lst", cmd)
			For i As Integer = 0 To dt.Rows.Count - 1
				' A new instance for each row is required; reusing one object would leave the list
				' holding the same last row repeatedly.
				oADRespuestaLista = New ADRespuestaLista()
				With oADRespuestaLista
					.DescripcionRespuesta = dt.Rows(i)("DescripcionRespuesta").ToString()
					.FechaRespuesta = dt.Rows(i)("FechaRespuesta").ToString()
					.IdDocumentoCliente = dt.Rows(i)("IdDocumentoCliente").ToString()
					.IdSeguimiento = dt.Rows(i)("IdSeguimiento").ToString()
					.Numero = dt.Rows(i)("Numero").ToString()
					.Respuesta = dt.Rows(i)("Respuesta").ToString()
					.Serie = dt.Rows(i)("Serie").ToString()
					.Tipo = dt.Rows(i)("Tipo").ToString()
				End With
				lstRespuesta.Add(oADRespuestaLista)
			Next
			Return lstRespuesta
		Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            ' Nothing signals a failure, whereas an empty list means no rows matched, so callers
            ' must check for both.
            Return Nothing
		End Try
	End Function
    ''' <summary>
    ''' Returns the Descripcion column of each error row for one tracking id, in the order the
    ''' procedure returns them.
    ''' </summary>
    Public Function ListaErrores(ByVal IdSeguimiento As Integer) As List(Of String)
        Dim lstDescripcionError As New List(Of String)
        Dim oADErrorSunat As New ADErrorSunat
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            .Add(New SqlClient.SqlParameter("@IdSeguimiento", SqlDbType.Int)).Value = IdSeguimiento
        End With
        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_SeguimientoErrores_lst", cmd)
            For i As Integer = 0 To dt.Rows.Count - 1
                lstDescripcionError.Add(dt.Rows(i)("Descripcion").ToString())
            Next
            Return lstDescripcionError
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            ' The new exception keeps only the message; the original type and stack survive only
            ' in the log entry written just before.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same filters as Listar, but returns the table unmapped. Codigo is converted with ToString
    ''' before being sent as a single character.
    ''' </summary>
    Public Function ListaRespuestasResumen(ByVal oENPeticionRespuestaResumen As ENPeticionRespuestaResumen, ByVal MaestroActivos As ENMaestrosActivos) As DataTable
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            .Add(New SqlClient.SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = MaestroActivos.IdEmpresa
            .Add(New SqlClient.SqlParameter("@Codigo", SqlDbType.Char, 1)).Value = oENPeticionRespuestaResumen.Codigo.ToString
            .Add(New SqlClient.SqlParameter("@FechaPeticion", SqlDbType.DateTime)).Value = oENPeticionRespuestaResumen.FechaPeticion

        End With
        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_RespuestasResumen_lst", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            ' As in Listar, Nothing here means the query failed.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw summary control rows for one tracking id and rethrows on failure instead of
    ''' returning Nothing.
    ''' </summary>
    Public Function ListaMotivosResumen(ByVal IdSeguimiento As Integer) As DataTable
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            .Add(New SqlClient.SqlParameter("@IdSeguimiento", SqlDbType.Int)).Value = IdSeguimiento
        End With
        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_SeguimientoResumenControl_lst", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same shape as ListaErrores, but it reads the DescripcionProceso column from the retry-reason
    ''' procedure.
    ''' </summary>
    Public Function ListaReintento(ByVal IdSeguimiento As Integer) As List(Of String)
        Dim lstDescripcionError As New List(Of String)
        Dim oADErrorSunat As New ADErrorSunat
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            .Add(New SqlClient.SqlParameter("@IdSeguimiento", SqlDbType.Int)).Value = IdSeguimiento
        End With
        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("facturacion.uspListaMotivoReintento", cmd)
            For i As Integer = 0 To dt.Rows.Count - 1
                lstDescripcionError.Add(dt.Rows(i)("DescripcionProceso").ToString())
            Next
            Return lstDescripcionError
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class

''' <summary>
''' Plain holder for one row mapped by Listar. Every property is a String, including the date and
''' the tracking id, so callers must parse them themselves.
''' </summary>
Public Class ADRespuestaLista

#Region "Propiedades"

	Private _IdDocumentoCliente As String
	Public Property IdDocumentoCliente() As String
		Get
			Return _IdDocumentoCliente
		End Get
		Set(ByVal Value As String)
			_IdDocumentoCliente = Value
		End Set
	End Property

	Private _Respuesta As String
	Public Property Respuesta() As String
		Get
			Return _Respuesta
		End Get
		Set(ByVal Value As String)
            _Respuesta = Value
        End Set
    End Property
	Private _FechaRespuesta As String
	Public Property FechaRespuesta() As String
		Get
			Return _FechaRespuesta
		End Get
		Set(ByVal Value As String)
            _FechaRespuesta = Value
        End Set
    End Property
	Private _DescripcionRespuesta As String
	Public Property DescripcionRespuesta() As String
		Get
			Return _DescripcionRespuesta
		End Get
		Set(ByVal Value As String)
			_DescripcionRespuesta = Value
		End Set
	End Property
    Private _IdSeguimiento As String
	Public Property IdSeguimiento() As String
		Get
			Return _IdSeguimiento
		End Get
		Set(ByVal Value As String)
            _IdSeguimiento = Value
        End Set
    End Property
	Private _Tipo As String
	Public Property Tipo() As String
		Get
			Return _Tipo
		End Get
		Set(ByVal Value As String)
			_Tipo = Value
		End Set
	End Property
	Private _Serie As String
	Public Property Serie() As String
		Get
			Return _Serie
		End Get
		Set(ByVal Value As String)
			_Serie = Value
		End Set
	End Property
	Private _Numero As String
	Public Property Numero() As String
		Get
            Return _Numero
        End Get
        Set(ByVal Value As String)
            _Numero = Value
        End Set
    End Property

#End Region
#Region "Fin de Clase"
End Class
#End Region

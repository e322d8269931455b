' Stores consolidated summary documents, their comprobante lists and their tracking XML, and reads
' them back, through stored procedures in the Facturacion schema. The three registration methods
' each declare an Int output parameter first and return the integer result of
' ADMetodosADO.ExecuteNonQuery_ReturnID. Detail and tax rows, and the comprobante list, travel as
' table-valued parameters. Listar returns the procedure's output as a DataSet. Every failure is
' logged and rethrown as a new Exception carrying only the message.
Imports Libreria.XML.Facturacion
Imports System.Data
Imports log4net
Public Class ADResumenComprobante
    Public ParamConf As New ENxmlFACT
    Public oENxmlFACT As New ENxmlFACT
    Private log As ILog = LogManager.GetLogger(GetType(ADResumenComprobante))

    ''' <summary>
    ''' On failure, cadenaError receives the message before the exception is rethrown, so callers
    ''' get the text both ways. IdResumenCliente is an Integer but is sent through a VarChar(50)
    ''' parameter, so it arrives as text.
    ''' </summary>
    Public Function RegistrarTotal(ByVal oENResumen As DLL_EntidadNegocio.ENResumen, ByVal Codigo As String,
                                   ByVal dtResumenDetalle As DataTable, ByVal dtResumenDetalleImpuestos As DataTable, ByVal IdResumenCliente As Integer, ByVal TipoGeneracion As String, ByRef cadenaError As String) As Integer
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            .Add(New SqlClient.SqlParameter("@Id", SqlDbType.Int)).Direction = ParameterDirection.Output
            .Add(New SqlClient.SqlParameter("@CodigoGenerado", SqlDbType.VarChar, 50)).Value = Codigo
            .Add(New SqlClient.SqlParameter("@FechaGeneracion", SqlDbType.DateTime)).Value = oENResumen.FechaGeneracion
            .Add(New SqlClient.SqlParameter("@FechaEmision", SqlDbType.DateTime)).Value = oENResumen.FechaEmision
            .Add(New SqlClient.SqlParameter("@RucEmpresa", SqlDbType.VarChar, 11)).Value = oENResumen.RucEmpresa
            .Add(New SqlClient.SqlParameter("@IdConsolidadoCliente", SqlDbType.VarChar, 50)).Value = IdResumenCliente
            ' Table-valued parameters: each DataTable's columns must match, in order and type, the
            ' table type the procedure declares, or the call fails.
            .Add(New SqlClient.SqlParameter("@ConsolidadoDetalle", SqlDbType.Structured)).Value = dtResumenDetalle
            .Add(New SqlClient.SqlParameter("@ConsolidadoDetalleImpuesto", SqlDbType.Structured)).Value = dtResumenDetalleImpuestos
            .Add(New SqlClient.SqlParameter("@TipoGeneracion", SqlDbType.Char, 3)).Value = TipoGeneracion
        End With
        Try
            Return ADMetodosADO.ExecuteNonQuery_ReturnID("Facturacion.usp_Consolidado_Reg_WS", cmd)
        Catch ex As Exception
            cadenaError = ex.Message
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Links a list of comprobantes, passed as a table-valued parameter, to an existing
    ''' consolidated document identified by IdResumen and the RUC.
    ''' </summary>
    Public Function RegistrarListadoComprobante(ByVal oENResumenComprobante As DLL_EntidadNegocio.ENResumenComprobante, ByVal dtComprobanteResumen As DataTable) As Integer
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            .Add(New SqlClient.SqlParameter("@Id", SqlDbType.Int)).Direction = ParameterDirection.Output
            .Add(New SqlClient.SqlParameter("@IdConsolidado", SqlDbType.Int)).Value = oENResumenComprobante.IdResumen
            .Add(New SqlClient.SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = oENResumenComprobante.Ruc
            .Add(New SqlClient.SqlParameter("@Comprobantes", SqlDbType.Structured)).Value = dtComprobanteResumen
        End With
        Try
            Return ADMetodosADO.ExecuteNonQuery_ReturnID("Facturacion.usp_ComprobanteConsolidado_Reg", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function Listar(ByVal oENConsolidadoBoletas As Libreria.XML.Facturacion.ENConsolidadoBoletas) As DataSet
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            ' The consolidated id is sent as a Char parameter with no declared size.
            .Add(New SqlClient.SqlParameter("@Id", SqlDbType.Char)).Value = oENConsolidadoBoletas.IdConsolidado
        End With
        Try
            Return ADMetodosADO.FillDataSet("Facturacion.usp_Consolidado_lst_WS", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function RegistrarSeguimientoConsolidado(ByVal oENComprobanteSeguimiento As Libreria.XML.Facturacion.ENComprobanteSeguimiento) As Integer
        Dim cmd As New SqlClient.SqlCommand
        With cmd.Parameters
            .Add(New SqlClient.SqlParameter("@ID", SqlDbType.Int)).Direction = ParameterDirection.Output
            .Add(New SqlClient.SqlParameter("@IdConsolidado", SqlDbType.Int)).Value = oENComprobanteSeguimiento.IdComprobante
            .Add(New SqlClient.SqlParameter("@ArchivoXML", SqlDbType.VarBinary)).Value = oENComprobanteSeguimiento.ArchivoXML
            .Add(New SqlClient.SqlParameter("@NombreArchivoXML", SqlDbType.VarChar, 50)).Value = oENComprobanteSeguimiento.NombreArchivoXML
        End With
        Try
            Return ADMetodosADO.ExecuteNonQuery_ReturnID("Facturacion.usp_Seguimiento_Resumen_ins", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class

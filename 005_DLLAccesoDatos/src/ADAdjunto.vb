Imports System.Data.SqlClient
Imports DLL_EntidadNegocio
Imports log4net

''' <summary>
''' Attachments of issued receipts: the checks before storing them, the store itself, and the
''' queries of the attachments of a receipt or of a company from a date. Queries log and rethrow
''' their errors; the two writes log them and return False.
''' </summary>
Public Class ADAdjunto
    Private log As ILog = LogManager.GetLogger(GetType(ADAdjunto))

    ''' <summary>
    ''' Stores the files of lista (item, NombreArchivo, Archivo, Tamanio) for the receipt.
    ''' </summary>
    Public Function Registro_Adjuntos(ByVal oENComprobanteAdjuntos As ENSRegistrarAdjunto, ByVal lista As DataTable) As Boolean
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = oENComprobanteAdjuntos.Ruc
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 20)).Value = oENComprobanteAdjuntos.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobanteAdjuntos.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobanteAdjuntos.Numero
            .Add(New SqlParameter("@Adjuntos", SqlDbType.Structured)).Value = lista
        End With
        Try
            ADMetodosADO.ExecuteNonQuery("[Facturacion].[usp_Adjunto_ins]", cmd)
            Return True
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first cell is the text "company,reference,receipt" of three flags, "0" meaning no.
    ''' </summary>
    Public Function validar_adjuntos(ByVal oENComprobanteAdjuntos As ENSRegistrarAdjunto) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = oENComprobanteAdjuntos.Ruc
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 20)).Value = oENComprobanteAdjuntos.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobanteAdjuntos.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobanteAdjuntos.Numero
        End With
        Try
            Return ADMetodosADO.FillDataTable("[Facturacion].[usp_Adjunto_Validar]", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The first cell is the size limit of one file for the company, in MB.
    ''' </summary>
    Public Function validar_tamaño_MB(ByVal ruc As String) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = ruc
        End With
        Try
            Return ADMetodosADO.FillDataTable("[Facturacion].[usp_Adjunto_TamanioMB]", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Attachments of the company's documents from FechaConsulta, one row per file; TipoConsulta 2
    ''' gives only those not yet listed.
    ''' </summary>
    Public Function ListaDocumentoAdjunto(ByVal IdEmpresa As Integer, ByVal TipoConsulta As Integer, ByVal TipoConsultaComprobante As Integer, ByVal FechaConsulta As Date) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
            .Add(New SqlParameter("@TipoConsulta", SqlDbType.Int)).Value = TipoConsulta
            .Add(New SqlParameter("@TipoConsultaComprobante", SqlDbType.Int)).Value = TipoConsultaComprobante
            .Add(New SqlParameter("@FechaConsulta", SqlDbType.DateTime)).Value = FechaConsulta
        End With
        Try
            Return ADMetodosADO.FillDataTable("[Facturacion].[usp_Adjunto_lst]", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks as delivered the attachments whose IddocEx are in dtAdjuntos.
    ''' </summary>
    Public Function ActualizarListaDocumentoAdjunto(ByVal TipoConsulta As Integer, ByVal TipoConsultaComprobante As Integer, ByVal FechaConsulta As Date, ByVal dtAdjuntos As DataTable) As Boolean
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@TipoConsulta", SqlDbType.Int)).Value = TipoConsulta
            .Add(New SqlParameter("@TipoConsultaComprobante", SqlDbType.Int)).Value = TipoConsultaComprobante
            .Add(New SqlParameter("@FechaConsulta", SqlDbType.DateTime)).Value = FechaConsulta
            .Add(New SqlParameter("@IddocEx", SqlDbType.Structured)).Value = dtAdjuntos
        End With
        Try
            ADMetodosADO.ExecuteNonQuery("[Facturacion].[usp_Adjunto_upd]", cmd)
            Return True
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One attachment of a receipt: Busqueda ("2" when the receipt does not exist), NombreArchivo
    ''' and Archivo.
    ''' </summary>
    Public Function ConsultarAdjunto(ByVal IdEmpresa As Integer, ByVal oENPeticion As ENPeticionAdjunto) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
            .Add(New SqlParameter("@RucEmisor", SqlDbType.VarChar, 11)).Value = oENPeticion.RucEmisor
            .Add(New SqlParameter("@RucReceptor", SqlDbType.VarChar, 15)).Value = oENPeticion.RucReceptor
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 20)).Value = oENPeticion.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENPeticion.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENPeticion.Numero
            .Add(New SqlParameter("@Item", SqlDbType.Int)).Value = oENPeticion.Item
            .Add(New SqlParameter("@TipoPeticion", SqlDbType.Int)).Value = oENPeticion.TipoPeticion
        End With
        Try
            Return ADMetodosADO.FillDataTable("[Facturacion].[usp_Adjunto_Consultar]", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The first cell is greater than 0 when the extension (without its dot) is allowed for the
    ''' company.
    ''' </summary>
    Public Function ValidarExtenciones(ByVal Idempresa As Integer, ByVal extencion As String) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = Idempresa
            .Add(New SqlParameter("@Extension", SqlDbType.VarChar, 10)).Value = extencion
        End With
        Try
            Return ADMetodosADO.FillDataTable("[Facturacion].[usp_Adjunto_ValidarExtension]", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' True when the receipt already has an attachment with this name.
    ''' </summary>
    Public Function ValidarNombre_Adjunto(ByVal oENComprobanteAdjunto As ENSRegistrarAdjunto, ByVal NombreActualArchivo As String) As Boolean
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = oENComprobanteAdjunto.Ruc
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 20)).Value = oENComprobanteAdjunto.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = oENComprobanteAdjunto.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = oENComprobanteAdjunto.Numero
            .Add(New SqlParameter("@NombreArchivo", SqlDbType.VarChar)).Value = NombreActualArchivo
        End With
        Try
            ' The scalar is a count; "" (no row) reads as 0.
            Return Val(ADMetodosADO.ExecuteScalar("[Facturacion].[usp_Adjunto_ValidarNombre]", cmd)) > 0
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class

' Provides data access for company records: lookups by RUC or id, insertion, update, a search
' listing, a per-company equivalence table and an email validation query. Each method builds a
' parameterised SqlCommand and runs it through ADMetodosADO under a stored procedure name. Error
' handling differs by method. Most readers return Nothing on failure, Actualizar and ListarEmpresa
' let exceptions through, and Registrar discards them.
Imports Libreria.XML.Facturacion
Imports System.Data.SqlClient
Imports Libreria.XML
Imports DLL_EntidadNegocio
Imports System.Xml.Serialization

Public Class ADEmpresa

#Region "Metodos"

    Public Function Listar_xRuc(ByVal RUC As String) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@ID", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' @RUC has no declared size, so the parameter takes its size from the value passed in.
            .Add(New SqlParameter("@RUC", SqlDbType.VarChar)).Value = RUC
        End With
        Try
            Return ADMetodosADO.FillDataTable("Maestro.usp_Empresa_lst_xRuc", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a company and returns the ExecuteNonQuery result. Ruc is sent as Char(11), so SQL
    ''' Server pads a shorter value with spaces; the other text fields have no declared size.
    ''' </summary>
    Public Function Registrar(ByVal oENEmpresa As ENEmpresa) As Integer
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@IdEstado", SqlDbType.Int)).Value = oENEmpresa.IdEstado
            .Add(New SqlParameter("@IdUsuario", SqlDbType.Int)).Value = oENEmpresa.IdUsuario
            .Add(New SqlParameter("@Ruc", SqlDbType.Char, 11)).Value = oENEmpresa.Ruc
            .Add(New SqlParameter("@NombreComercial", SqlDbType.VarChar)).Value = oENEmpresa.NombreComercial
            .Add(New SqlParameter("@RazonSocial", SqlDbType.VarChar)).Value = oENEmpresa.RazonSocial
            .Add(New SqlParameter("@CodDepartamento", SqlDbType.VarChar)).Value = oENEmpresa.CodDepartamento
            .Add(New SqlParameter("@CodProvincia", SqlDbType.VarChar)).Value = oENEmpresa.CodProvincia
            .Add(New SqlParameter("@CodDistrito", SqlDbType.VarChar)).Value = oENEmpresa.CodDistrito
            .Add(New SqlParameter("@Urbanizacion", SqlDbType.VarChar)).Value = oENEmpresa.Urbanizacion
            .Add(New SqlParameter("@Calle", SqlDbType.VarChar)).Value = oENEmpresa.Calle
            .Add(New SqlParameter("@IdPais", SqlDbType.Int)).Value = oENEmpresa.IdPais
        End With
        Try
            ' If this call throws, the exception is discarded and the function ends without a
            ' Return. The caller then receives Integer's default of 0.
            Return ADMetodosADO.ExecuteNonQuery("Maestro.usp_Empresa_ins", cmd)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Updates the company identified by IdEmpresa with the same fields as Registrar. Exceptions
    ''' reach the caller, so 0 means no matching row.
    ''' </summary>
    Public Function Actualizar(ByVal oENEmpresa As ENEmpresa) As Integer
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = oENEmpresa.IdEmpresa
            .Add(New SqlParameter("@IdEstado", SqlDbType.Int)).Value = oENEmpresa.IdEstado
            .Add(New SqlParameter("@IdUsuario", SqlDbType.Int)).Value = oENEmpresa.IdUsuario
            .Add(New SqlParameter("@Ruc", SqlDbType.Char, 11)).Value = oENEmpresa.Ruc
            .Add(New SqlParameter("@NombreComercial", SqlDbType.VarChar)).Value = oENEmpresa.NombreComercial
            .Add(New SqlParameter("@RazonSocial", SqlDbType.VarChar)).Value = oENEmpresa.RazonSocial
            .Add(New SqlParameter("@CodDepartamento", SqlDbType.VarChar)).Value = oENEmpresa.CodDepartamento
            .Add(New SqlParameter("@CodProvincia", SqlDbType.VarChar)).Value = oENEmpresa.CodProvincia
            .Add(New SqlParameter("@CodDistrito", SqlDbType.VarChar)).Value = oENEmpresa.CodDistrito
            .Add(New SqlParameter("@Urbanizacion", SqlDbType.VarChar)).Value = oENEmpresa.Urbanizacion
            .Add(New SqlParameter("@Calle", SqlDbType.VarChar)).Value = oENEmpresa.Calle
            .Add(New SqlParameter("@IdPais", SqlDbType.Int)).Value = oENEmpresa.IdPais
        End With
        Try
            Return ADMetodosADO.ExecuteNonQuery("Maestro.usp_Empresa_upd", cmd)
        Catch ex As Exception
            ' Throw without an operand rethrows the exception with its original stack trace
            ' intact.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the search listing. IdEstado, a search text and IdEmpresa are all passed through, and
    ''' the procedure decides how each one filters.
    ''' </summary>
    Public Function Listar(ByVal oENEmpresa As ENEmpresa) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@IdEstado", SqlDbType.Int)).Value = oENEmpresa.IdEstado
            ' The parameter size cuts Buscar to 20 characters before it reaches the procedure.
            .Add(New SqlParameter("@Buscar", SqlDbType.VarChar, 20)).Value = oENEmpresa.Buscar
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = oENEmpresa.IdEmpresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("Maestro.usp_Empresa_lst", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the query fails, which is distinct from an empty table for an id with
    ''' no rows.
    ''' </summary>
    Public Function ListarxId(ByVal IdEmpresa As Integer) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("Maestro.usp_Empresa_lst_xId", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same RUC lookup shape as ExistenciaEmpresa but has no Try, so connection or
    ''' procedure errors propagate to the caller instead of becoming Nothing.
    ''' </summary>
    Public Function ListarEmpresa(ByVal Ruc As String) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With
        Return ADMetodosADO.FillDataTable("Maestro.usp_Empresa_lst_Ruc", cmd)
    End Function

    ''' <summary>
    ''' Nothing here means the query failed. Otherwise the table carries whatever the procedure
    ''' reports for the RUC.
    ''' </summary>
    Public Function ExistenciaEmpresa(ByVal Ruc As String) As DataTable
        Dim cmd As New SqlCommand
        Try
            With cmd.Parameters
                .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
            End With
            Return ADMetodosADO.FillDataTable("Maestro.usp_EmpresaExistencia_lst", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function MaestroEquivalenciaEmpresa(ByVal IdEmpresa As Integer) As DataTable
        Dim cmd As New SqlCommand
        Try
            With cmd.Parameters
                ' The integer id is assigned to a VarChar(11) parameter, so ADO.NET sends it as
                ' decimal text; for example, 42 goes as '42'.
                .Add(New SqlParameter("@IdEmpresa", SqlDbType.VarChar, 11)).Value = IdEmpresa
            End With
            Return ADMetodosADO.FillDataTable("Facturacion.usp_MaestroEquivalenciaEmpresa_lst", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the email validation procedure for one company id. A failure yields Nothing and no
    ''' exception.
    ''' </summary>
    Public Function ValidarCorreo(ByVal Idempresa As Integer) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Idempresa", SqlDbType.Int)).Value = Idempresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("Facturacion.uspValidacionCorreo", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class

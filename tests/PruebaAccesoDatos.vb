Imports System.Data
Imports System.Data.SqlClient
Imports DLL_AccesoDatos
Imports Xunit

''' <summary>
''' Los ayudantes de ADMetodosADO sobre el sustituto de SQL Server, con la conexión que ADConexionBD arma
''' de la configuración que ADComprobante.CargarClase lee de ConfiguracionBD.xml.
''' </summary>
Public Class PruebaAccesoDatos

    Public Sub New()
        CargarConfiguracion()
    End Sub

    ''' <summary>Resultado de Facturacion.usp_ComprobanteValidarEstado_lst (1 = ya registrado), dentro o fuera de la transacción.</summary>
    Private Shared Function Estado(numero As String, idEmpresa As Integer, Optional conexion As SqlConnection = Nothing, Optional transaccion As SqlTransaction = Nothing) As Integer
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = "F903"
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = numero
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = "01"
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = idEmpresa
        End With
        Dim resultado = If(conexion Is Nothing, ADMetodosADO.FillDataTable("Facturacion.usp_ComprobanteValidarEstado_lst", cmd),
                           ADMetodosADO.FillDataTable_cn(conexion, "Facturacion.usp_ComprobanteValidarEstado_lst", cmd, transaccion))
        Return CInt(resultado.Rows(0)("Resultado"))
    End Function

    ' Sin transacción: el conjunto de resultados del procedimiento y su parámetro de salida @ID.
    <Fact>
    Public Sub LeeElResultadoYElValorDeSalidaSinTransaccion()
        Dim cmd As New SqlCommand
        Dim id = cmd.Parameters.Add(New SqlParameter("@ID", SqlDbType.Int) With {.Direction = ParameterDirection.Output})
        cmd.Parameters.Add(New SqlParameter("@RUC", SqlDbType.VarChar)).Value = RucEmpresa
        Dim empresa = ADMetodosADO.FillDataTable("Maestro.usp_Empresa_lst_xRuc", cmd)
        Assert.Equal(RucEmpresa, empresa.Rows(0)("RUC"))
        Assert.Equal(empresa.Rows(0)("IdEmpresa"), id.Value)
    End Sub

    ' En una transacción: el id de la empresa (salida), la cabecera y dos líneas por un parámetro de tabla;
    ' lo escrito se ve dentro de la transacción y deja de existir al deshacerla.
    <Fact>
    Public Sub RegistraConUnParametroDeTablaDentroDeUnaTransaccionYLaDeshace()
        Dim numero = NumeroNuevo()
        Dim idEmpresa As Integer
        Using conexion = ADMetodosADO.fcn_ObtenerConexion()
            conexion.Open()
            Dim transaccion = conexion.BeginTransaction()
            Dim cmd As New SqlCommand
            cmd.Parameters.Add(New SqlParameter("@ID", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@RUC", SqlDbType.VarChar)).Value = RucEmpresa
            idEmpresa = ADMetodosADO.ExecuteNonQuery_ReturnValue(conexion, "Maestro.usp_Empresa_lst_xRuc", cmd, "@ID", transaccion)
            Assert.True(idEmpresa > 0)

            cmd = New SqlCommand
            With cmd.Parameters
                .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = idEmpresa
                .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = "01"
                .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = "F903"
                .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = numero
                .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = "20100099999"
                .Add(New SqlParameter("@FechaEmision", SqlDbType.DateTime)).Value = Date.Today
            End With
            Dim idComprobante = CInt(ADMetodosADO.FillDataTable_cn(conexion, "Facturacion.usp_Comprobante_regCab", cmd, transaccion).Rows(0)("IdComprobante"))
            Assert.True(idComprobante > 0)

            Dim detalle As New DataTable
            detalle.Columns.Add("Item")
            detalle.Columns.Add("Descripcion")
            detalle.Rows.Add("1", "PRODUCTO 1")
            detalle.Rows.Add("2", "PRODUCTO 2")
            cmd = New SqlCommand
            cmd.Parameters.Add(New SqlParameter("@IdComprobante", SqlDbType.Int)).Value = idComprobante
            cmd.Parameters.Add(New SqlParameter("@ComprobanteDetalle", SqlDbType.Structured)).Value = detalle
            Dim lineas = ADMetodosADO.FillDataTable_cn(conexion, "Facturacion.usp_Comprobante_regDet_A", cmd, transaccion)
            Assert.Equal(2, CInt(lineas.Rows(0)("CantidadDetalle")))
            Assert.Equal(1, Estado(numero, idEmpresa, conexion, transaccion))
            transaccion.Rollback()
        End Using
        Assert.Equal(0, Estado(numero, idEmpresa))
    End Sub

    ' ADComprobante.ValidarEstadoComprobante dice si el comprobante ya está registrado, sin otorgarlo.
    <Fact>
    Public Sub ValidarEstadoComprobanteNoOtorgaElComprobante()
        Dim numero = RegistrarFactura("F904")
        Dim comprobante As New DLL_EntidadNegocio.ENComprobanteOtorgar With {.Serie = "F904", .Numero = numero, .TipoComprobante = "01", .FechaOtorgamiento = Date.Today}
        Assert.Equal(1, CInt(New ADComprobante().ValidarEstadoComprobante(comprobante, 1S).Rows(0)("Resultado")))
        Assert.Equal("", Psql("SELECT coalesce(c.fechaotorgamiento::text, '') FROM facturacion.comprobante c WHERE c.serie = 'F904' AND c.numero = '" & numero & "'"))
    End Sub

    ' El error que levanta el procedimiento (empresa desconocida) llega como excepción con su mensaje
    ' (el SqlException de Mono repite el texto tras un salto de línea).
    <Fact>
    Public Sub DevuelveElErrorDelProcedimiento()
        Dim cmd As New SqlCommand
        cmd.Parameters.Add(New SqlParameter("@Id", SqlDbType.Int)).Direction = ParameterDirection.Output
        cmd.Parameters.Add(New SqlParameter("@RucEmpresa", SqlDbType.VarChar, 11)).Value = "20999999999"
        Dim ex = Assert.Throws(Of Exception)(Function() ADMetodosADO.ExecuteNonQuery_ReturnID("Facturacion.usp_Consolidado_Reg_WS", cmd))
        Assert.StartsWith("La empresa con el ruc 20999999999 no existe" & vbLf, ex.Message)
    End Sub
End Class

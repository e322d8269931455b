' Records a request to resend a comprobante by email. Each input field is cleaned with
' Utilitarios.LimpiarCadena and passed to Correo.RegistrarReenvio on a connection opened here, and
' the procedure's result row becomes an ENSalidaReenvio. Unlike the other classes, it manages its
' own connection and reader instead of handing the command to ADMetodosADO.
Imports DLL_EntidadNegocio
Imports System.Data.SqlClient

Public Class ADCorreoReenvio
    Public Function RegistrarCorreoReenvio(enEntradaReenvio As ENEntradaReenvio) As ENSalidaReenvio
        Dim cn As SqlConnection = ADMetodosADO.fcn_ObtenerConexion()
        Dim cmd As New SqlCommand("Correo.RegistrarReenvio", cn)
        Dim oENSalidaReenvio As ENSalidaReenvio = Nothing

        Try
            cmd.CommandType = CommandType.StoredProcedure

            With enEntradaReenvio
                cmd.Parameters.Add("@Ruc", SqlDbType.VarChar, 20).Value = Utilitarios.LimpiarCadena(.RucEmisor)
                cmd.Parameters.Add("@RucReceptor", SqlDbType.VarChar, 20).Value = Utilitarios.LimpiarCadena(.RucReceptor)
                cmd.Parameters.Add("@TipoComprobante", SqlDbType.VarChar, 20).Value = Utilitarios.LimpiarCadena(.TipoComprobante)
                ' The application tag is fixed to WS and is not taken from the input.
                cmd.Parameters.Add("@Aplicacion", SqlDbType.VarChar, 100).Value = "WS"
                cmd.Parameters.Add("@Serie", SqlDbType.VarChar, 6).Value = Utilitarios.LimpiarCadena(.Serie)
                cmd.Parameters.Add("@Numero", SqlDbType.VarChar, 20).Value = Utilitarios.LimpiarCadena(.Numero)
                cmd.Parameters.Add("@Asunto", SqlDbType.VarChar, 100).Value = Utilitarios.LimpiarCadena(.Asunto)
                cmd.Parameters.Add("@Correo", SqlDbType.VarChar, 1200).Value = Utilitarios.LimpiarCadena(.Correo)
                cmd.Parameters.Add("@CorreoCC", SqlDbType.VarChar, 1200).Value = Utilitarios.LimpiarCadena(.CorreoCC)
                cmd.Parameters.Add("@CorreoCCO", SqlDbType.VarChar, 1200).Value = Utilitarios.LimpiarCadena(.CorreoCCO)
                ' IIf evaluates both branches. When the cleaned template is empty, the code EST is
                ' sent; otherwise the uncleaned TipoPlantilla is sent, and the parameter cuts it
                ' to 3 characters.
                cmd.Parameters.Add("@CodigoPlantilla", SqlDbType.VarChar, 3).Value = IIf(Utilitarios.LimpiarCadena(.TipoPlantilla) = String.Empty, "EST", .TipoPlantilla)

            End With

            cn.Open()

            Dim dr As SqlDataReader = cmd.ExecuteReader()
            ' Each row replaces the previous result, so the last row wins, and with no rows the
            ' function returns Nothing. Codigo must come back as text holding an integer, or
            ' GetString or Integer.Parse throws and the exception propagates.
            While dr.Read()
                oENSalidaReenvio = New ENSalidaReenvio() With {.Codigo = Integer.Parse(dr.GetString(dr.GetOrdinal("Codigo"))),
                 .Descripcion = dr.GetString(dr.GetOrdinal("Descripcion"))}
            End While
        Catch ex As Exception

            Throw ex
        Finally
            cmd.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn.Dispose()
            End If
        End Try

        Return oENSalidaReenvio
    End Function
End Class

' Data access for numbered vouchers that were not issued and their cancellation notices:
' generating a notice code, validating vouchers and the point of sale, registering a notice with
' its detail rows, and storing or deleting its XML. The methods share no state; each builds its
' own command. The code, registration and XML methods log and rethrow, while the validations and
' RegistrarControlAnulacion log and return Nothing.
Imports System.Data.SqlClient
Imports System.Data
Imports Libreria.XML.Facturacion
Imports log4net

Public Class ADNumeradosNoEmitidosCab
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(ADNumeradosNoEmitidosCab))

    ''' <summary>
    ''' Only FechaGeneracion is read from the header. Ruc has no size, so its length follows the
    ''' value.
    ''' </summary>
    Public Function GeneraCodigo(ByVal ObjNumeradosNoEmitidos As ENNumeradosNoEmitidosCab, ByVal Ruc As String) As DataTable
        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlParameter("@Fecha", SqlDbType.DateTime)).Value = ObjNumeradosNoEmitidos.FechaGeneracion
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar)).Value = Ruc
        End With

        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_NumeradosNoEmitidos_GeneraCodigo", cmd)
            Return dt

        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends the whole notice in one call, with the header dates and ids as scalars and the detail
    ''' rows as a table-valued parameter. It returns the procedure's rows and logs and rethrows any
    ''' failure.
    ''' </summary>
    Public Function RegistrarTotal(ByVal IdEmpresa As Integer, ByVal ObjNumeradosNoEmitidos As ENNumeradosNoEmitidosCab, ByVal IdCliente As Integer, ByVal TipoGeneracion As String, _
                                   ByVal IdPuntoVenta As Integer, ByVal TipoIntegracion As String) As DataTable

        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
            .Add(New SqlParameter("@FechaEmision", SqlDbType.DateTime)).Value = ObjNumeradosNoEmitidos.FechaEmision
            .Add(New SqlParameter("@FechaGeneracion", SqlDbType.DateTime)).Value = ObjNumeradosNoEmitidos.FechaGeneracion
            ' A Structured parameter sends the DataTable as a table-valued parameter; its columns
            ' must line up in order and type with the SQL table type the procedure declares, or
            ' the call fails.
            .Add(New SqlParameter("@NumeradosNoEmitidosDet", SqlDbType.Structured)).Value = ObjNumeradosNoEmitidos.dtNumeradosNoEmitidosDetalle
            .Add(New SqlParameter("@IdCliente", SqlDbType.Int)).Value = IdCliente
            .Add(New SqlParameter("@TipoGeneracion", SqlDbType.Char, 3)).Value = TipoGeneracion
            .Add(New SqlParameter("@TipoIntegracion", SqlDbType.Char, 3)).Value = TipoIntegracion
            .Add(New SqlParameter("@IdPuntoVenta", SqlDbType.Int)).Value = IdPuntoVenta
        End With

        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_NumeradosNoEmitidos_RegistraComunicadoBaja", cmd)
            Return dt
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Checks one voucher against the notice date through ExecuteScalar and returns the procedure's
    ''' value as a String, or Nothing if the call fails.
    ''' </summary>
    Public Function ValidarComprobante(Ruc As String, ByVal oENNumeradoNoEmitido As ENNumeradosNoEmitidos, ByVal FechaComunicacionBaja As Date) As String

        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 15)).Value = Ruc
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = oENNumeradoNoEmitido.CodigoTipoDocumento
            ' Series goes as VarChar(4) and number as VarChar(8); ADO.NET cuts longer input values
            ' to the declared size, so a 5-character series would reach the procedure as its first
            ' 4 characters.
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 4)).Value = oENNumeradoNoEmitido.SerieDocumento
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 8)).Value = oENNumeradoNoEmitido.NumeroDocumento
            .Add(New SqlParameter("@FechaCB", SqlDbType.DateTime)).Value = FechaComunicacionBaja
        End With

        Try
            'Ejecutar la consulta
            Dim rpta As String = ADMetodosADO.ExecuteScalar("Facturacion.usp_Validar_Comprobante", cmd)
            Return rpta
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Validates a point of sale from its integration type, MAC, code and issuer RUC. The scalar
    ''' result comes back as a String, and Nothing signals a failure that was logged.
    ''' </summary>
    Public Function ValidarPuntoVenta(ByVal parametrosPuntoVenta As ENPuntoVentaConfiguracion, _
                                       ByVal rucEmisor As String) As String

        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlParameter("@TipoIntegracion", SqlDbType.VarChar, 3)).Value = parametrosPuntoVenta.TipoIntegracion
            .Add(New SqlParameter("@Mac", SqlDbType.VarChar, 30)).Value = parametrosPuntoVenta.Mac
            .Add(New SqlParameter("@CodigoPuntoVenta", SqlDbType.VarChar, 6)).Value = parametrosPuntoVenta.CodigoPuntoVenta
            .Add(New SqlParameter("@RucEmisor", SqlDbType.VarChar, 20)).Value = rucEmisor
        End With

        Try
            Dim resultado As String = ADMetodosADO.ExecuteScalar("Facturacion.uspValidaPuntoVenta", cmd)
            Return resultado
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores the notice's XML bytes against IdNumeradoNoEmitido, so the header must already hold
    ''' that id. It returns the integer from ExecuteNonQuery and rethrows on failure.
    ''' </summary>
    Public Function RegistrarComunicadoBajaXML(ByVal ObjNumeradosNoEmitidos As ENNumeradosNoEmitidosCab) As Integer

        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlParameter("@IdNumeradosNoEmitidos", SqlDbType.BigInt)).Value = ObjNumeradosNoEmitidos.IdNumeradoNoEmitido
            ' VarBinary with no size takes its length from the byte array, so the whole XML is
            ' sent.
            .Add(New SqlParameter("@ArchivoXML", SqlDbType.VarBinary)).Value = ObjNumeradosNoEmitidos.ArchivoXML
        End With

        Try
            Dim resultado As Integer = ADMetodosADO.ExecuteNonQuery("Facturacion.usp_Seguimiento_XML_RA_insert", cmd)
            Return resultado
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by the same id used when saving the XML; failures are logged and rethrown.
    ''' </summary>
    Public Function EliminarComunicadoBajaXML(ByVal ObjNumeradosNoEmitidos As ENNumeradosNoEmitidosCab) As Integer

        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters
        With prm
            .Add(New SqlParameter("@IdNumeradosNoEmitidos", SqlDbType.BigInt)).Value = ObjNumeradosNoEmitidos.IdNumeradoNoEmitido
        End With

        Try
            Dim resultado As Integer = ADMetodosADO.ExecuteNonQuery("Facturacion.usp_NumeradosEmitidos_del", cmd)
            Return resultado
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Registers a cancellation control from the header's RUC, dates and detail rows. It never
    ''' throws: on failure the error is logged and the caller gets resultado's initial Nothing.
    ''' </summary>
    Public Function RegistrarControlAnulacion(ByVal nne As ENNumeradosNoEmitidosCab, ByVal tipoIntegracion As String, ByVal idCliente As Integer) As DataSet

        Dim cmd As New SqlCommand
        Dim resultado As DataSet = Nothing
        Dim prmC As SqlParameterCollection = cmd.Parameters

        With prmC
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 20)).Value = nne.Empresa_RUC
            ' SqlDbType.Date keeps only the calendar day, so any time of day in these values is
            ' dropped here, while RegistrarTotal sends them as DateTime.
            .Add(New SqlParameter("@FechaEmisionComprobante", SqlDbType.Date)).Value = nne.FechaEmision
            .Add(New SqlParameter("@FechaEmisionComunicado", SqlDbType.Date)).Value = nne.FechaGeneracion
            .Add(New SqlParameter("@IdCliente", SqlDbType.Int)).Value = idCliente
            .Add(New SqlParameter("@TipoIntegracion", SqlDbType.VarChar, 10)).Value = tipoIntegracion
            .Add(New SqlParameter("@NumeradosNoEmitidosDet", SqlDbType.Structured)).Value = nne.dtNumeradosNoEmitidosDetalle
        End With

        Try
            resultado = ADMetodosADO.FillDataSet("Facturacion.usp_RegistrarControlAnulacion", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
        End Try

        Return resultado

    End Function


End Class

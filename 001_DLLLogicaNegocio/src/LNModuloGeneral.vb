Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion

''' <summary>
''' Checks shared by the business and process layers: configuration failures, parameter text for
''' the logs, and the credentials that each request carries.
''' </summary>
Public Module LNModuloGeneral

    ''' <summary>
    ''' Raises the message of a failed configuration step, so the caller's Catch answers with it
    ''' (code 99 in the LN callers).
    ''' </summary>
    Public Sub Validacion(ByVal mensaje As String)
        Throw New Exception(mensaje)
    End Sub

    ''' <summary>
    ''' Nothing becomes "" and anything else uses ToString, so a missing value in the parameter
    ''' line of the log does not throw.
    ''' </summary>
    Public Function EsVacio(ByVal valor As Object) As String
        If IsNothing(valor) Then
            Return ""
        Else
            Return valor.ToString()
        End If
    End Function

    ''' <summary>
    ''' entidad is any request with an Autenticacion property (ENSeguridad, General, ENComprobante);
    ''' it is read late-bound. Its Ruc must be ruc and its Clave must equal the Clave column of the
    ''' company row (Maestro.usp_Empresa_lst_xRuc). On False, mensajeLog holds the detail for the log
    ''' and mensajeCliente the text for the client; on True both keep their values.
    ''' </summary>
    Public Function EstaAutenticado(ByVal ruc As String, ByVal entidad As Object, ByRef mensajeLog As String, ByRef mensajeCliente As String) As Boolean
        Dim oAutenticacion As ENAutenticacion = Nothing
        Dim dtEmpresa As DataTable
        Try
            If entidad IsNot Nothing Then oAutenticacion = entidad.Autenticacion

            If oAutenticacion Is Nothing Then
                mensajeCliente = "No se han enviado los datos de autenticación."
            ElseIf Utilitarios.EsCadenaVacia(oAutenticacion.Ruc) Then
                mensajeCliente = "No se ha enviado el RUC de autenticación."
            ElseIf Utilitarios.EsCadenaVacia(oAutenticacion.Clave) Then
                mensajeCliente = "No se ha enviado la clave de autenticación."
            ElseIf oAutenticacion.Ruc <> ruc Then
                mensajeCliente = "El RUC de autenticación no corresponde al RUC emisor."
            Else
                dtEmpresa = New ADEmpresa().Listar_xRuc(ruc)
                If dtEmpresa Is Nothing OrElse dtEmpresa.Rows.Count = 0 Then
                    mensajeCliente = "No se encontró la empresa para validar la autenticación."
                ElseIf oAutenticacion.Clave <> dtEmpresa.Rows(0)("Clave").ToString() Then
                    mensajeCliente = "La clave de autenticación no es válida."
                Else
                    Return True
                End If
            End If
            mensajeLog = "Autenticación rechazada del RUC " & ruc & ": " & mensajeCliente
        Catch ex As Exception
            mensajeCliente = "Ocurrió un error al validar la autenticación."
            mensajeLog = "Autenticación rechazada del RUC " & ruc & ": " & ex.Message
        End Try
        Return False
    End Function

End Module

' Loads an issuer's active master configuration by RUC, and its preferred date format, from the
' masters data layer. MaestrosActivados expects a two-table DataSet: the second table carries an
' Estado flag that decides whether the first table's configuration row is read, and the outcome is
' reported as a Boolean plus a message. Formatos_Empresa uses the IdEmpresa that MaestrosActivados
' filled in and falls back to a default format when nothing usable comes back.
Imports DLL_EntidadNegocio
Imports DLL_AccesoDatos

Public Class LNMaestroActivo
    Public ParamConf As New ENxmlFACT
    Public oENxmlFACT As New ENxmlFACT

    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(LNMaestroActivo))

    Public Function MaestrosActivados(ByVal Ruc As String, ByRef MaestroActivos As ENMaestrosActivos, ByRef msgError As String) As Boolean
        Try
            Dim AdMaestroActivo As New AdMaestrosActivos
            Dim ds As New DataSet
            Dim dt As New DataTable
            ds = AdMaestroActivo.MaestrosActivados(Ruc)

            ' The caller's object is replaced before any check, so every False return leaves it
            ' empty rather than holding earlier values.
            MaestroActivos = New ENMaestrosActivos()

            If ds Is Nothing Then
                msgError = "Error al tratar de identificar a la empresa " & Ruc
                Return False
            End If

            'verificando si se cuenta con el estado valido del emisor
            If ds.Tables(1).Rows.Count > 0 Then
                dt = ds.Tables(1)
                Select Case CInt(dt.Rows(0)("Estado"))
                    Case 0
                        msgError = "El Ruc  " & Ruc & " de la Empresa no existe"
                        Return False
                    Case 1
                        msgError = ""
                        dt = ds.Tables(0)
                    Case 2
                        msgError = "La empresa con el ruc " & Ruc & " se encuentra deshabilitada"
                        Return False
                End Select
            Else
                msgError = "El Ruc " & Ruc & " de la Empresa no existe"
                Return False
            End If

            If dt Is Nothing Then
                msgError = "La Empresa con el ruc " & Ruc & " no esta configurada"
                Return False
            End If

            If dt.Rows.Count > 0 Then
                ' Only the first configuration row is read; its columns map onto the entity
                ' through implicit conversion.
                MaestroActivos.IdEmpresa = dt.Rows(0)("IdEmpresa")
                MaestroActivos.TipoDocumento = dt.Rows(0)("TipoDocumento")
                MaestroActivos.TipoMoneda = dt.Rows(0)("Moneda")
                MaestroActivos.UnidadMedida = dt.Rows(0)("UnidadMedida")
                MaestroActivos.CodPais = dt.Rows(0)("Pais")
                MaestroActivos.MotivoDescuentoCargo = dt.Rows(0)("MotivoDescuentoCargo")
                MaestroActivos.TipoTributo = dt.Rows(0)("TipoTributo")
                MaestroActivos.TipoDocumentoIdentidad = dt.Rows(0)("TipoDocumentoIdentidad")
                MaestroActivos.TipoAfectacionIgv = dt.Rows(0)("TipoAfectacionIgv")
                MaestroActivos.TipoSistemaCalculoISC = dt.Rows(0)("TipoSistemaISC")
                MaestroActivos.TipoMotivoEmisionNotaCredito = dt.Rows(0)("MotivoEmisionNotaCredito")
                MaestroActivos.TipoMotivoEmisionNotaDebito = dt.Rows(0)("MotivoEmisionNotaDebito")
                MaestroActivos.TiposImporteBoletasVenta = dt.Rows(0)("TipoImporteBoletasVenta")
                MaestroActivos.TiposDocumentoReferencia = dt.Rows(0)("TipoDocumentoReferencia")
                MaestroActivos.CategoriaTributo = dt.Rows(0)("CategoriaTributos")
                MaestroActivos.TipoOperacion = dt.Rows(0)("TipoOperacion")

                Return True
            Else
                msgError = "La Empresa con el ruc " & Ruc & " no esta configurada"
                Return False
            End If

        Catch ex As Exception
            ' msgError is not set here, so the caller keeps whatever text the variable held before
            ' the call.
            log.Error("Catch: " & ex.Message, ex)
            MaestroActivos = New ENMaestrosActivos()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the empresa's stored FormatoFecha, or the default when the lookup throws, finds no
    ''' row or finds an empty value. For example, a DBNull value gives an empty string through
    ''' ToString and so ends up as the default.
    ''' </summary>
    Public Function Formatos_Empresa(MaestroActivos As ENMaestrosActivos) As ENFormatos

        Dim oFormatos As New ENFormatos
        oFormatos.FormatoFecha = ""
        Try
            Dim AdMaestroActivo As New AdMaestrosActivos
            Dim dt As New DataTable

            dt = AdMaestroActivo.FormatoEmpresa(MaestroActivos.IdEmpresa)

            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    oFormatos.FormatoFecha = dt.Rows(0)("FormatoFecha").ToString()
                End If
            End If

        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
        End Try

        Try
            If oFormatos.FormatoFecha.Length = 0 Then
                oFormatos.FormatoFecha = "yyyy-MM-dd HH:mm:ss"
            End If
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
        End Try
        Return oFormatos
    End Function

End Class

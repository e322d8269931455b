''' <summary>
''' Confirms a batch of daily summaries and voided-document notices one entry at a time through
''' ADConfirmarRespuestaResumen, and gathers the outcomes into one reply. Entries that are Nothing,
''' or whose names are shorter than 24 characters, are rejected before reaching the data layer. The
''' rest are sent in turn, and negative result codes become error entries. The reply carries the
''' processed and failed counts, the error list and an overall code.
''' </summary>
Public Class LNConfirmarRespuestaResumen

    Public Function ConfirmarRespuestaResumen(ByVal Activo As DLL_EntidadNegocio.ENMaestrosActivos, ByVal oSolicitud As DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENSConfirmarRespuestaResumen) As DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENRConfirmarRespuestaResumen
        Dim oADConfirmarRespuestaResumen As New DLL_AccesoDatos.ADConfirmarRespuestaResumen
        Dim Respuesta As New DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENRConfirmarRespuestaResumen
        Dim DetalleRespuestaError As DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENDetalleResumenError
        Dim ListaDetaleError As New System.Collections.Generic.List(Of DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENDetalleResumenError)
        Dim oResumen As DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENDetalleResumen
        Dim valor As Integer = 0
        Dim CantidadFallos As Integer = 0
        Dim CantidadProcesados As Integer = 0
        ' Each entry yields at most one error record, which copies its name, client id and type so
        ' the caller can match it. A Nothing entry is identified by its index instead: index 2
        ' gives "El Resumen de la posicion 2, no contiene datos".
        For i = 0 To oSolicitud.DetalleResumen.Count - 1
            DetalleRespuestaError = New DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENDetalleResumenError
            oResumen = New DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENDetalleResumen
            oResumen = oSolicitud.DetalleResumen(i)
            If oResumen Is Nothing Then
                DetalleRespuestaError.NombreResumen = ""
                DetalleRespuestaError.IdResumenCliente = 0
                DetalleRespuestaError.TipoResumen = ""
                DetalleRespuestaError.DescripcionError = "El Resumen de la posicion " & i & ", no contiene datos"
                CantidadFallos = CantidadFallos + 1
                ListaDetaleError.Add(DetalleRespuestaError)
            Else
                DetalleRespuestaError.NombreResumen = oResumen.NombreResumen
                DetalleRespuestaError.IdResumenCliente = oResumen.IdResumenCliente
                DetalleRespuestaError.TipoResumen = oResumen.TipoResumen
                ' Names under 24 characters fail here with the same text the data layer's -1 code
                ' produces, and Continue For skips the call.
                If oResumen.NombreResumen.Length < 24 Then
                    CantidadFallos = CantidadFallos + 1
                    DetalleRespuestaError.DescripcionError = "El nombre del resumen no es valido"
                    ListaDetaleError.Add(DetalleRespuestaError)
                    Continue For
                End If
                valor = oADConfirmarRespuestaResumen.ConfirmarRespuestaResumen(Activo, oResumen)
                ' Only negative results count as failures and are added to the error list. Any
                ' other value counts as processed.
                If valor < 0 Then
                    CantidadFallos = CantidadFallos + 1
                    ' A negative code outside -1 to -6 still counts as a failure, but its
                    ' DescripcionError is left unset.
                    Select Case valor
                        Case -1
                            DetalleRespuestaError.DescripcionError = "El nombre del resumen no es valido"
                        Case -2
                            DetalleRespuestaError.DescripcionError = "El resumen diario no existe"
                        Case -3
                            DetalleRespuestaError.DescripcionError = "El resumen diario ha sido confirmado anteriormente"
                        Case -4
                            DetalleRespuestaError.DescripcionError = "El comunicado de baja no existe"
                        Case -5
                            DetalleRespuestaError.DescripcionError = "El comunicado de baja ha sido confirmado anteriormente"
                        Case -6
                            DetalleRespuestaError.DescripcionError = "Ha ocurrido un error en el intento de confirmación"
                    End Select
                    ListaDetaleError.Add(DetalleRespuestaError)
                Else
                    CantidadProcesados = CantidadProcesados + 1
                End If
            End If
        Next
        ' Any failure makes the overall code 0. The code is 1 only when nothing failed and at
        ' least one entry was processed, and an empty batch leaves CodigoResultado unassigned.
        ' Example: three entries with one failure give code 0 and "Procesados:(2) - Fallaron:(1)".
        If CantidadFallos > 0 Then
            Respuesta.CodigoResultado = 0
        Else
            If CantidadProcesados > 0 Then
                Respuesta.CodigoResultado = 1
            End If
        End If
        Respuesta.Descripcion = "Procesados:(" & CantidadProcesados & ") - Fallaron:(" & CantidadFallos & ")"
        Respuesta.DetalleRespuestaError = ListaDetaleError

        Return Respuesta

    End Function

End Class

''' <summary>
''' Confirms the client's response for each voucher of the request one entry at a time, and
''' reports counts along with the per-entry errors.
''' </summary>
Public Class LNConfirmarRespuestaComprobante

    Public Function ConfirmarRespuestaComprobante(ByVal Activo As DLL_EntidadNegocio.ENMaestrosActivos, ByVal oSolicitud As DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENSConfirmarRespuestaComprobante) As DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENRConfirmarRespuestaComprobante
        Dim oADConfirmarRespuestaComprobante As New DLL_AccesoDatos.ADConfirmarRespuestaComprobante
        Dim Respuesta As New DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENRConfirmarRespuestaComprobante
        Dim DetalleRespuestaError As DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENDetalleComprobanteError
        Dim ListaDetaleError As New System.Collections.Generic.List(Of DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENDetalleComprobanteError)
        Dim oComprobante As DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENDetalleComprobante
        Dim valor As Integer = 0
        Dim CantidadFallos As Integer = 0
        Dim CantidadProcesados As Integer = 0
        ' DetalleComprobante must not be Nothing; the caller checks it is neither Nothing nor empty.
        For i = 0 To oSolicitud.DetalleComprobante.Count - 1
            DetalleRespuestaError = New DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENDetalleComprobanteError
            oComprobante = oSolicitud.DetalleComprobante(i)
            If oComprobante Is Nothing Then
                DetalleRespuestaError.Serie = ""
                DetalleRespuestaError.Numero = 0
                DetalleRespuestaError.TipoComprobante = ""
                DetalleRespuestaError.DescripcionError = "El Comprobante de la posicion " & i & ", no contiene datos"
                CantidadFallos = CantidadFallos + 1
                ListaDetaleError.Add(DetalleRespuestaError)
            Else
                DetalleRespuestaError.Serie = oComprobante.Serie
                DetalleRespuestaError.Numero = oComprobante.Numero
                DetalleRespuestaError.TipoComprobante = oComprobante.TipoComprobante
                valor = oADConfirmarRespuestaComprobante.ConfirmarRespuestaComprobante(Activo, oComprobante)
                ' A negative result is a failure with its own text; any other value counts as
                ' processed. -5 is the data layer's own failure code.
                If valor < 0 Then
                    CantidadFallos = CantidadFallos + 1
                    Select Case valor
                        Case -1
                            DetalleRespuestaError.DescripcionError = "El comprobante no existe"
                        Case -2
                            DetalleRespuestaError.DescripcionError = "El comprobante ha sido confirmado anteriormente"
                        Case Else
                            DetalleRespuestaError.DescripcionError = "Ha ocurrido un error en el intento de confirmación"
                    End Select
                    ListaDetaleError.Add(DetalleRespuestaError)
                Else
                    CantidadProcesados = CantidadProcesados + 1
                End If
            End If
        Next
        ' Any failure gives 0. The result is 1 only when nothing failed and at least one entry was
        ' processed.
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

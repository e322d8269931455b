' Builds the reply to a query for new comprobante responses. The data layer is called with the
' issuer RUC and the requested quantity, and each returned row becomes an ENComprobanteRespuesta.
' A row with a nonzero response code gets its detail lines from a second lookup keyed by the row's
' IdSeguimiento. A row with a zero code gets one fixed accepted line. The number of collected
' items becomes the result code and chooses the summary text.
Imports DLL_EntidadNegocio.ConsultarRespuestaComprobante
Imports DLL_EntidadNegocio
Imports DLL_AccesoDatos
Public Class LNConsultarRespuestaComprobante


    Public Function ConsultaRespuestaComprobante(ByVal oENSolicitud As ENSConsultarRespuestaComprobante, ByVal activos As ENMaestrosActivos) As ENRConsultarRespuestaComprobante

        Dim oADConsultar As New ADConsultarRespuestaComprobante
        Dim oENRespuesta As New ENRConsultarRespuestaComprobante

        Dim oComprobanteRespuesta As ENComprobanteRespuesta
        Dim Formato As New ENFormatos

        Formato = activos.Formatos

        ' These failure values are what the caller receives when the data layer returns Nothing;
        ' otherwise every field is overwritten after the loop.
        oENRespuesta.CodigoResultado = -1
        oENRespuesta.Descripcion = "Ocurrio un error al obtener las respuestas"
        oENRespuesta.ComprobanteRespuesta = Nothing

        Dim ListadoComprobanteRespuesta As New List(Of ENComprobanteRespuesta)

        'Obtener los datos del comprobante
        Dim response As DataTable = oADConsultar.ConsultaRespuestaComprobante(oENSolicitud.RucEmisor, oENSolicitud.CantidadComprobante)

        If response Is Nothing Then
            Return oENRespuesta
        End If

        Dim dtDetalleRespuesta As DataTable
        Dim IdSeguimiento As Long

        For i = 0 To response.Rows.Count - 1
            oComprobanteRespuesta = New ENComprobanteRespuesta

            ' The CLng, CDate and column reads in this loop have no local error handling, so a
            ' non-numeric IdSeguimiento, an unparseable FechaRespuesta or a missing column leaves
            ' the method as an exception.
            IdSeguimiento = CLng(response.Rows(i)("IdSeguimiento").ToString)
            oComprobanteRespuesta.TipoComprobante = response.Rows(i)("TipoComprobante").ToString
            oComprobanteRespuesta.Serie = response.Rows(i)("Serie").ToString
            oComprobanteRespuesta.Numero = response.Rows(i)("Numero").ToString
            oComprobanteRespuesta.FechaRespuesta = Format(CDate(response.Rows(i)("FechaRespuesta").ToString), Formato.FormatoFecha)
            oComprobanteRespuesta.IdComprobanteCliente = response.Rows(i)("IdComprobanteCliente").ToString
            ' Val reads leading digits and gives 0 for text without any, so a Respuesta of "abc"
            ' is treated like 0 and takes the accepted branch below.
            oComprobanteRespuesta.CodigoRespuesta = Val(response.Rows(i)("Respuesta").ToString)
            oComprobanteRespuesta.DescripcionRespuesta = response.Rows(i)("DescripcionRespuesta").ToString
            oComprobanteRespuesta.DetalleRespuesta = New List(Of String)()

            If oComprobanteRespuesta.CodigoRespuesta <> 0 Then
                ' If this lookup returns Nothing or no rows, DetalleRespuesta stays an empty list
                ' rather than Nothing.
                dtDetalleRespuesta = oADConsultar.ListarCatalogoErroresSunat(IdSeguimiento)

                If Not dtDetalleRespuesta Is Nothing Then
                    If dtDetalleRespuesta.Rows.Count > 0 Then
                        For j = 0 To dtDetalleRespuesta.Rows.Count - 1
                            oComprobanteRespuesta.DetalleRespuesta.Add(dtDetalleRespuesta.Rows(j)("DescripcionError").ToString())
                        Next
                    End If
                End If
            Else
                oComprobanteRespuesta.DetalleRespuesta.Add("0 - Aceptado")
            End If

            ListadoComprobanteRespuesta.Add(oComprobanteRespuesta)
        Next


        If ListadoComprobanteRespuesta Is Nothing Then
            oENRespuesta.CodigoResultado = -1
            oENRespuesta.Descripcion = "Ocurrio un error al obtener las respuestas"
            oENRespuesta.ComprobanteRespuesta = Nothing
        Else
            ' The result code is the item count, so 0 means a successful call with nothing new;
            ' for example, 3 rows give CodigoResultado 3 and the text "Se obtuvo 3 respuestas
            ' nuevas".
            oENRespuesta.CodigoResultado = ListadoComprobanteRespuesta.Count
            oENRespuesta.ComprobanteRespuesta = ListadoComprobanteRespuesta

            If ListadoComprobanteRespuesta.Count = 1 Then
                oENRespuesta.Descripcion = "Se obtuvo una respuesta nueva"
            ElseIf ListadoComprobanteRespuesta.Count = 0 Then
                oENRespuesta.Descripcion = "No se obtuvo ninguna respuesta nueva"
            Else
                oENRespuesta.Descripcion = "Se obtuvo " + ListadoComprobanteRespuesta.Count.ToString + " respuestas nuevas"
            End If

        End If


        Return oENRespuesta
    End Function

End Class

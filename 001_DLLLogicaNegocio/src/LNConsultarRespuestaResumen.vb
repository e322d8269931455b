' Builds the list of summary responses for a request. It reads summary rows from
' ADConsultarRespuestaResumen and maps each row to an ENResumenRespuesta. For every summary not
' coded 0, it also pulls error descriptions from the SUNAT error catalog through the same data
' object. Dates are normalised with the date format taken from the active masters. CodigoResultado
' carries -1 when the table could not be read, and otherwise the number of summaries, with a
' Spanish description chosen by that count.
Imports DLL_EntidadNegocio
Imports DLL_AccesoDatos

Public Class LNConsultarRespuestaResumen
    Public Function ConsultarRespuestaResumen(ByVal oENSolicitud As DLL_EntidadNegocio.ConsultarRespuestaResumen.ENSConsultarRespuestaResumen, ByVal activos As ENMaestrosActivos) As DLL_EntidadNegocio.ConsultarRespuestaResumen.ENRConsultarRespuestaResumen
        Dim oADRespuesta As New ADConsultarRespuestaResumen
        Dim oENRRespuesta As New DLL_EntidadNegocio.ConsultarRespuestaResumen.ENRConsultarRespuestaResumen
        Dim oENFormato As New ENFormatos
        ' The date format comes from activos.Formatos, so activos must not be Nothing.
        oENFormato = activos.Formatos

        ' These failure values are what the caller gets when the data layer returns Nothing
        ' instead of a table.
        oENRRespuesta.CodigoResultado = -1
        oENRRespuesta.Descripcion = "Ocurrio un error al obtener las respuestas"
        oENRRespuesta.ResumenRespuesta = Nothing
        Dim oENResumen As New DLL_EntidadNegocio.ConsultarRespuestaResumen.ENResumenRespuesta
        Dim dtResumenes As DataTable = oADRespuesta.ConsultarRespuestaResumen(oENSolicitud, activos)
        Dim lidSeguimiento As Long
        If dtResumenes Is Nothing Then
            Return oENRRespuesta
        Else
            oENRRespuesta.ResumenRespuesta = New List(Of DLL_EntidadNegocio.ConsultarRespuestaResumen.ENResumenRespuesta)
            Dim dtErrores As DataTable
            Dim listaRespuesta As New List(Of DLL_EntidadNegocio.ConsultarRespuestaResumen.ENResumenRespuesta)

            ' An empty table skips the loop and ends with CodigoResultado 0 and "No se obtuvo
            ' ninguna respuesta nueva".
            For index = 0 To dtResumenes.Rows.Count - 1
                oENResumen = New DLL_EntidadNegocio.ConsultarRespuestaResumen.ENResumenRespuesta
                oENResumen.NombreResumen = dtResumenes.Rows(index)("Nombre").ToString
                ' The date is formatted with FormatoFecha and parsed back with the same
                ' format, so parts the format does not render are lost.
                oENResumen.FechaEmisionResumen = Date.ParseExact(Format(CDate(dtResumenes.Rows(index)("FechaEmision")), oENFormato.FormatoFecha), oENFormato.FormatoFecha, System.Globalization.CultureInfo.CurrentCulture)
                oENResumen.FechaRespuesta = Date.ParseExact(Format(CDate(dtResumenes.Rows(index)("FechaRespuesta")), oENFormato.FormatoFecha), oENFormato.FormatoFecha, System.Globalization.CultureInfo.CurrentCulture)
                ' The value is converted through its string form, so the column must hold an
                ' integer; any conversion error is not caught in this method.
                oENResumen.IdResumenCliente = CInt(dtResumenes.Rows(index)("IdComprobanteCliente").ToString)
                oENResumen.TipoResumen = dtResumenes.Rows(index)("TipoResumen").ToString
                lidSeguimiento = CLng(dtResumenes.Rows(index)("IdSeguimiento"))
                ' A null response is reported as code 4. Because 4 is not 0, the error catalog is
                ' still queried for that summary.
                If dtResumenes.Rows(index)("Respuesta") Is DBNull.Value Then
                    oENResumen.CodigoRespuesta = 4
                    oENResumen.DescripcionRespuesta = "No cumplio los requisitos de validación"
                Else
                    oENResumen.CodigoRespuesta = CInt(dtResumenes.Rows(index)("Respuesta").ToString)
                    oENResumen.DescripcionRespuesta = dtResumenes.Rows(index)("DescripcionRespuesta").ToString
                End If

                oENResumen.DetalleRespuesta = New List(Of String)
                ' Code 0 means accepted. It gets a single fixed detail line and no catalog lookup.
                If oENResumen.CodigoRespuesta = 0 Then
                    oENResumen.DetalleRespuesta.Add("0 - Aceptado")
                Else
                    ' One database call per non-accepted row, keyed by tracking id, response code
                    ' and summary name.
                    dtErrores = oADRespuesta.ListarCatalogoErroresSunat(lidSeguimiento, oENResumen.CodigoRespuesta, oENResumen.NombreResumen)
                    ' A Nothing or empty catalog result leaves DetalleRespuesta as an empty list
                    ' rather than Nothing.
                    If Not dtErrores Is Nothing Then
                        If dtErrores.Rows.Count > 0 Then
                            For index2 = 0 To dtErrores.Rows.Count - 1
                                oENResumen.DetalleRespuesta.Add(dtErrores.Rows(index2)("DescripcionError").ToString)
                            Next
                        End If
                    End If
                End If
                listaRespuesta.Add(oENResumen)
            Next

            If listaRespuesta Is Nothing Then
                oENRRespuesta.CodigoResultado = -1
                oENRRespuesta.Descripcion = "Ocurrio un error al obtener las respuestas"
                oENRRespuesta.ResumenRespuesta = Nothing
            Else
                ' The result code doubles as the count. For example, three rows give
                ' CodigoResultado 3 and "Se obtuvo 3 respuestas nuevas", so callers can spot a
                ' failure only by -1.
                oENRRespuesta.CodigoResultado = listaRespuesta.Count
                oENRRespuesta.ResumenRespuesta = listaRespuesta
                If listaRespuesta.Count = 1 Then
                    oENRRespuesta.Descripcion = "Se obtuvo una respuesta nueva"
                ElseIf listaRespuesta.Count = 0 Then
                    oENRRespuesta.Descripcion = "No se obtuvo ninguna respuesta nueva"
                Else
                    oENRRespuesta.Descripcion = "Se obtuvo " & listaRespuesta.Count.ToString & " respuestas nuevas"
                End If
            End If
            Return oENRRespuesta
        End If
    End Function
End Class

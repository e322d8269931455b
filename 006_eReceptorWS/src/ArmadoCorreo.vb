''' <summary>
''' Builds plain HTML text, meant as an email body, that dumps the fields of a business object so
''' missing or bad values can be seen. Each function works alone: it appends one line per field to a
''' local string, indents it with non-breaking spaces, ends it with "&lt;br&gt;" and a newline, and
''' writes a "Nothing" marker when a value is absent. One function dumps a cancellation header and
''' its list of unissued numbered documents, plus a caller-supplied id. The other dumps four fields
''' of a request. Each catches any exception and returns the text built so far with the error
''' message added.
''' </summary>
Public Class ArmadoCorreo

    Public Function ArmarCorreo_ComunicacionBaja(ByVal objGeneral As Libreria.XML.Facturacion.General, ByVal idcomprobante As Integer) As String
        ' vacio is the marker for an absent value and _vacio is one level of indentation. Since
        ' the field lines already add ":" before vacio, an empty field shows as
        ' ".Item::Nothing<br>".
        Dim vacio As String = ":Nothing<br>"
        Dim _vacio As String = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
        Dim correo As String = ""
        Try
            correo = "Comprobante: Registrar Comunicación de Baja<br><br>" + vbNewLine
            ' =============== COMUNICACION BAJA ===============
            correo = correo + "ENNumeradosNoEmitidosCab:<br>" + vbNewLine
            ' IsDate decides whether the value is printed, so a value that is missing or can't be
            ' read as a date gets the marker instead of its ToString.
            If Not IsDate(objGeneral.oENNumeradosNoEmitidosCab.FechaEmision) Then
                correo = correo + _vacio + ".FechaEmision" + ":" + vacio + vbNewLine
            Else
                correo = correo + _vacio + ".FechaEmision" + ":" + objGeneral.oENNumeradosNoEmitidosCab.FechaEmision.ToString + "<br>" + vbNewLine
            End If
            If Not IsDate(objGeneral.oENNumeradosNoEmitidosCab.FechaGeneracion) Then
                correo = correo + _vacio + ".FechaGeneracion" + ":" + vacio + vbNewLine
            Else
                correo = correo + _vacio + ".FechaGeneracion" + ":" + objGeneral.oENNumeradosNoEmitidosCab.FechaGeneracion.ToString + "<br>" + vbNewLine
            End If
            ' Entries are numbered from one against the total, so the third of five entries is
            ' headed "[3/5]". If the list itself is Nothing, reading Count throws and control
            ' jumps to the Catch.
            For i = 0 To objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count - 1
                ' A null entry gets a one-line marker and its fields are skipped, so no member
                ' access is attempted on it.
                If (objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i) Is Nothing) Then
                    correo = correo + _vacio + "* oENNumeradosNoEmitidosCab.NumeradosNoEmitidos [" + _
                            (i + 1).ToString + "/" + CStr(objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count) + "] = Nothing<br>" + vbNewLine
                Else
                    correo = correo + _vacio + "* oENNumeradosNoEmitidosCab.NumeradosNoEmitidos [" + _
                            (i + 1).ToString + "/" + CStr(objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos.Count) + "]:<br>" + vbNewLine
                    ' In Visual Basic, "= Nothing" compares against the type's default value, so
                    ' an empty string or a numeric zero also prints the marker rather than the
                    ' value.
                    If (objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).Item = Nothing) Then
                        correo = correo + _vacio + _vacio + ".Item" + ":" + vacio + vbNewLine
                    Else
                        correo = correo + _vacio + _vacio + ".Item" + ":" + objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).Item.ToString + "<br>" + vbNewLine
                    End If
                    If (objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).CodigoTipoDocumento = Nothing) Then
                        correo = correo + _vacio + _vacio + ".CodigoTipoDocumento" + ":" + vacio + vbNewLine
                    Else
                        correo = correo + _vacio + _vacio + ".CodigoTipoDocumento" + ":" + objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).CodigoTipoDocumento.ToString + "<br>" + vbNewLine
                    End If
                    If (objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).NumeroDocumento = Nothing) Then
                        correo = correo + _vacio + _vacio + ".NumeroDocumento" + ":" + vacio + vbNewLine
                    Else
                        correo = correo + _vacio + _vacio + ".NumeroDocumento" + ":" + objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).NumeroDocumento.ToString + "<br>" + vbNewLine
                    End If
                    If (objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).SerieDocumento = Nothing) Then
                        correo = correo + _vacio + _vacio + ".SerieDocumento" + ":" + vacio + vbNewLine
                    Else
                        correo = correo + _vacio + _vacio + ".SerieDocumento" + ":" + objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).SerieDocumento.ToString + "<br>" + vbNewLine
                    End If
                    If (objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).MotivoBaja = Nothing) Then
                        correo = correo + _vacio + _vacio + ".MotivoBaja" + ":" + vacio + vbNewLine
                    Else
                        correo = correo + _vacio + _vacio + ".MotivoBaja" + ":" + objGeneral.oENNumeradosNoEmitidosCab.NumeradosNoEmitidos(i).MotivoBaja.ToString + "<br>" + vbNewLine
                    End If
                End If
            Next
            ' =============== FIN COMUNICACION BAJA ===============
            correo = correo + "____________________________________<br>" + vbNewLine
            ' idcomprobante is an Integer, so "= Nothing" is true for 0, and an id of 0 prints
            ' "[Nothing]" instead of "[0]".
            If (idcomprobante = Nothing) Then
                correo = correo + "IDResumenCliente [Nothing]<br>" + vbNewLine
            Else
                correo = correo + "IDResumenCliente [" + idcomprobante.ToString + "]<br>" + vbNewLine
            End If
            correo = correo + "____________________________________<br>" + vbNewLine
        Catch ex As Exception
            ' The Catch keeps whatever text was built before the failure and adds the message, so
            ' the caller always gets a string and never an exception.
            correo = correo + "<br>Catch: " + ex.Message
        End Try
        Return correo
    End Function

    ''' <summary>
    ''' Same layout as the cancellation dump but flat: one heading, four fields and a closing rule,
    ''' with no nested list and no id line.
    ''' </summary>
    Public Function ArmarCorreo_Peticion(ByVal oENPeticion As DLL_EntidadNegocio.ENPeticion) As String
        Dim vacio As String = ":Nothing<br>"
        Dim _vacio As String = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
        Dim correo As String = ""
        Try
            ' =============== PETICION ===============
            correo = correo + "oENPeticion:<br>" + vbNewLine
            ' A null oENPeticion makes this first field access throw, so the result is only the
            ' heading followed by the Catch message.
            If (oENPeticion.Ruc = Nothing) Then
                correo = correo + _vacio + ".Ruc" + ":" + vacio + vbNewLine
            Else
                correo = correo + _vacio + ".Ruc" + ":" + oENPeticion.Ruc.ToString + "<br>" + vbNewLine
            End If
            If (oENPeticion.TipoComprobante = Nothing) Then
                correo = correo + _vacio + ".TipoComprobante" + ":" + vacio + vbNewLine
            Else
                correo = correo + _vacio + ".TipoComprobante" + ":" + oENPeticion.TipoComprobante.ToString + "<br>" + vbNewLine
            End If
            If (oENPeticion.Serie = Nothing) Then
                correo = correo + _vacio + ".Serie" + ":" + vacio + vbNewLine
            Else
                correo = correo + _vacio + ".Serie" + ":" + oENPeticion.Serie.ToString + "<br>" + vbNewLine
            End If
            If (oENPeticion.Numero = Nothing) Then
                correo = correo + _vacio + ".Numero" + ":" + vacio + vbNewLine
            Else
                correo = correo + _vacio + ".Numero" + ":" + oENPeticion.Numero.ToString + "<br>" + vbNewLine
            End If
            correo = correo + "____________________________________<br>" + vbNewLine
        Catch ex As Exception
            ' As in the other function, a failure partway leaves the earlier field lines in place
            ' and skips the closing rule.
            correo = correo + "<br>Catch: " + ex.Message
        End Try
        Return correo
    End Function

End Class

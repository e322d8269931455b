' Writes the additional monetary totals of the XML document and decides whether the extension
' block that holds them is needed at all. p_Genera_DatosComprobante_MontosTotales writes
' evdaria:AdditionalMonetaryTotal elements to an open XmlTextWriter: first the Gravado total with
' ID 1001, then the Gratuito total with ID 1004, then each extra amount whose code is outside a
' fixed exclusion list. fnCrearUblExtension walks the comprobante and returns True as soon as it
' finds any data that qualifies: those totals, extra amounts, detraccion details, hydrobiological
' or transport data, or supplier or mining-trade fields. The writer method writes at the writer's
' current position, so the caller must have opened the enclosing parent element and must close it
' afterwards.
Imports System.Xml

Partial Public Class GeneraNDXML_2_1

#Region "Atributos"
#End Region

    ''' <summary>
    ''' Each element opened here is closed in the same branch, so the writer's nesting depth is the
    ''' same on return and the caller can keep writing siblings. The two fixed totals are formatted
    ''' through ProcesaFactura.f_transformar_decimales. Extra amounts use Math.Round(...,2) with the
    ''' "#0.00" format, so 7.5 becomes "7.50" and 3.456 becomes "3.46". listaMontosAdicionales must
    ''' not be Nothing, because For Each over Nothing throws.
    ''' </summary>
    Private Sub p_Genera_DatosComprobante_MontosTotales(ByRef writer As XmlTextWriter, _
                                                       ByVal comprobante As ENComprobante, _
                                                       ByVal listaMontosAdicionales As List(Of ENComprobanteMontosAdicionales))
        Dim Proceso As New ProcesaFactura
        ' wr is a second reference to the same writer, so calls through wr and through writer go
        ' to the same output and appear in call order.
        Dim wr As XmlTextWriter = writer


#Region "Otros montos o cargos adicionales"
        'MONTOS ANTES DE IMPUESTOS
        If comprobante.MontosTotales IsNot Nothing Then
            ' The Gravado total is written whenever its object is present with a total of zero or
            ' more. A zero total still produces an element; only a missing object or a negative
            ' total leaves it out.
            If comprobante.MontosTotales.Gravado IsNot Nothing Then
                If comprobante.MontosTotales.Gravado.Total >= 0 Then
                    ' Order matters here: the ID child comes before PayableAmount, and the
                    ' currencyID attribute is written right after PayableAmount opens, because
                    ' attributes must come before that element's text.
                    wr.WriteStartElement("evdaria:AdditionalMonetaryTotal")
                    p_WriteElementString(writer, "1001", "evdaria:ID", "Gravado", "M")
                    wr.WriteStartElement("evdaria:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                    p_WriteValues(writer, _
                                   Proceso.f_transformar_decimales(CDec(comprobante.MontosTotales.Gravado.Total)), _
                                  "Gravado", "M")
                    ' Closes PayableAmount first and then AdditionalMonetaryTotal; dropping either
                    ' call would nest everything written later inside this total.
                    wr.WriteEndElement()
                    wr.WriteEndElement()
                End If
            End If
        End If

        If comprobante.MontosTotales IsNot Nothing Then
            If comprobante.MontosTotales.Gratuito IsNot Nothing Then
                ' Same rule as the Gravado total: a Gratuito object with a total of 0 or more
                ' produces an AdditionalMonetaryTotal with ID 1004.
                If comprobante.MontosTotales.Gratuito.Total >= 0 Then
                    wr.WriteStartElement("evdaria:AdditionalMonetaryTotal")
                    p_WriteElementString(writer, "1004", "evdaria:ID", "Gravado", "M")
                    wr.WriteStartElement("evdaria:PayableAmount")
                    p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "Moneda", "M")
                    p_WriteValues(writer, _
                                   Proceso.f_transformar_decimales(CDec(comprobante.MontosTotales.Gratuito.Total)), _
                                  "Gravado", "M")
                    wr.WriteEndElement()
                    wr.WriteEndElement()
                End If
            End If
        End If
        'Fin de ANTES DE IMPUESTOS       


        For Each itemF In listaMontosAdicionales
            With writer
                If p_ValidaNuloVacio(itemF.Codigo) Then
                    ' Only codes outside 1001 to 1005, 2001, 2003 and 3001 reach the output. For
                    ' example, an item coded 1001 is skipped even when its amounts are positive,
                    ' so the output has no second element with the ID of the fixed Gravado total
                    ' written above.
                    If itemF.Codigo <> "2003" AndAlso _
                        itemF.Codigo <> "1001" AndAlso _
                        itemF.Codigo <> "1002" AndAlso _
                        itemF.Codigo <> "1003" AndAlso _
                        itemF.Codigo <> "1004" AndAlso _
                        itemF.Codigo <> "2001" AndAlso _
                        itemF.Codigo <> "3001" AndAlso _
                        itemF.Codigo <> "1005" Then
                        .WriteStartElement("evdaria:AdditionalMonetaryTotal")
                        p_WriteElementString(writer, itemF.Codigo, "evdaria:ID", "Codigo", "M")

                        ' Val reads the leading number from BasePercepcion, so a blank or
                        ' non-numeric value gives 0 and ReferenceAmount is left out. When it is
                        ' written, the value goes through CStr with no rounding.
                        If Val(itemF.BasePercepcion) > 0 Then
                            .WriteStartElement("evdaria:ReferenceAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "C")
                            p_WriteValues(writer, _
                                          CStr(itemF.BasePercepcion), _
                                          "BasePercepcion", "C")
                            .WriteEndElement() 'Cierre ReferenceAmount
                        End If

                        ' PayableAmount appears for any MontoTotal of zero or more, so a zero
                        ' amount is written as "0.00".
                        If itemF.MontoTotal >= 0 Then
                            .WriteStartElement("evdaria:PayableAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, _
                                          Math.Round(itemF.MontoTotal, 2).ToString("#0.00"), _
                                          "MontoTotal", "M")
                            .WriteEndElement() 'Cierre PayableAmount
                        End If
                        ' TotalAmount is written only when MontoPercepcion parses above 0. The
                        ' optional children always come out in the order ReferenceAmount,
                        ' PayableAmount, TotalAmount.
                        If Val(itemF.MontoPercepcion) > 0 Then
                            .WriteStartElement("evdaria:TotalAmount")
                            p_WriteAtributotString(writer, comprobante.Moneda, "currencyID", "CodigoMoneda", "M")
                            p_WriteValues(writer, _
                                          Math.Round(itemF.MontoPercepcion, 2).ToString("#0.00"), "MontoPercepcion", "M")
                            .WriteEndElement() 'Cierre TotalAmount
                        End If
                        .WriteEndElement() 'Cierre de evdaria:AdditionalMonetaryTotal
                    End If
                End If
            End With
        Next itemF
        ' Clearing wr only drops this local reference; the caller's writer stays open and usable.
        wr = Nothing

#End Region

    End Sub

    ''' <summary>
    ''' Returns True on the first qualifying data it finds, checking in a fixed order: fixed totals,
    ''' extra amounts, detraccion entries, providers, then commercialization. It returns False only
    ''' when no check succeeds. A failure in the later checks is rethrown with a "|Proc;" prefix,
    ''' and the outer handler then wraps it again with "|Grupo;", so such a message carries both
    ''' prefixes and the _strGrupo value twice.
    ''' </summary>
    Public Function fnCrearUblExtension(ByVal comprobante As ENComprobante) As Boolean

        Dim validar As Boolean = False
        Try

            ' Follows the writer's rule: a Gravado or Gratuito object with a total of 0 or more is
            ' enough on its own.
            If comprobante.MontosTotales IsNot Nothing Then
                If comprobante.MontosTotales.Gravado IsNot Nothing Then
                    If comprobante.MontosTotales.Gravado.Total >= 0 Then
                        Return True
                    End If
                End If
                If comprobante.MontosTotales.Gratuito IsNot Nothing Then
                    If comprobante.MontosTotales.Gratuito.Total >= 0 Then
                        Return True
                    End If
                End If
            End If

            ''---- -VALIDAR SI LOS OTROS CARGOS CELDA 46 ESTA LLENADA----
            For Each itemF In comprobante.Comprobante_MontosAdicionalesGeneral
                ' Uses the same code exclusion list as the writer but is stricter. MontoTotal must
                ' parse above 0, and either BasePercepcion or MontoPercepcion must also be above
                ' 0. An item with MontoTotal 0 and a base of 100 is ignored here, yet the writer
                ' would still emit it.
                If itemF.Codigo <> "2003" AndAlso _
                    itemF.Codigo <> "1001" AndAlso _
                    itemF.Codigo <> "1002" AndAlso _
                    itemF.Codigo <> "1003" AndAlso _
                    itemF.Codigo <> "1004" AndAlso _
                    itemF.Codigo <> "2001" AndAlso _
                    itemF.Codigo <> "3001" AndAlso _
                    itemF.Codigo <> "1005" Then
                    If Val(itemF.MontoTotal) > 0 Then
                        If Val(itemF.BasePercepcion) > 0 Then Return True
                        If Val(itemF.MontoPercepcion) > 0 Then Return True
                    End If
                End If
            Next

            Try
                'Validacion Sector Hidrobiologico
                If comprobante.Detraccion IsNot Nothing Then
                    If comprobante.Detraccion.Count > 0 Then

                        For Each detraccion In comprobante.Detraccion

                            Dim validacionInnerDetraccion As Boolean = False
                            Dim ConDetraccion = True
                            ' A detraccion goes through the amount test only when it has a
                            ' Porcentaje or a ValorReferencial collection. One with only Monto
                            ' entries skips that test and goes on to the hydrobiological and
                            ' transport checks.
                            If detraccion.Porcentaje Is Nothing And detraccion.ValorReferencial Is Nothing Then
                                ConDetraccion = False
                            End If

                            If ConDetraccion Then

                                Dim ListaMontos As List(Of ENMonto) = New List(Of ENMonto)
                                If detraccion.Monto IsNot Nothing Then
                                    ' Keeps only entries whose code passes p_ValidaNuloVacio and
                                    ' whose value is above 0. And evaluates both sides, so Valor
                                    ' is read even when the code test fails.
                                    ListaMontos = (From eMonto As ENMonto In detraccion.Monto _
                                                  Where (p_ValidaNuloVacio(eMonto.Codigo) And eMonto.Valor > 0) _
                                                  ).ToList()
                                End If

                                Dim ListaPorcentaje As List(Of ENPorcentaje) = New List(Of ENPorcentaje)
                                If detraccion.Porcentaje IsNot Nothing Then
                                    ListaPorcentaje = (From ePor As ENPorcentaje In detraccion.Porcentaje _
                                                  Where (p_ValidaNuloVacio(ePor.Codigo) And ePor.Valor > 0) _
                                                  ).ToList()
                                End If

                                Dim ListaValorReferencia As List(Of ENValorReferencial) = New List(Of ENValorReferencial)
                                If detraccion.ValorReferencial IsNot Nothing Then
                                    ListaValorReferencia = (From eValor As ENValorReferencial In detraccion.ValorReferencial _
                                                               Where (p_ValidaNuloVacio(eValor.Codigo) And eValor.Valor > 0) _
                                                               ).ToList()
                                End If

                                ' One surviving entry in any of the three lists is enough to
                                ' return True.
                                If ListaMontos.Count > 0 OrElse ListaPorcentaje.Count > 0 OrElse ListaValorReferencia.Count > 0 Then Return True
                            End If

                            If detraccion.RecursosHidrobiologicos IsNot Nothing Then
                                If detraccion.RecursosHidrobiologicos.Count >= 1 Then
                                    ' hidrocount ends the loop after the first resource, so only
                                    ' the first ENRecursosHidrobiologicos entry is examined.
                                    Dim hidrocount As Integer = 0
                                    For Each recursoshidro As ENRecursosHidrobiologicos In detraccion.RecursosHidrobiologicos
                                        hidrocount += 1

                                        If recursoshidro.RecursosHidrobiologicos_Nombre IsNot Nothing AndAlso recursoshidro.RecursosHidrobiologicos_Nombre.Count >= 1 Then
                                            ' The loop body returns on its first element, so this
                                            ' only tests whether the name list is non-empty. The
                                            ' next three blocks do the same for description,
                                            ' unloading place and unloading date.
                                            For Each itemHidroNombre As ENRecursosHidrobiologicos_Nombre In recursoshidro.RecursosHidrobiologicos_Nombre
                                                Return True
                                            Next
                                        End If

                                        If recursoshidro.RecursosHidrobiologicos_Descripcion IsNot Nothing AndAlso recursoshidro.RecursosHidrobiologicos_Descripcion.Count >= 1 Then
                                            For Each itemHidroDescripcion As ENRecursosHidrobiologicos_Descripcion In recursoshidro.RecursosHidrobiologicos_Descripcion
                                                Return True
                                            Next
                                        End If

                                        If recursoshidro.RecursosHidrobiologicos_LugarDescarga IsNot Nothing AndAlso recursoshidro.RecursosHidrobiologicos_LugarDescarga.Count >= 1 Then
                                            For Each itemHidroLugarDescarga As ENRecursosHidrobiologicos_LugarDescarga In recursoshidro.RecursosHidrobiologicos_LugarDescarga
                                                Return True
                                            Next
                                        End If

                                        If recursoshidro.RecursosHidrobiologicos_FechaDescarga IsNot Nothing AndAlso recursoshidro.RecursosHidrobiologicos_FechaDescarga.Count >= 1 Then
                                            For Each itemHidroFechaDescarga As ENRecursosHidrobiologicos_FechaDescarga In recursoshidro.RecursosHidrobiologicos_FechaDescarga
                                                Return True
                                            Next
                                        End If

                                        If hidrocount = 1 Then Exit For
                                    Next
                                End If
                            End If


                            If detraccion.TransporteBienes IsNot Nothing Then
                                If detraccion.TransporteBienes.Count > 0 Then
                                    For Each transported As ENTransporteBienes In detraccion.TransporteBienes
                                        ' In Visual Basic a Nothing string compares equal to "",
                                        ' so a field left as Nothing does not return True. Only
                                        ' non-empty text, or a ValorReferencial above 0, does.
                                        If transported.NumeroMTC <> "" Then Return True
                                        If transported.ConfiguracionVehicular <> "" Then Return True
                                        If transported.PuntoOrigen <> "" Then Return True
                                        If transported.PuntoDestino <> "" Then Return True
                                        If transported.ValorReferencial > 0 Then Return True
                                    Next
                                End If
                            End If
                        Next

                    End If
                End If

                'Validaciones Adicionales
                If comprobante.Proveedor IsNot Nothing Then
                    If comprobante.Proveedor.Count > 0 Then
                        ' A non-empty expediente, executing unit, selection process or contract
                        ' number on any provider returns True.
                        For Each itemProveedor As ENProveedor In comprobante.Proveedor
                            If itemProveedor.NumeroExpediente <> "" Then Return True
                            If itemProveedor.CodigoUnidadEjecutora <> "" Then Return True
                            If itemProveedor.NumeroProcesoSeleccion <> "" Then Return True
                            If itemProveedor.NumeroContrato <> "" Then Return True
                        Next
                    End If
                End If

                'Validaciones Adicionales de la Comercializacion
                If comprobante.Comercializacion IsNot Nothing Then
                    If comprobante.Comercializacion.Count > 0 Then
                        ' Any non-empty concession, declaration, registry, resolution or
                        ' mineral-grade field on any commercialization entry returns True.
                        For Each itemComercializacion As ENComercializacion In comprobante.Comercializacion
                            If itemComercializacion.CodigoConcesionMinera <> "" Then Return True
                            If itemComercializacion.NroDeclaracionCompromiso <> "" Then Return True
                            If itemComercializacion.NroRegistroEspecial <> "" Then Return True
                            If itemComercializacion.NroResolucionAutoriza <> "" Then Return True
                            If itemComercializacion.LeyMineral <> "" Then Return True
                        Next
                    End If
                End If

            Catch ex As Exception
                Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message())
            End Try

            ' Reached only when no check returned True. Assigning to the function name sets the
            ' value returned when the function ends.
            fnCrearUblExtension = False

        Catch ex As Exception
            Throw New Exception("|Grupo;" & _strGrupo & " Motivo;" & ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Returns True when at least one argument is True. With no arguments the loop never runs, so
    ''' the result is False.
    ''' </summary>
    Private Function HayUnVerdadero(ByVal ParamArray opciones As Boolean()) As Boolean
        For Each item As Boolean In opciones
            If item Then Return True
        Next
        Return False
    End Function

End Class

' Checks lists of business-entity objects for a receipt (consignee, sender, external-trade header
' and detail lines, tax groups, exchange rates and the purchase-order number) and copies the
' accepted values into DataTables that the caller passes by reference. Each method stands alone:
' it returns True on success, and on failure it returns False with a message in CadenaError,
' stopping at the first bad entry. In the consignee, sender and exchange-rate methods, rows added
' for earlier entries stay in the table when a later entry fails, while the external-trade detail
' method clears its table instead. The consignee, sender, purchase-order and exchange-rate tables
' must arrive with their columns already defined, while the two external-trade methods add their
' own columns.
Imports DLL_EntidadNegocio
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Linq
Imports Libreria.XML.Facturacion

Partial Public Class ValidationDocument

    ''' <summary>
    ''' Appends one row per consignee to dtConsignatario, which must already hold the columns
    ''' written below. On failure the method leaves through Exit Function without setting its return
    ''' value, so the caller gets False; on success it reaches the final Return with True.
    ''' </summary>
    Public Function Validar_Consignatario(ByVal oConsignatario As List(Of ENConsignatario), _
                                 ByRef dtConsignatario As DataTable, ByRef CadenaError As String, versionUBL As String, tipoComprobante As String) As Boolean
        Dim bRpta As Boolean

        ' For UBL 2.1 with receipt type "07" or "08" the list is neither checked nor copied and
        ' the method returns True, so oConsignatario may even be Nothing here. On the other path a
        ' Nothing list raises NullReferenceException at Count, and an empty list adds no rows and
        ' returns True.
        If versionUBL = "2.1" AndAlso (tipoComprobante = "07" OrElse tipoComprobante = "08") Then
            bRpta = True

        Else
            For index = 0 To oConsignatario.Count - 1

                bRpta = False
                ' An entry is accepted when at least one of its eleven text fields is neither
                ' Nothing nor empty. Whitespace counts as content, so an entry whose only value is
                ' Telefono = " " passes, while one with every field Nothing or "" fails.
                Dim ValObtenido = (Not (oConsignatario(index).RazonSocial Is Nothing) AndAlso Not oConsignatario(index).RazonSocial.Equals(String.Empty)) OrElse _
                               (Not (oConsignatario(index).Ubigeo Is Nothing) AndAlso Not oConsignatario(index).Ubigeo.Equals(String.Empty)) OrElse _
                               (Not (oConsignatario(index).Urbanizacion Is Nothing) AndAlso Not oConsignatario(index).Urbanizacion.Equals(String.Empty)) OrElse _
                               (Not (oConsignatario(index).Provincia Is Nothing) AndAlso Not oConsignatario(index).Provincia.Equals(String.Empty)) OrElse _
                               (Not (oConsignatario(index).Distrito Is Nothing) AndAlso Not oConsignatario(index).Distrito.Equals(String.Empty)) OrElse _
                                (Not (oConsignatario(index).CodigoPais Is Nothing) AndAlso Not oConsignatario(index).CodigoPais.Equals(String.Empty)) OrElse _
                                 (Not (oConsignatario(index).Telefono Is Nothing) AndAlso Not oConsignatario(index).Telefono.Equals(String.Empty)) OrElse _
                                  (Not (oConsignatario(index).Departamento Is Nothing) AndAlso Not oConsignatario(index).Departamento.Equals(String.Empty)) OrElse _
                                  (Not (oConsignatario(index).Codigo Is Nothing) AndAlso Not oConsignatario(index).Codigo.Equals(String.Empty)) OrElse _
                                  (Not (oConsignatario(index).Nombre Is Nothing) AndAlso Not oConsignatario(index).Nombre.Equals(String.Empty)) OrElse _
                                        (Not (oConsignatario(index).Direccion Is Nothing) AndAlso Not oConsignatario(index).Direccion.Equals(String.Empty))

                If ValObtenido Then
                    bRpta = True
                End If
                ' A consignee with no data stops the whole call, but rows already added for
                ' earlier consignees remain in dtConsignatario.
                If Not bRpta Then
                    CadenaError = "Consignatario: Todos los campos están vacíos"
                    bRpta = False
                    Exit Function
                End If

                ' The new row is always the last one, so index2 is Rows.Count - 1 even when the
                ' table already held rows from an earlier call.
                dtConsignatario.Rows.Add()
                Dim index2 As Integer = 0
                index2 = dtConsignatario.Rows.Count - 1

                ' Each field is copied as it is. Nothing becomes DBNull.Value, while an empty
                ' string is stored as an empty string, not as a null.
                If Not oConsignatario(index).RazonSocial Is Nothing Then
                    dtConsignatario.Rows(index2)("RazonSocial") = oConsignatario(index).RazonSocial.ToString()
                Else
                    dtConsignatario.Rows(index2)("RazonSocial") = DBNull.Value
                End If
                If Not oConsignatario(index).Ubigeo Is Nothing Then
                    dtConsignatario.Rows(index2)("Ubigeo") = oConsignatario(index).Ubigeo.ToString()
                Else
                    dtConsignatario.Rows(index2)("Ubigeo") = DBNull.Value
                End If
                If Not oConsignatario(index).Urbanizacion Is Nothing Then
                    dtConsignatario.Rows(index2)("Urbanizacion") = oConsignatario(index).Urbanizacion.ToString()
                Else
                    dtConsignatario.Rows(index2)("Urbanizacion") = DBNull.Value
                End If
                If Not oConsignatario(index).Provincia Is Nothing Then
                    dtConsignatario.Rows(index2)("Provincia") = oConsignatario(index).Provincia.ToString()
                Else
                    dtConsignatario.Rows(index2)("Provincia") = DBNull.Value
                End If
                If Not oConsignatario(index).Distrito Is Nothing Then
                    dtConsignatario.Rows(index2)("Distrito") = oConsignatario(index).Distrito.ToString()
                Else
                    dtConsignatario.Rows(index2)("Distrito") = DBNull.Value
                End If
                If Not oConsignatario(index).CodigoPais Is Nothing Then
                    dtConsignatario.Rows(index2)("CodigoPais") = oConsignatario(index).CodigoPais.ToString()
                Else
                    dtConsignatario.Rows(index2)("CodigoPais") = DBNull.Value
                End If
                If Not oConsignatario(index).Direccion Is Nothing Then
                    dtConsignatario.Rows(index2)("Direccion") = oConsignatario(index).Direccion.ToString()
                Else
                    dtConsignatario.Rows(index2)("Direccion") = DBNull.Value
                End If
                If Not oConsignatario(index).Departamento Is Nothing Then
                    dtConsignatario.Rows(index2)("Departamento") = oConsignatario(index).Departamento.ToString()
                Else
                    dtConsignatario.Rows(index2)("Departamento") = DBNull.Value
                End If
                If Not oConsignatario(index).Telefono Is Nothing Then
                    dtConsignatario.Rows(index2)("Telefono") = oConsignatario(index).Telefono.ToString()
                Else
                    dtConsignatario.Rows(index2)("Telefono") = DBNull.Value
                End If
                If Not oConsignatario(index).Codigo Is Nothing Then
                    dtConsignatario.Rows(index2)("Codigo") = oConsignatario(index).Codigo.ToString()
                Else
                    dtConsignatario.Rows(index2)("Codigo") = DBNull.Value
                End If
                If Not oConsignatario(index).Nombre Is Nothing Then
                    dtConsignatario.Rows(index2)("Nombre") = oConsignatario(index).Nombre.ToString()
                Else
                    dtConsignatario.Rows(index2)("Nombre") = DBNull.Value
                End If
                dtConsignatario.Rows(index2)("TipoContacto") = "05"
                ' Item numbers entries by their position in this list, starting at 1, not by table
                ' row. The third consignee gets "3" even if the table already held rows, so a
                ' second call on the same table starts again at "1".
                dtConsignatario.Rows(index2)("Item") = (index + 1).ToString
            Next
        End If
        bRpta = True

        Return bRpta
    End Function


    ''' <summary>
    ''' Follows the same flow as Validar_Consignatario, but for senders. The UBL 2.1 types "07" and
    ''' "08" skip everything, each entry needs at least one non-empty field, failure returns False
    ''' through Exit Function, and success returns True.
    ''' </summary>
    Public Function Validar_Remitente(ByVal oRemitente As List(Of ENRemitente), _
                                 ByRef dtRemitente As DataTable, ByRef CadenaError As String, versionUBL As String, tipoComprobante As String) As Boolean
        Dim bRpta As Boolean

        If versionUBL = "2.1" AndAlso (tipoComprobante = "07" OrElse tipoComprobante = "08") Then
            bRpta = True

        Else
            For index = 0 To oRemitente.Count - 1

                bRpta = False
                ' Nine fields are checked here. Unlike the consignee check there is no Codigo or
                ' Nombre, and those columns are not filled for senders.
                Dim ValObtenido = (Not (oRemitente(index).RazonSocial Is Nothing) AndAlso Not oRemitente(index).RazonSocial.Equals(String.Empty)) OrElse _
                                   (Not (oRemitente(index).Ubigeo Is Nothing) AndAlso Not oRemitente(index).Ubigeo.Equals(String.Empty)) OrElse _
                                   (Not (oRemitente(index).Urbanizacion Is Nothing) AndAlso Not oRemitente(index).Urbanizacion.Equals(String.Empty)) OrElse _
                                   (Not (oRemitente(index).Provincia Is Nothing) AndAlso Not oRemitente(index).Provincia.Equals(String.Empty)) OrElse _
                                   (Not (oRemitente(index).Distrito Is Nothing) AndAlso Not oRemitente(index).Distrito.Equals(String.Empty)) OrElse _
                                    (Not (oRemitente(index).CodigoPais Is Nothing) AndAlso Not oRemitente(index).CodigoPais.Equals(String.Empty)) OrElse _
                                     (Not (oRemitente(index).Telefono Is Nothing) AndAlso Not oRemitente(index).Telefono.Equals(String.Empty)) OrElse _
                                      (Not (oRemitente(index).Departamento Is Nothing) AndAlso Not oRemitente(index).Departamento.Equals(String.Empty)) OrElse _
                                        (Not (oRemitente(index).Direccion Is Nothing) AndAlso Not oRemitente(index).Direccion.Equals(String.Empty))

                If ValObtenido Then
                    bRpta = True
                End If
                If Not bRpta Then
                    CadenaError = "Remitente: Todos los campos están vacíos"
                    bRpta = False
                    Exit Function
                End If

                dtRemitente.Rows.Add()
                Dim index2 As Integer = 0
                index2 = dtRemitente.Rows.Count - 1

                If Not oRemitente(index).RazonSocial Is Nothing Then
                    dtRemitente.Rows(index2)("RazonSocial") = oRemitente(index).RazonSocial.ToString()
                Else
                    dtRemitente.Rows(index2)("RazonSocial") = DBNull.Value
                End If
                If Not oRemitente(index).Ubigeo Is Nothing Then
                    dtRemitente.Rows(index2)("Ubigeo") = oRemitente(index).Ubigeo.ToString()
                Else
                    dtRemitente.Rows(index2)("Ubigeo") = DBNull.Value
                End If
                If Not oRemitente(index).Urbanizacion Is Nothing Then
                    dtRemitente.Rows(index2)("Urbanizacion") = oRemitente(index).Urbanizacion.ToString()
                Else
                    dtRemitente.Rows(index2)("Urbanizacion") = DBNull.Value
                End If
                If Not oRemitente(index).Provincia Is Nothing Then
                    dtRemitente.Rows(index2)("Provincia") = oRemitente(index).Provincia.ToString()
                Else
                    dtRemitente.Rows(index2)("Provincia") = DBNull.Value
                End If
                If Not oRemitente(index).Distrito Is Nothing Then
                    dtRemitente.Rows(index2)("Distrito") = oRemitente(index).Distrito.ToString()
                Else
                    dtRemitente.Rows(index2)("Distrito") = DBNull.Value
                End If
                If Not oRemitente(index).CodigoPais Is Nothing Then
                    dtRemitente.Rows(index2)("CodigoPais") = oRemitente(index).CodigoPais.ToString()
                Else
                    dtRemitente.Rows(index2)("CodigoPais") = DBNull.Value
                End If
                If Not oRemitente(index).Direccion Is Nothing Then
                    dtRemitente.Rows(index2)("Direccion") = oRemitente(index).Direccion.ToString()
                Else
                    dtRemitente.Rows(index2)("Direccion") = DBNull.Value
                End If
                If Not oRemitente(index).Departamento Is Nothing Then
                    dtRemitente.Rows(index2)("Departamento") = oRemitente(index).Departamento.ToString()
                Else
                    dtRemitente.Rows(index2)("Departamento") = DBNull.Value
                End If
                If Not oRemitente(index).Telefono Is Nothing Then
                    dtRemitente.Rows(index2)("Telefono") = oRemitente(index).Telefono.ToString()
                Else
                    dtRemitente.Rows(index2)("Telefono") = DBNull.Value
                End If
                ' Sender rows carry "06" where consignee rows carry "05". Item again restarts at 1
                ' on each call.
                dtRemitente.Rows(index2)("TipoContacto") = "06"
                dtRemitente.Rows(index2)("Item") = (index + 1).ToString
            Next
        End If
        bRpta = True

        Return bRpta
    End Function

    ''' <summary>
    ''' Adds the purchase-order number as a single-value row, and that value goes into the table's
    ''' first column. The table therefore needs at least one column.
    ''' </summary>
    Public Function Validar_CabeceraAdicionales(ByVal oEnComprobante As ENComprobante, ByRef dtCabeceraComprobanteCabecera As DataTable, ByRef CadenaError As String) As Boolean
        Dim bRpta As Boolean

        Try
            ' A Nothing or whitespace-only number adds no row but still counts as success, so a
            ' receipt without an order number returns True and leaves the table unchanged.
            If Not oEnComprobante.NroOrdenCompra Is Nothing AndAlso oEnComprobante.NroOrdenCompra.Trim.Length > 0 Then
                dtCabeceraComprobanteCabecera.Rows.Add(oEnComprobante.NroOrdenCompra)
            End If
            bRpta = True
        Catch ex As Exception
            ' Any exception, such as one from a table with no columns, leaves bRpta at its default
            ' False. The method then returns False with the exception text as the message.
            CadenaError = ex.Message
        End Try
        Return bRpta
    End Function

    ''' <summary>
    ''' Only the first element of the list is copied, into a single row, and any further elements
    ''' are ignored.
    ''' </summary>
    Public Function fValidar_ComercioExterior(
                              ByVal oComercioExterior As List(Of ENComercioExterior), _
                              ByRef dtComprobanteComercioExterior As DataTable, _
                              ByRef CadenaError As String) As Boolean
        Dim ValidarVacios As Boolean = False
        Dim bRpta As Boolean

        ' Nothing and an empty list are both rejected with the same message before the table is
        ' touched.
        If oComercioExterior Is Nothing Then
            ValidarVacios = True
        End If
        If Not oComercioExterior Is Nothing AndAlso oComercioExterior.Count = 0 Then
            ValidarVacios = True
        End If
        If ValidarVacios Then
            CadenaError = "Comercio Exterior: Todos los campos están vacíos"
            Return False
        End If

        ' The columns are added unconditionally, so the table must arrive without them; calling
        ' this twice on the same DataTable raises DuplicateNameException at the first Add. Columns
        ' added by name alone default to String, and FechaEmbarque is the only one typed as
        ' DateTime.
        With dtComprobanteComercioExterior
            .Columns.Add("PesoBrutoUnidad")
            .Columns.Add("PesoBruto")
            .Columns.Add("NumeroConfirmacion")
            .Columns.Add("Marcas")
            .Columns.Add("Flete")
            .Columns.Add("Seguro")
            .Columns.Add("ReferenciaExportacion")
            .Columns.Add("CodigoPuertoEmbarque")
            .Columns.Add("CodigoPuertoDesembarque")
            .Columns.Add("PesoNetoUnidad")
            .Columns.Add("PesoNeto")
            .Columns.Add("Indicador")
            .Columns.Add("Carrier")
            .Columns.Add("NumeroBL")
            .Columns.Add("FechaEmbarque", Type.GetType("System.DateTime"))
        End With
        dtComprobanteComercioExterior.Rows.Add()

        ' The values go into Rows(0), which is the new row only when the table started empty. Each
        ' value is passed to a ValidarCampo_ helper picked by its type, along with the row and the
        ' column name. No result from those calls is used, so the method returns True once it gets
        ' past the empty-list check.
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "PesoBrutoUnidad", oComercioExterior(0).PesoBrutoUnidad)
        ValidarCampo_Decimal(dtComprobanteComercioExterior.Rows(0), "PesoBruto", oComercioExterior(0).PesoBruto)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "NumeroConfirmacion", oComercioExterior(0).NumeroConfirmacion)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "Marcas", oComercioExterior(0).Marcas)
        ValidarCampo_Decimal(dtComprobanteComercioExterior.Rows(0), "Flete", oComercioExterior(0).Flete)
        ValidarCampo_Decimal(dtComprobanteComercioExterior.Rows(0), "Seguro", oComercioExterior(0).Seguro)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "ReferenciaExportacion", oComercioExterior(0).ReferenciaExportacion)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "CodigoPuertoEmbarque", oComercioExterior(0).CodigoPuertoEmbarque)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "CodigoPuertoDesembarque", oComercioExterior(0).CodigoPuertoDesembarque)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "PesoNetoUnidad", oComercioExterior(0).PesoNetoUnidad)
        ValidarCampo_Decimal(dtComprobanteComercioExterior.Rows(0), "PesoNeto", oComercioExterior(0).PesoNeto)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "Indicador", oComercioExterior(0).Indicador)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "Carrier", oComercioExterior(0).Carrier)
        ValidarCampo_String(dtComprobanteComercioExterior.Rows(0), "NumeroBL", oComercioExterior(0).NumeroBL)
        ValidarCampo_DateTime(dtComprobanteComercioExterior.Rows(0), "FechaEmbarque", oComercioExterior(0).FechaEmbarque)

        Return True
    End Function


    ''' <summary>
    ''' Appends one row per external-trade detail entry of a single receipt line. The columns are
    ''' created only when the table has none, so the same table can be passed for every line and
    ''' keeps growing.
    ''' </summary>
    Public Function fValidar_ComercioExteriorDetalle(
                              ByVal oComprobanteDetalle As ENComprobanteDetalle, _
                              ByRef dtComprobanteComercioExteriorDetalle As DataTable, _
                              ByRef CadenaError As String) As Boolean
        Dim bRpta As Boolean
        Dim ValidarVacios As Boolean = True

        If dtComprobanteComercioExteriorDetalle.Columns.Count = 0 Then
            With dtComprobanteComercioExteriorDetalle
                .Columns.Add("Item")
                .Columns.Add("Paquetes")
                .Columns.Add("PesoNetoUnidad")
                .Columns.Add("PesoNeto")
                .Columns.Add("PesoBrutoUnidad")
                .Columns.Add("PesoBruto")
            End With
        End If

        Dim Item As Integer = 0
        ' An empty detail list adds nothing and returns True. ValidarVacios is set to True once
        ' before the loop and is only ever cleared inside it, so after one entry clears it, later
        ' entries skip the all-empty check.
        For index = 0 To oComprobanteDetalle.ComprobanteComercioExteriorDetalle.Count - 1
            With oComprobanteDetalle.ComprobanteComercioExteriorDetalle.Item(index)
                ' The chain stops at its first match, and any match marks the entry as having
                ' data. The matches are a non-numeric Paquetes, a non-empty PesoNetoUnidad or
                ' PesoBrutoUnidad, or a numeric PesoNeto or PesoBruto.
                If Not IsNumeric(.Paquetes) Then
                    ValidarVacios = False
                ElseIf Not .PesoNetoUnidad Is Nothing AndAlso Not .PesoNetoUnidad.Equals(String.Empty) Then
                    ValidarVacios = False
                ElseIf IsNumeric(.PesoNeto) Then
                    ValidarVacios = False
                ElseIf Not .PesoBrutoUnidad Is Nothing AndAlso Not .PesoBrutoUnidad.Equals(String.Empty) Then
                    ValidarVacios = False
                ElseIf IsNumeric(.PesoBruto) Then
                    ValidarVacios = False
                End If
                ' Missing unit strings are replaced by "" on the entity itself. The caller's
                ' object is therefore changed, and the row gets an empty string rather than
                ' DBNull.
                If .PesoNetoUnidad Is Nothing Then
                    .PesoNetoUnidad = ""
                End If
                If .PesoBrutoUnidad Is Nothing Then
                    .PesoBrutoUnidad = ""
                End If
                ' Zero is allowed but a negative value is not. For example, PesoNeto = -0.5 clears
                ' the table and returns False with the PesoNeto message.
                If .Paquetes < Decimal.Zero Then
                    CadenaError = "Comercio Exterior Detalle: Debe de ingresar un valor mayor o igual a Cero en el Paquete"
                    ' Clear removes every row, including those from earlier entries and earlier
                    ' calls on this table, but it keeps the columns, so the table stays ready for
                    ' reuse.
                    dtComprobanteComercioExteriorDetalle.Clear()
                    Exit Function
                End If
                If .PesoNeto < Decimal.Zero Then
                    CadenaError = "Comercio Exterior Detalle: Debe de ingresar un valor mayor o igual a Cero en el PesoNeto"
                    dtComprobanteComercioExteriorDetalle.Clear()
                    Exit Function
                End If
                If .PesoBruto < Decimal.Zero Then
                    CadenaError = "Comercio Exterior Detalle: Debe de ingresar un valor mayor o igual a Cero en el PesoBruto"
                    dtComprobanteComercioExteriorDetalle.Clear()
                    Exit Function
                End If
            End With

            ' The all-empty check runs after the negative-value checks, so an entry with a
            ' negative value reports the negative value rather than emptiness.
            If ValidarVacios Then
                CadenaError = "Comercio Exterior Detalle: Todos los campos están vacíos"
                dtComprobanteComercioExteriorDetalle.Clear()
                Exit Function
            End If

            With oComprobanteDetalle.ComprobanteComercioExteriorDetalle.Item(index)
                dtComprobanteComercioExteriorDetalle.Rows.Add()
                ' Item is the 1-based row number across the whole table. With two rows already
                ' present from an earlier line, the new row is number 3, unlike the consignee and
                ' sender methods, which number by position in their input list.
                Item = dtComprobanteComercioExteriorDetalle.Rows.Count
                ValidarCampo_Integer(dtComprobanteComercioExteriorDetalle.Rows(Item - 1), "Item", Item)
                ValidarCampo_Decimal(dtComprobanteComercioExteriorDetalle.Rows(Item - 1), "Paquetes", .Paquetes)
                ValidarCampo_String(dtComprobanteComercioExteriorDetalle.Rows(Item - 1), "PesoNetoUnidad", .PesoNetoUnidad)
                ValidarCampo_Decimal(dtComprobanteComercioExteriorDetalle.Rows(Item - 1), "PesoNeto", .PesoNeto)
                ValidarCampo_String(dtComprobanteComercioExteriorDetalle.Rows(Item - 1), "PesoBrutoUnidad", .PesoBrutoUnidad)
                ValidarCampo_Decimal(dtComprobanteComercioExteriorDetalle.Rows(Item - 1), "PesoBruto", .PesoBruto)
            End With
        Next

        ' Reached only when every entry passed; failures leave through Exit Function, which
        ' returns False.
        bRpta = True

        Return bRpta
    End Function

    ''' <summary>
    ''' Checks that each tax group has CodigoTributo, CodigoUN and DesTributo; it only validates and
    ''' fills no table. A Nothing list fails, and an empty list returns True with CadenaError left
    ''' as it was.
    ''' </summary>
    Public Function fValidar_ComprobanteImpuesto(ByVal oComprobanteImpuestos As List(Of ENComprobanteImpuestos), _
                                                 ByRef CadenaError As String) As Boolean
        Dim bRpta As Boolean = True

        If oComprobanteImpuestos Is Nothing Then
            CadenaError = "No se enviaron datos en ComprobanteImpuesto."
            Return False
        Else
            For index = 0 To oComprobanteImpuestos.Count - 1
                If oComprobanteImpuestos.ElementAt(index) Is Nothing Then
                    CadenaError = "No se enviaron datos en ComprobanteImpuesto en el grupo #" & (index + 1).ToString
                    Return False
                End If

                ' The message prefix is written before the checks, and each missing field is
                ' appended to it. The ", " separator is added only when bRpta is already False,
                ' which happens only after an earlier field in this same group failed, because a
                ' failing group returns at once. For group 2 with CodigoTributo and DesTributo
                ' missing, the message is the prefix naming group #2, then the CodigoTributo text,
                ' ", ", and the DesTributo text.
                CadenaError = " No se enviaron los datos de ComprobanteImpuesto en el grupo #" & (index + 1).ToString & " en; "
                'CodigoTributo
                If oComprobanteImpuestos.ElementAt(index).CodigoTributo Is Nothing OrElse oComprobanteImpuestos.ElementAt(index).CodigoTributo.Equals(String.Empty) Then
                    CadenaError = CadenaError & "Código de tributo en el campo CodigoTributo."
                    bRpta = False
                End If
                'CodigoUN
                If oComprobanteImpuestos.ElementAt(index).CodigoUN Is Nothing OrElse oComprobanteImpuestos.ElementAt(index).CodigoUN.Equals(String.Empty) Then
                    CadenaError = CadenaError & IIf(bRpta = True, "", ", ") & "Código del Tipo de Tributo  en el campo CodigoUN."
                    bRpta = False
                End If
                'DesTributo
                If oComprobanteImpuestos.ElementAt(index).DesTributo Is Nothing OrElse oComprobanteImpuestos.ElementAt(index).DesTributo.Equals(String.Empty) Then
                    CadenaError = CadenaError & IIf(bRpta = True, "", ", ") & "Nombre del Tributo en el campo DesTributo."
                    bRpta = False
                End If

                ' A complete group wipes the prefix, so success leaves CadenaError as "". The
                ' first incomplete group ends the call, and later groups are not checked.
                If bRpta = True Then
                    CadenaError = ""
                Else
                    Return False
                End If
            Next
        End If
        Return bRpta
    End Function

    ''' <summary>
    ''' Appends one row per exchange rate to dtTipoCambio, whose MonedaOrigen, MonedaDestino and
    ''' TipoCambio columns must already exist.
    ''' </summary>
    Public Function Validar_TipoCambio(ByVal oTipoCambio As List(Of ENTipoCambio), ByRef dtTipoCambio As DataTable, ByRef CadenaError As String) As Boolean
        Dim bRpta As Boolean

        ' A Nothing list leaves through Exit Function, so the caller gets False. The zero-element
        ' message is used only for Nothing; an empty list adds no rows and returns True.
        If oTipoCambio Is Nothing Then
            CadenaError = "Tipo de Cambio: Su listado obtenido tiene 0 elementos."
            Exit Function
        End If
        For index = 0 To oTipoCambio.Count - 1
            bRpta = False
            ' An entry counts as filled when either currency code is non-empty or the rate is
            ' above zero. MonedaOrigen = "", MonedaDestino = Nothing and TipoCambio = 0 fail,
            ' while the same entry with TipoCambio = 3.75 passes.
            Dim ValObtenido = (Not (oTipoCambio(index).MonedaOrigen Is Nothing) AndAlso Not oTipoCambio(index).MonedaOrigen.Equals(String.Empty)) OrElse _
                               (Not (oTipoCambio(index).MonedaDestino Is Nothing) AndAlso Not oTipoCambio(index).MonedaDestino.Equals(String.Empty)) OrElse _
                               (oTipoCambio(index).TipoCambio > Decimal.Zero)

            If ValObtenido Then
                bRpta = True
            End If
            If Not bRpta Then
                CadenaError = "Tipo de Cambio: Todos los campos están vacíos"
                bRpta = False
                Exit Function
            End If

            ' As in the consignee and sender methods, rows added for earlier entries stay in the
            ' table when a later entry fails.
            dtTipoCambio.Rows.Add()
            Dim index2 As Integer = 0
            index2 = dtTipoCambio.Rows.Count - 1

            If Not oTipoCambio(index).MonedaOrigen Is Nothing Then
                dtTipoCambio.Rows(index2)("MonedaOrigen") = oTipoCambio(index).MonedaOrigen.ToString()
            Else
                dtTipoCambio.Rows(index2)("MonedaOrigen") = DBNull.Value
            End If
            If Not oTipoCambio(index).MonedaDestino Is Nothing Then
                dtTipoCambio.Rows(index2)("MonedaDestino") = oTipoCambio(index).MonedaDestino.ToString()
            Else
                dtTipoCambio.Rows(index2)("MonedaDestino") = DBNull.Value
            End If
            ' A rate of zero or below is stored as DBNull. A positive rate is stored as text from
            ' Decimal.ToString, which uses the current culture's decimal separator.
            If oTipoCambio(index).TipoCambio > Decimal.Zero Then
                dtTipoCambio.Rows(index2)("TipoCambio") = oTipoCambio(index).TipoCambio.ToString()
            Else
                dtTipoCambio.Rows(index2)("TipoCambio") = DBNull.Value
            End If

        Next

        ' Reached after the whole list is copied, and the method returns True whatever value bRpta
        ' held before.
        bRpta = True


        Return bRpta
    End Function


End Class

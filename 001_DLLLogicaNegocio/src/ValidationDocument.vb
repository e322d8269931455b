' Validates parsed electronic-invoice entities and turns them into DataRow values or DataTables
' for later storage. The ValidarCampo_ helpers write one value into a DataRow column and store
' DBNull when the value equals its type's default. The discount/charge checks stop at the first
' broken rule and return a single message. Validar_Detraccion and Validar_Hospedaje instead add
' their own columns to a caller-supplied table, append one row per accepted attribute numbered
' from "1", and collect every error message into one string. Both return False when any message
' was collected, even though some rows may already be in the table.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports log4net

Partial Public Class ValidationDocument

    Dim ErrorList As List(Of ENError_) = New List(Of ENError_)

    'Entidades de Negocio
    Dim oLNEmpresa As LNEmpresa = New LNEmpresa

    'Entidad de acceso a datos
    Dim oADComprobante As ADComprobante = New ADComprobante
    ''' <summary>
    ''' log4net logger named after the full type name of ValidationDocument, so its output can be
    ''' filtered by this class.
    ''' </summary>
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(ValidationDocument))

    '***********VALIDAMOS LOS CAMPOS IINGRESADOS EN XML  *****************
    Public Sub ValidarCampo_String(ByRef Fila As DataRow, ByVal Columna As String, ByVal Valor As String)

        ' Is checks for a null reference only, so an empty string is not turned into DBNull and is
        ' stored as an empty value.
        If Valor Is Nothing Then
            Fila(Columna) = DBNull.Value
        Else
            Fila(Columna) = Valor
        End If
    End Sub

    ''' <summary>
    ''' Stores a decimal in the given column, treating zero as "not supplied". A genuine amount of
    ''' 0.00 therefore reaches the row as DBNull, not 0.
    ''' </summary>
    Public Sub ValidarCampo_Decimal(ByRef Fila As DataRow, ByVal Columna As String, ByVal Valor As Decimal)

        ' Example: Valor = 0D gives DBNull, while Valor = 0.01D is stored as 0.01.
        If Valor = 0 Then
            Fila(Columna) = DBNull.Value
        Else
            Fila(Columna) = Valor
        End If

    End Sub
    ''' <summary>
    ''' Stores a date in the given column, treating the default DateTime as "not supplied".
    ''' </summary>
    Public Sub ValidarCampo_DateTime(ByRef Fila As DataRow, ByVal Columna As String, ByVal Valor As DateTime)
        ' Left uninitialised, so it holds DateTime's default (1 Jan 0001, 00:00:00) and serves as
        ' the "empty date" to compare against.
        Dim Fecha As DateTime

        ' Only an exact match with the default, time of day included, becomes DBNull; any other
        ' date, however early, is stored.
        If Valor = Fecha Then
            Fila(Columna) = DBNull.Value
        Else
            Fila(Columna) = Valor
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the decimal helper: an integer 0 is written as DBNull, so zero and "missing"
    ''' cannot be told apart in the row.
    ''' </summary>
    Public Sub ValidarCampo_Integer(ByRef Fila As DataRow, ByVal Columna As String, ByVal Valor As Integer)

        If Valor = 0I Then
            Fila(Columna) = DBNull.Value
        Else
            Fila(Columna) = Valor
        End If

    End Sub

    ''' <summary>
    ''' Checks one item-level discount/charge and returns False at the first failed rule, so
    ''' CadenaError holds a single message, not an accumulated list. The passed entity is also
    ''' changed in place, because Descripcion is normalised.
    ''' </summary>
    Public Function ValidarDetalle_DecuentoCargoDetalle_Item(ByVal DescuentoCargo As ENDescuentoCargoDetalle, ByRef CadenaError As String) As Boolean
        With DescuentoCargo
            ' In VB a string compared with = Nothing is also true for "", so both null and empty
            ' end up as "". Later code can then read Descripcion without a null check.
            If .Descripcion = Nothing Then
                .Descripcion = ""
            End If
            If Convert.ToDouble(.Monto) <= 0.0 Then
                CadenaError = "El monto ingresado en el Descuento/Cargo por Item, debe ser mayor a 0.00 (Cero)"
                Return False
            End If
            ' Only the indicator values 1 and 0 pass; anything else, for example 2, sets the
            ' message and returns False.
            If .Indicador = 1 Or .Indicador = 0 Then
            Else
                CadenaError = "El valor asignado en el indicador de Descuento/Cargo por Item, debe contener (1/0)"
                Return False
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Header-level version of the discount/charge check, with the same in-place Descripcion
    ''' normalisation and the same return-on-first-failure behaviour.
    ''' </summary>
    Public Function ValidarDetalle_DescuentoCargoDetalle_Cabecera(ByVal DescuentoCargo As ENDescuentoCargoCabecera, ByRef CadenaError As String) As Boolean
        With DescuentoCargo
            If .Descripcion = Nothing Then
                .Descripcion = ""
            End If
            ' Unlike the item check, a zero amount is allowed here and only negatives fail.
            ' Example: Monto = 0 returns True, Monto = -1 returns False.
            If Convert.ToDouble(.Monto) < 0.0 Then
                CadenaError = "El monto ingresado en el Descuento/Cargo por Cabecera, debe ser mayor a 0.00 (Cero) o igual a cero"
                Return False
            End If


            If .Indicador = 1 Or .Indicador = 0 Then
            Else
                CadenaError = "El valor asignado en el indicador de Descuento/Cargo de Cabecera, debe contener (1/0)"
                Return False
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Turns the first detraction entry into rows of dtComprobanteDetraccion, one row per
    ''' sub-section present, tagged by TipoDetraccion. Each sub-section is optional, but a list with
    ''' more than one element adds an error and no row. Errors do not stop processing; every message
    ''' is appended to CadenaError and the result is False if any was added. oDetraccion must
    ''' contain at least one element, because index 0 is read without a count check.
    ''' </summary>
    Public Function Validar_Detraccion(ByVal oDetraccion As List(Of ENDetraccion), ByRef dtComprobanteDetraccion As DataTable, ByRef CadenaError As String, ByVal versionUBL As String, ByVal tipoComprobante As String) As Boolean
        CadenaError = ""
        Dim I As Integer = 0

        ' Columns are added to whatever table the caller passes. DataTable rejects a duplicate
        ' column name, so the table must not already have these columns, and a second call with
        ' the same table fails. Columns added by name alone are String columns, so the numeric
        ' tags below are stored as text.
        With dtComprobanteDetraccion
            .Columns.Add("IdDetraccion")
            .Columns.Add("Codigo")
            .Columns.Add("Valor")
            .Columns.Add("TipoDetraccion")

        End With
        ' For UBL 2.1 credit and debit note types ("07", "08") the method returns right after
        ' creating the columns: the table stays empty and no detraction data is checked.
        If versionUBL = "2.1" Then

            If tipoComprobante = "07" Or tipoComprobante = "08" Then

                Return True

            End If

        End If
        Dim oDetraccionValorReferencial As New List(Of ENValorReferencial)

        ' Only the first detraction entry is read; any further entries in oDetraccion are ignored.
        oDetraccionValorReferencial = oDetraccion(0).ValorReferencial

        ' A null or empty list means the sub-section is absent, so it adds neither a row nor an
        ' error. The same pattern repeats for every sub-section below.
        If Not oDetraccionValorReferencial Is Nothing AndAlso oDetraccionValorReferencial.Count >= 1 Then
            If oDetraccionValorReferencial.Count > 1 Then
                CadenaError &= "La cantidad de registros en Valor Referencial de la Detracción excede la cantidad máxima. "

            Else


                ' The row is added before its fields are validated, so a row with a bad Codigo or
                ' Valor stays in the table with that column left DBNull while the error is
                ' recorded.
                dtComprobanteDetraccion.Rows.Add()
                ' IdDetraccion is the row count right after the add, giving dense ids in insertion
                ' order. Example: if only ValorReferencial and Porcentaje are present, their rows
                ' get "1" and "2", not positions based on the section order.
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                ' Here the code must equal "2003" whatever the UBL version; the Monto, Porcentaje
                ' and NumeroCuenta sections check their code only for version "2.0".
                If oDetraccionValorReferencial(0).Codigo Is Nothing OrElse Not oDetraccionValorReferencial(0).Codigo.Equals("2003") Then
                    CadenaError &= "El codigo ingresado en el Valor Referencial de la Detracción no es válido. "

                Else
                    dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = oDetraccionValorReferencial(0).Codigo.ToString
                End If
                If oDetraccionValorReferencial(0).Valor <= 0.0 Then
                    CadenaError &= "El valor ingresado en el Valor Referencial de la Detracción no es valido, debe ser mayor a Cero. "
                Else
                    dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = oDetraccionValorReferencial(0).Valor.ToString
                End If

                ' Each sub-section writes its own fixed TipoDetraccion (10, 20, 30, 40, 50,
                ' 61–64), which is the only way to tell the rows apart once they are in the table.
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 10
            End If
        End If

        Dim oDetraccionmonto As New List(Of ENMonto)

        oDetraccionmonto = oDetraccion(0).Monto

        If Not oDetraccionmonto Is Nothing AndAlso oDetraccionmonto.Count >= 1 Then

            If oDetraccionmonto.Count > 1 Then
                CadenaError &= "La cantidad de registros en Montos de la Detracción excede la cantidad máxima. "
            Else
                dtComprobanteDetraccion.Rows.Add()
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                ' For versions other than "2.0" the code is neither checked nor copied, so the
                ' row's Codigo stays DBNull.
                If versionUBL = "2.0" Then
                    If oDetraccionmonto(0).Codigo Is Nothing OrElse Not oDetraccionmonto(0).Codigo.Equals("2003") Then
                        CadenaError &= "El codigo ingresado en el Monto de la Detracción no es válido. "
                    Else
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = oDetraccionmonto(0).Codigo.ToString
                    End If
                End If
                ' Zero and negative values are rejected; the value is stored through ToString, so
                ' the String column holds its text form.
                If oDetraccionmonto(0).Valor <= 0.0 Then
                    CadenaError &= "El valor ingresado en el Monto de la Detracción no es valido, debe ser mayor a Cero. "
                Else
                    dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = oDetraccionmonto(0).Valor.ToString
                End If
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 20
            End If
        End If

        Dim oDetraccionporcentaje As New List(Of ENPorcentaje)

        oDetraccionporcentaje = oDetraccion(0).Porcentaje

        ' Percentage section: same rules as the amount section, with TipoDetraccion 30.
        If Not oDetraccionporcentaje Is Nothing AndAlso oDetraccionporcentaje.Count >= 1 Then
            If oDetraccionporcentaje.Count > 1 Then
                CadenaError &= "La cantidad de registros en el Porcentaje de la Detracción excede la cantidad máxima. "
            Else
                dtComprobanteDetraccion.Rows.Add()
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                If versionUBL = "2.0" Then
                    If oDetraccionporcentaje(0).Codigo Is Nothing OrElse Not oDetraccionporcentaje(0).Codigo.Equals("2003") Then
                        CadenaError &= "El codigo ingresado en el Porcentaje de la Detracción, no es válido. "
                    Else
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = oDetraccionporcentaje(0).Codigo.ToString
                    End If
                End If
                If oDetraccionporcentaje(0).Valor <= 0.0 Then
                    CadenaError &= "El valor ingresado en el Porcentaje de la Detracción no es valido, debe ser mayor a Cero. "
                Else
                    dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = oDetraccionporcentaje(0).Valor.ToString
                End If
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 30
            End If
        End If

        Dim oDetraccionBienesServicios As New List(Of ENBienesServicios)

        oDetraccionBienesServicios = oDetraccion(0).BienesServicios

        ' Goods-and-services section, tagged 40; its Valor is a text code, not a number.
        If Not oDetraccionBienesServicios Is Nothing AndAlso oDetraccionBienesServicios.Count >= 1 Then
            If oDetraccionBienesServicios.Count > 1 Then
                CadenaError &= "La cantidad de registros en los Bienes y Servicios de la Detracción excede la cantidad máxima. "
            Else
                dtComprobanteDetraccion.Rows.Add()
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                If oDetraccionBienesServicios(0).Codigo Is Nothing AndAlso oDetraccionBienesServicios(0).Codigo <> "2003" Then
                    CadenaError &= "El codigo ingresado en los Bienes y Servicios de la Detracción no es valido. "
                Else
                    dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = oDetraccionBienesServicios(0).Codigo.ToString
                End If
                ' The value must be non-empty text of exactly three characters. Example: "037" is
                ' accepted, while "37" or "0370" adds the three-digit error.
                If Not (oDetraccionBienesServicios(0).Valor IsNot Nothing AndAlso Not oDetraccionBienesServicios(0).Valor.Equals("")) OrElse oDetraccionBienesServicios(0).Valor.Length <> 3 Then
                    CadenaError &= "El valor ingresado en los Bienes y Servicios de la Detracción no es valido, la cantidad de dígitos del valor ingresado debe ser 3. "
                Else
                    dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = oDetraccionBienesServicios(0).Valor.ToString
                End If
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 40
            End If

        End If

        Dim oDetraccionNumeroCuenta As New List(Of ENNumeroCuenta)

        oDetraccionNumeroCuenta = oDetraccion(0).NumeroCuenta

        ' Account-number section, tagged 50. Its code, for version "2.0", only has to be present.
        If Not oDetraccionNumeroCuenta Is Nothing AndAlso oDetraccionNumeroCuenta.Count >= 1 Then
            If oDetraccionNumeroCuenta.Count > 1 Then
                CadenaError &= "La cantidad de registros en el Número de Cuenta de la Detracción excede la cantidad máxima. "
            Else
                dtComprobanteDetraccion.Rows.Add()
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                If versionUBL = "2.0" Then
                    If oDetraccionNumeroCuenta(0).Codigo Is Nothing Then
                        CadenaError &= "El codigo ingresado en el Número de Cuenta de la Detracción, no es valido. "
                    Else
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = oDetraccionNumeroCuenta(0).Codigo.ToString
                    End If
                End If
                ' Only a null or empty value is rejected here; the length of the account number is
                ' not checked by this condition.
                If (oDetraccionNumeroCuenta(0).Valor Is Nothing) OrElse (oDetraccionNumeroCuenta(0).Valor.Equals("")) Then
                    CadenaError &= "El valor ingresado en el Número de Cuenta de la Detracción no es valido, la cantidad de dígitos del valor ingresado debe ser 11. "
                Else
                    dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = oDetraccionNumeroCuenta(0).Valor.ToString
                End If
                dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 50

            End If

        End If

        Dim oDetraccion_RecursosHidrobiologicos As New List(Of ENRecursosHidrobiologicos)

        oDetraccion_RecursosHidrobiologicos = oDetraccion(0).RecursosHidrobiologicos

        ' The outer list must hold exactly one element. Inside it, the four sub-lists (name,
        ' description, landing place, landing date) are each optional, each limited to one
        ' element, and each produce their own row tagged 61 to 64. If all four are empty, no row
        ' and no error results.
        If Not oDetraccion_RecursosHidrobiologicos Is Nothing AndAlso oDetraccion_RecursosHidrobiologicos.Count >= 1 Then
            If oDetraccion_RecursosHidrobiologicos.Count > 1 Then
                CadenaError &= "La cantidad de registros en el Recursos Hidrobiológicos de la Detracción excede la cantidad máxima. "
            Else
                'validar nombre recursos

                If (oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Nombre IsNot Nothing AndAlso oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Nombre.Count >= 1) Then
                    ' Too many name entries adds an error but does not stop the description, place
                    ' and date checks that follow.
                    If oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Nombre.Count > 1 Then
                        CadenaError &= "La cantidad de registros en el RecursosHidrobiologicos_Nombre de la Detracción excede la cantidad máxima. "
                    Else

                        Dim ListaDetraccion_RecursosHidrobiologicos_Nombre As New List(Of ENRecursosHidrobiologicos_Nombre)
                        ListaDetraccion_RecursosHidrobiologicos_Nombre = oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Nombre

                        ' As in the other sections, the row is added before validation, so it
                        ' survives with empty columns when a check fails.
                        dtComprobanteDetraccion.Rows.Add()
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                        ' The code must be exactly four characters long; its content is not
                        ' checked. Example: "0001" passes, "001" fails.
                        If ListaDetraccion_RecursosHidrobiologicos_Nombre(0).Codigo Is Nothing OrElse ListaDetraccion_RecursosHidrobiologicos_Nombre(0).Codigo.Length <> 4 Then
                            CadenaError &= "El Codigo ingresado en el RecursosHidrobiologicos_Nombre de la Detracción no es valido, la cantidad de digitos debe ser de 4. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = ListaDetraccion_RecursosHidrobiologicos_Nombre(0).Codigo.ToString
                        End If
                        ' The name must be 1 to 100 characters; null and "" both fail.
                        If ListaDetraccion_RecursosHidrobiologicos_Nombre(0).Nombre Is Nothing OrElse ListaDetraccion_RecursosHidrobiologicos_Nombre(0).Nombre.Length < 1 OrElse ListaDetraccion_RecursosHidrobiologicos_Nombre(0).Nombre.Length > 100 Then
                            CadenaError &= "El Nombre ingresado en el RecursosHidrobiologicos_Nombre de la Detracción no es valido, la cantidad de digitos deber ser entre 1 a 100. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = ListaDetraccion_RecursosHidrobiologicos_Nombre(0).Nombre.ToString
                        End If

                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 61

                    End If

                End If

                'validar descripcion recursos
                If (oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Descripcion IsNot Nothing AndAlso oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Descripcion.Count >= 1) Then
                    If oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Descripcion.Count > 1 Then
                        CadenaError &= "La cantidad de registros en el RecursosHidrobiologicos_Descripcion de la Detracción excede la cantidad máxima. "
                    Else

                        Dim ListaDetraccion_RecursosHidrobiologicos_Descripcion As New List(Of ENRecursosHidrobiologicos_Descripcion)
                        ListaDetraccion_RecursosHidrobiologicos_Descripcion = oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_Descripcion

                        ' Description row, tagged 62. Its text limit is 150 characters, wider than
                        ' the 100 allowed for the name and the landing place.
                        dtComprobanteDetraccion.Rows.Add()
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                        If ListaDetraccion_RecursosHidrobiologicos_Descripcion(0).Codigo Is Nothing OrElse ListaDetraccion_RecursosHidrobiologicos_Descripcion(0).Codigo.Length <> 4 Then
                            CadenaError &= "El Codigo ingresado en el RecursosHidrobiologicos_Descripcion de la Detracción no es valido, la cantidad de digitos debe ser de 4. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = ListaDetraccion_RecursosHidrobiologicos_Descripcion(0).Codigo.ToString
                        End If
                        ' Example: a 150-character description passes, while 151 characters adds
                        ' the error and leaves Valor DBNull.
                        If ListaDetraccion_RecursosHidrobiologicos_Descripcion(0).Descripcion Is Nothing OrElse ListaDetraccion_RecursosHidrobiologicos_Descripcion(0).Descripcion.Length < 1 OrElse ListaDetraccion_RecursosHidrobiologicos_Descripcion(0).Descripcion.Length > 150 Then
                            CadenaError &= "La Descripción ingresada en el RecursosHidrobiologicos_Descripcion de la Detracción no es valido, la cantidad de digitos deber ser entre 1 a 150. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = ListaDetraccion_RecursosHidrobiologicos_Descripcion(0).Descripcion.ToString
                        End If

                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 62

                    End If
                End If

                'validar lugar descarga
                If (oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_LugarDescarga IsNot Nothing AndAlso oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_LugarDescarga.Count >= 1) Then
                    If oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_LugarDescarga.Count > 1 Then
                        CadenaError &= "La cantidad de registros en el RecursosHidrobiologicos_LugarDescarga de la Detracción excede la cantidad máxima. "
                    Else
                        Dim ListaDetraccion_RecursosHidrobiologicos_LugarDescarga As New List(Of ENRecursosHidrobiologicos_LugarDescarga)
                        ListaDetraccion_RecursosHidrobiologicos_LugarDescarga = oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_LugarDescarga

                        dtComprobanteDetraccion.Rows.Add()
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                        If ListaDetraccion_RecursosHidrobiologicos_LugarDescarga(0).Codigo Is Nothing OrElse ListaDetraccion_RecursosHidrobiologicos_LugarDescarga(0).Codigo.Length <> 4 Then
                            CadenaError &= "El Codigo ingresado en el RecursosHidrobiologicos_LugarDescarga de la Detracción no es valido, la cantidad de digitos debe ser de 4. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = ListaDetraccion_RecursosHidrobiologicos_LugarDescarga(0).Codigo.ToString
                        End If
                        ' Landing place uses the same 1-to-100 rule as the name.
                        If ListaDetraccion_RecursosHidrobiologicos_LugarDescarga(0).LugarDescarga Is Nothing OrElse ListaDetraccion_RecursosHidrobiologicos_LugarDescarga(0).LugarDescarga.Length < 1 OrElse ListaDetraccion_RecursosHidrobiologicos_LugarDescarga(0).LugarDescarga.Length > 100 Then
                            CadenaError &= "El Lugar Descarga ingresado en el RecursosHidrobiologicos_LugarDescarga de la Detracción no es valido, la cantidad de digitos deber ser entre 1 a 100. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = ListaDetraccion_RecursosHidrobiologicos_LugarDescarga(0).LugarDescarga.ToString
                        End If
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 63

                    End If
                End If

                'validar fecha descarga
                If (oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_FechaDescarga IsNot Nothing AndAlso oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_FechaDescarga.Count >= 1) Then
                    If oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_FechaDescarga.Count > 1 Then
                        CadenaError &= "La cantidad de registros en el RecursosHidrobiologicos_FechaDescarga de la Detracción excede la cantidad máxima. "
                    Else

                        Dim ListaDetraccion_RecursosHidrobiologicos_FechaDescarga As New List(Of ENRecursosHidrobiologicos_FechaDescarga)
                        ListaDetraccion_RecursosHidrobiologicos_FechaDescarga = oDetraccion_RecursosHidrobiologicos(0).RecursosHidrobiologicos_FechaDescarga


                        dtComprobanteDetraccion.Rows.Add()
                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("IdDetraccion") = dtComprobanteDetraccion.Rows.Count.ToString

                        If ListaDetraccion_RecursosHidrobiologicos_FechaDescarga(0).Codigo Is Nothing OrElse ListaDetraccion_RecursosHidrobiologicos_FechaDescarga(0).Codigo.Length <> 4 Then
                            CadenaError &= "El Codigo ingresado en el RecursosHidrobiologicos_FechaDescarga de la Detracción no es valido, la cantidad de digitos debe ser de 4. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Codigo") = ListaDetraccion_RecursosHidrobiologicos_FechaDescarga(0).Codigo.ToString
                        End If
                        ' A date equal to Nothing (its type's default) is treated as missing.
                        ' Otherwise the date is stored in the String column as its ToString text,
                        ' whose format depends on the current culture.
                        If ListaDetraccion_RecursosHidrobiologicos_FechaDescarga(0).FechaDescarga = Nothing Then
                            CadenaError &= "La Fecha Descarga ingresada en el RecursosHidrobiologicos_FechaDescarga de la Detracción no es valido, Ingresar una Fecha valida. "
                        Else
                            dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("Valor") = ListaDetraccion_RecursosHidrobiologicos_FechaDescarga(0).FechaDescarga.ToString
                        End If

                        dtComprobanteDetraccion.Rows(dtComprobanteDetraccion.Rows.Count - 1).Item("TipoDetraccion") = 64

                    End If
                End If

            End If

        End If

        ' Any accumulated message makes the result False. The table is not rolled back, so callers
        ' must test the return value and not rely only on the rows present.
        If CadenaError.Length >= 1 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Turns lodging data into rows of dtComprobanteHospedaje. Each row pairs a fixed Codigo from
    ''' 4000 to 4009 with its Valor, and IdHospedaje numbers the rows densely in insertion order.
    ''' Passport country, residence country, length of stay and the tour-package fields are
    ''' optional. The four dates are required: a missing date appends an error instead of a row.
    ''' oHospedaje must not be null, because its members are read directly.
    ''' </summary>
    Public Function Validar_Hospedaje(ByVal oHospedaje As ENHospedaje, ByRef dtComprobanteHospedaje As DataTable, ByRef CadenaError As String) As Boolean
        CadenaError = ""
        Dim I As Integer = 0

        ' Same precondition as the detraction table: these columns must not already exist. Being
        ' String columns, Codigo 4000 is stored as "4000" and dates as text.
        With dtComprobanteHospedaje
            .Columns.Add("IdHospedaje")
            .Columns.Add("Codigo")
            .Columns.Add("Valor")
        End With

        ' An absent passport country is skipped silently. Example: with no passport but a
        ' residence country, the residence row gets IdHospedaje "1" and Codigo 4001.
        If Not oHospedaje.PaisPasaporte Is Nothing Then
            dtComprobanteHospedaje.Rows.Add()
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.PaisPasaporte
            ' Codigo is set after Valor here, the reverse of the detraction rows; the order has no
            ' effect on the stored row.
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4000
        End If

        If Not oHospedaje.PaisResidencia Is Nothing Then
            dtComprobanteHospedaje.Rows.Add()
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.PaisResidencia
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4001
        End If

        ' A date whose short-date text reads 01/01/0001 (the unset DateTime) adds an error and no
        ' row. Because Or evaluates both sides, IsDate is also called on the DateTime value.
        If oHospedaje.FechaIngresoPais.ToShortDateString = "01/01/0001" Or Not IsDate(oHospedaje.FechaIngresoPais) Then
            CadenaError &= "El valor ingresado en la Fecha de Ingreso del Pais del Hospedaje no es valido, debe ser una fecha (Dia/Mes/Año). "
        Else
            dtComprobanteHospedaje.Rows.Add()
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
            ' Only this date goes through ToString before storage; the other dates are assigned
            ' directly and converted by the String column, so their text may be formatted
            ' differently.
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.FechaIngresoPais.ToString
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4002
        End If

        If oHospedaje.FechaIngresoHospedaje.ToShortDateString = "01/01/0001" Or Not IsDate(oHospedaje.FechaIngresoHospedaje) Then
            CadenaError &= "El valor ingresado en la  Fecha Ingreso  del Hospedaje no es valido, debe ser una fecha (Dia/Mes/Año). "
        Else
            dtComprobanteHospedaje.Rows.Add()
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.FechaIngresoHospedaje
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4003
        End If

        If oHospedaje.FechaSalidaHospedaje.ToShortDateString = "01/01/0001" Or Not IsDate(oHospedaje.FechaSalidaHospedaje) Then
            CadenaError &= "El valor ingresado en la Fecha Salida  del Hospedaje no es valido, debe ser una fecha (Dia/Mes/Año). "
        Else
            dtComprobanteHospedaje.Rows.Add()
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.FechaSalidaHospedaje
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4004
        End If

        ' Length of stay is optional: zero or a negative number adds neither a row nor an error.
        If oHospedaje.DiasPermanencia > 0 Then
            dtComprobanteHospedaje.Rows.Add()
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.DiasPermanencia
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4005
        End If

        If oHospedaje.FechaConsumo.ToShortDateString = "01/01/0001" Or Not IsDate(oHospedaje.FechaConsumo) Then
            CadenaError &= "El valor ingresado en la Fecha de Consumo del Hospedaje no es valido, debe ser una fecha (Dia/Mes/Año). "
        Else
            dtComprobanteHospedaje.Rows.Add()
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.FechaConsumo
            dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4006
        End If


        ' The package block is optional. Inside it, each field is added only when not empty; a VB
        ' comparison with "" also treats Nothing as empty, so null fields are skipped as well.
        If Not oHospedaje.PaqueteTuristico Is Nothing Then
            ' Example: a package with only a document number adds one row with Codigo 4009 and no
            ' error for the missing name or document type.
            If Not oHospedaje.PaqueteTuristico.NombreApellido = "" Then
                dtComprobanteHospedaje.Rows.Add()
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.PaqueteTuristico.NombreApellido
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4007
            End If
            If Not oHospedaje.PaqueteTuristico.TipoDocumento = "" Then
                dtComprobanteHospedaje.Rows.Add()
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.PaqueteTuristico.TipoDocumento
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4008
            End If
            If Not oHospedaje.PaqueteTuristico.NumeroDocumento = "" Then
                dtComprobanteHospedaje.Rows.Add()
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("IdHospedaje") = dtComprobanteHospedaje.Rows.Count.ToString
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Valor") = oHospedaje.PaqueteTuristico.NumeroDocumento
                dtComprobanteHospedaje.Rows(dtComprobanteHospedaje.Rows.Count - 1).Item("Codigo") = 4009
            End If
        End If


        ' Returns False if any required date was missing; rows for the valid fields remain in the
        ' table either way.
        If CadenaError.Length >= 1 Then
            Return False
        End If
        Return True

    End Function
End Class

' Provides stateless Boolean validation helpers for string lengths, comma-separated mail lists,
' numeric and alphanumeric formats and dates. The numeric and alphanumeric checks build a regex
' quantifier from tamanio and rango and test the value after LimpiarCadena trims it, while the
' length checks measure the raw string.
Imports System.Text.RegularExpressions
Public Module Utilitarios
    ''' <summary>
    ''' Verifica si una cadena de texto excede la longitud definida
    ''' </summary>
    ''' <param name="valor">Cadena a verificar</param>
    ''' <param name="tamanio">Tamaño máximo a validar</param>
    Public Function ExcedeTamanio(valor As String, tamanio As Integer) As Boolean

        ' Strictly greater, so a length equal to tamanio does not exceed; a null valor throws.
        If valor.Length > tamanio Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function LongitudMaxima(valor As String, tamanio As Integer) As Boolean
        ' The comparison binds before "= False", so this is the inverse of ExcedeTamanio: "abc"
        ' with 3 gives True, with 2 gives False.
        If valor.Length > tamanio = False Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function LongitudExacta(valor As String, tamanio As Integer, Optional esOpcional As Boolean = False) As Boolean
        ' With esOpcional an empty string passes whatever tamanio is; otherwise the length must
        ' equal tamanio exactly.
        If esOpcional Then
            If valor.Length > 0 Then
                If valor.Length = tamanio Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Else
            If valor.Length = tamanio Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function FormatoCorreo(correo As String) As Boolean
        Dim arrCorreos As String() = correo.Split(","c)
        Dim esValido As Boolean = True
        For Each item In arrCorreos
            ' Blank entries, such as those left by a trailing comma, are skipped, so an empty
            ' input returns True.
            If Not String.IsNullOrEmpty(item) And Not String.IsNullOrWhiteSpace(item) Then
                ' The domain part needs at least one dot, and its last segment allows word
                ' characters but no hyphen.
                Dim patronCorreo As String = "^([\w-]+\.)*?[\w-]+@[\w-]+\.([\w-]+\.)*?[\w]+$"
                If Not Regex.IsMatch(item, patronCorreo) Then
                    esValido = False
                    Exit For
                End If
            End If
        Next

        Return esValido
    End Function

    Public Function LimpiarCadena(valor As String) As String

        ' Null, empty and whitespace-only input all map to String.Empty, so callers never receive
        ' Nothing.
        If String.IsNullOrEmpty(valor) Or String.IsNullOrWhiteSpace(valor) Then

            Return String.Empty
        Else
            Return valor.Trim
        End If

    End Function

    Public Function EsNumeroVacio(valor As Long?) As Boolean
        If Not valor.HasValue Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function EsCadenaVacia(valor As String) As Boolean
        If String.IsNullOrEmpty(valor) Or String.IsNullOrWhiteSpace(valor) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function FormatoElectronico(valor As String, caracter As String) As Boolean
        ' Only the first character is checked: a digit passes, anything else must equal caracter;
        ' an empty valor makes Substring throw.
        If Char.IsNumber(CChar(valor.Substring(0, 1))) Then
            Return True
        Else
            If valor.Substring(0, 1) <> caracter Then
                Return False
            End If
            Return True
        End If
    End Function

    Public Function FormatoNumerico(valor As String, Optional tamanio As Integer = 0, Optional rango As Boolean = False, Optional soloPositivos As Boolean = False) As Boolean
        Dim flag As Boolean = True, patron As String

        ' tamanio 0 gives "*", which also matches an empty value; tamanio 8 gives ^[0-9]{8}$, or
        ' ^[0-9]{1,8}$ when rango is True.
        If tamanio = 0 Then
            patron = "*"
        Else
            If rango = False Then
                patron = "{" & tamanio & "}"
            Else
                patron = "{1," & tamanio & "}"
            End If
        End If

        patron = String.Format("^[0-9]{0}$", patron)

        If Regex.IsMatch(LimpiarCadena(valor), patron) = False Then
            flag = False
        Else
            ' Runs only after the digit pattern matched, so "000" passes the format but fails here
            ' when soloPositivos is set.
            If soloPositivos AndAlso CLng(valor) <= 0 Then
                flag = False
            End If
        End If

        Return flag
    End Function

    Public Function FormatoAlfanumerico(valor As String, Optional tamanio As Integer = 0, Optional rango As Boolean = False) As Boolean
        Dim flag As Boolean = True, patron As String

        If tamanio = 0 Then
            patron = "*"
        Else
            If rango = False Then
                patron = "{" & tamanio & "}"
            Else
                patron = "{1," & tamanio & "}"
            End If
        End If

        ' Only ASCII letters and digits match, so accented letters or inner spaces fail.
        patron = String.Format("^[a-zA-Z0-9]{0}$", patron)

        If Regex.IsMatch(LimpiarCadena(valor), patron) = False Then
            flag = False
        End If

        Return flag
    End Function

    Public Function EsFecha(valor As String) As Boolean
        ' IsDate parses according to the current culture, so the same text may pass or fail on
        ' differently configured machines.
        Return IsDate(valor)
    End Function


End Module

' Provides two string checks: whether text parses exactly as a date in any given format under
' Peruvian Spanish culture, and whether text is null, empty or only whitespace.
Imports Newtonsoft.Json
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports log4net
Imports System.Data.SqlClient

Partial Public Class ValidationDocument

    Public Function IsValidDate(ByVal s As String, ByVal ParamArray validFormats As String()) As Boolean
        Dim dummyDate As DateTime
        Dim oCultureInfo As New System.Globalization.CultureInfo("es-PE", True)

        ' Returns True only if s matches one of validFormats exactly; the parsed date is
        ' discarded.
        Return DateTime.TryParseExact(s, validFormats, oCultureInfo, Globalization.DateTimeStyles.None, dummyDate)
    End Function

    Public Function FnCadenaEsNulo(ByVal cadena As String) As Boolean
        If String.IsNullOrEmpty(cadena) OrElse String.IsNullOrWhiteSpace(cadena) Then
            Return True
        Else
            If cadena.Trim.Length = 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

End Class

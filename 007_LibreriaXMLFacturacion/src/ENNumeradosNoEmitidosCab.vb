' Header data object with no logic of its own. It holds identifying strings, the generated XML
' bytes with their name, the hash and barcode text, and company fields. Detail rows can be kept
' both as a typed list and as a DataTable.
#Region "Librerías"
Imports System.Collections.Generic
#End Region

Public Class ENNumeradosNoEmitidosCab
    Public Sub New()

    End Sub

    Public Property IdNumeradoNoEmitido() As String
    Public Property Periodo() As String
    Public Property Codigo() As String
    Public Property FechaEmision() As String
    Public Property FechaGeneracion() As String
    Public Property Notas() As String
    ''' <summary>
    ''' Both collection properties are created with New, so they start empty rather than Nothing,
    ''' and nothing here keeps the list and the table in step.
    ''' </summary>
    Public Property NumeradosNoEmitidos() As New List(Of ENNumeradosNoEmitidos)
    Public Property dtNumeradosNoEmitidosDetalle() As New System.Data.DataTable
    Public Property ArchivoXML() As Byte()
    Public Property NombreArchivoXML() As String
    Public Property CodigodeBarras() As String
    Public Property ValorHash() As String
    Public Property Empresa_RUC() As String
    Public Property Empresa_TipoDocumento() As Integer
    Public Property Empresa_RazonSocial() As String
    ''' <summary>
    ''' This property has no initializer, so it stays Nothing until a caller assigns it.
    ''' </summary>
    Public Property PuntoVentaConfiguracion() As ENPuntoVentaConfiguracion

End Class

''' <summary>
''' Company settings of Facturacion.usp_Comprobante_lst_MaestrosActivos_xEmpresa. Each flag tells
''' whether the company sends its own codes for that master, which are then translated through
''' its equivalences.
''' </summary>
Public Class ENMaestrosActivos

    Public Property IdEmpresa As Integer
    Public Property TipoDocumento As Boolean
    Public Property TipoMoneda As Boolean
    Public Property UnidadMedida As Boolean
    Public Property CodPais As Boolean
    Public Property MotivoDescuentoCargo As Boolean
    Public Property TipoTributo As Boolean
    Public Property TipoDocumentoIdentidad As Boolean
    Public Property TipoAfectacionIgv As Boolean
    Public Property TipoSistemaCalculoISC As Boolean
    Public Property TipoMotivoEmisionNotaCredito As Boolean
    Public Property TipoMotivoEmisionNotaDebito As Boolean
    Public Property TiposImporteBoletasVenta As Boolean
    Public Property TiposDocumentoReferencia As Boolean
    Public Property CategoriaTributo As Boolean
    Public Property TipoOperacion As Boolean
    ''' <summary>
    ''' Nothing until LNMaestroActivo.Formatos_Empresa fills it.
    ''' </summary>
    Public Property Formatos As ENFormatos

End Class

Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio

Public Class LNConsultaComprobanteIndividual
    ''' <summary>
    ''' Looks up a single voucher, summary or voidance notice for a point of sale; errors of the
    ''' data layer reach the caller.
    ''' </summary>
    Public Function ListarComprobantesindividual(entidad As ENconsultaparametros, IdPuntoVenta As Integer) As DataTable
        Dim oADConsultacomprobanteIndividual As New ADConsultacomprobanteIndividual
        Return oADConsultacomprobanteIndividual.ListarComprobantesindividual(entidad, IdPuntoVenta)
    End Function

End Class

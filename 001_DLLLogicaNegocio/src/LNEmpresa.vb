' Exposes issuer (empresa) operations by creating a fresh ADEmpresa for each call and returning
' its result, keeping no state between calls. Most methods pass data through unchanged.
' ExistenciaEmpresa and MaestroEquivalenciaEmpresa read the first returned row into ByRef
' arguments and report success as a Boolean.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion

Public Class LNEmpresa

    Public Function Actualizar(oENEmpresa As ENEmpresa) As Integer
        Dim oADEmpresa As New ADEmpresa
        Return oADEmpresa.Actualizar(oENEmpresa)
    End Function

    Public Function Listar(oENEmpresa As ENEmpresa) As DataTable
        Dim oADEmpresa As New ADEmpresa
        Return oADEmpresa.Listar(oENEmpresa)
    End Function

    Public Function ListarxId(IdEmpresa As Integer) As DataTable
        Dim oADEmpresa As New ADEmpresa
        Return oADEmpresa.ListarxId(IdEmpresa)
    End Function

    Public Function Registrar(oENEmpresa As ENEmpresa) As Integer
        Dim oADEmpresa As New ADEmpresa
        Return oADEmpresa.Registrar(oENEmpresa)
    End Function

    Public Function ListarEmpresa(Ruc As String) As DataTable
        Dim oADEmpresa As New ADEmpresa

        Return oADEmpresa.ListarEmpresa(Ruc)
    End Function

    ''' <summary>
    ''' Returns True and fills IdEmpresa and RazonSocial from the first row when any row exists. On
    ''' Nothing or an empty table it returns False and leaves both arguments unchanged.
    ''' </summary>
    Public Function ExistenciaEmpresa(ByVal Ruc As String, ByRef IdEmpresa As Integer, ByRef RazonSocial As String) As Boolean
        Dim oADEmpresa As New ADEmpresa
        Dim dt As DataTable

        dt = oADEmpresa.ExistenciaEmpresa(Ruc)
        If (dt IsNot Nothing) Then
            ' Uses non-short-circuit And, so both counts are evaluated; dt is already known to be
            ' non-Nothing here.
            If (dt.Rows.Count >= 1 And dt.Columns.Count >= 1) Then
                ' The column text is converted implicitly to Integer; a non-numeric value would
                ' throw, and this method has no handler.
                IdEmpresa = dt.Rows(0)("IdEmpresa").ToString()
                RazonSocial = dt.Rows(0)("RazonSocial").ToString()
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Fills the caller's existing oMA from the first row, so oMA must already exist. Unlike
    ''' MaestrosActivados, it sets neither IdEmpresa nor TipoOperacion.
    ''' </summary>
    Public Function MaestroEquivalenciaEmpresa(ByVal IdEmpresa As Integer, ByRef oMA As ENMaestrosActivos) As Boolean
        Dim oADEmpresa As New ADEmpresa
        Dim dt As DataTable

        dt = oADEmpresa.MaestroEquivalenciaEmpresa(IdEmpresa)
        If (dt IsNot Nothing) Then
            If (dt.Rows.Count >= 1 And dt.Columns.Count >= 1) Then
                oMA.TipoDocumento = dt.Rows(0)("TipoDocumento")
                oMA.TipoMoneda = dt.Rows(0)("Moneda")
                oMA.UnidadMedida = dt.Rows(0)("UnidadMedida")
                oMA.CodPais = dt.Rows(0)("Pais")
                oMA.MotivoDescuentoCargo = dt.Rows(0)("MotivoDescuentoCargo")
                oMA.TipoTributo = dt.Rows(0)("TipoTributo")
                oMA.TipoDocumentoIdentidad = dt.Rows(0)("TipoDocumentoIdentidad")
                oMA.TipoAfectacionIgv = dt.Rows(0)("TipoAfectacionIgv")
                oMA.TipoSistemaCalculoISC = dt.Rows(0)("TipoSistemaISC")
                oMA.TipoMotivoEmisionNotaCredito = dt.Rows(0)("MotivoEmisionNotaCredito")
                oMA.TipoMotivoEmisionNotaDebito = dt.Rows(0)("MotivoEmisionNotaDebito")
                oMA.TiposImporteBoletasVenta = dt.Rows(0)("TipoImporteBoletasVenta")
                oMA.TiposDocumentoReferencia = dt.Rows(0)("TipoDocumentoReferencia")
                oMA.CategoriaTributo = dt.Rows(0)("CategoriaTributos")
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Pass-through that returns the data layer's table for the given id unchanged.
    ''' </summary>
    Public Function ValidarCorreo(Idempresa As Integer) As DataTable
        Dim oADEmpresa As New ADEmpresa

        Return oADEmpresa.ValidarCorreo(Idempresa)
    End Function
End Class

''' <summary>
''' Groups entity objects, credential strings and an ENAutenticacion in one container. Four fields
''' are created eagerly, while oENvendedor and oENComprobanteSeguimiento start as Nothing. The
''' reference-type properties also start as Nothing, and IdSeguimiento starts at zero.
''' </summary>
Public Class General
    Public oENComprobante As New ENComprobante
    Public oENEmpresa As New ENEmpresa
    Public oENvendedor As ENVendedor
    Public oENConsolidadoBoletas As New ENConsolidadoBoletas
    Public oENNumeradosNoEmitidosCab As New ENNumeradosNoEmitidosCab
    Public oENComprobanteSeguimiento As ENComprobanteSeguimiento

    Public Property RutaParametro As ENRutaParametro
    Public Property IdSeguimiento As Integer
    Public Property UsuarioCertificado As String
    Public Property ContrasenaCertificado As String
    Public Property ContrasenaRepositorio As String
    Public Property Autenticacion As ENAutenticacion
End Class

''' <summary>
''' Holds a Ruc and Clave string pair, which General exposes through its Autenticacion property.
''' </summary>
Public Class ENAutenticacion
    Public Property Ruc As String
    Public Property Clave As String
End Class

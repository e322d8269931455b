''' <summary>
''' Holds fifteen String settings with no logic: nine ParamConfRuta members, two ParamConfCasilla
''' members, two ParamConfClave members, plus ParamConfCertificado and ParamConfArchivoXSD; all are
''' plain strings with no checks on format, presence or existence.
''' </summary>
Public Class ENRutaParametro
    Public Property ParamConfRutaLog As String
    Public Property ParamConfCertificado As String
    Public Property ParamConfArchivoXSD As String
    Public Property ParamConfRutaError As String
    Public Property ParamConfRutaProcesaOk As String
    Public Property ParamConfRutaMailbox As String
    Public Property ParamConfCasillaOrigen As String
    Public Property ParamConfCasillaDestino As String
    Public Property ParamConfRutaSAT As String
    Public Property ParamConfRutaBandejaSalida As String
    Public Property ParamConfRutaRptaProcesado As String
    Public Property ParamConfRutaAdjuntos As String
    Public Property ParamConfRutaRepositorio As String
    Public Property ParamConfClaveRepositorio As String
    Public Property ParamConfClaveCertificado As String
End Class

Imports Config = System.Configuration.ConfigurationManager


''' <summary>
''' Proyecto:       Generador 
''' Descripción:    Módulo con código necesario en varios elementos del negocio
''' Versión:        2.3.3.3
''' Fecha:          24-Junio-2016
''' </summary>
Public Module ModGeneral

#Region "Constantes"
    ''' <summary>
    ''' Numbers are set explicitly, so reordering members keeps each value the same.
    ''' </summary>
    Public Enum TipoDocumento
        Factura = 0
        Boleta = 1
        NotaCredito = 2
        NotaDebito = 3
        ConsolidadoBoletas = 4
        NumeradoNoEmitido = 5
        'Otros nombres de los mismos documentos (mismo valor, mismo generador)
        Invoice = Factura
        ResumenBoletas = ConsolidadoBoletas
        ResumenDiario = ConsolidadoBoletas
        ComunicacionBaja = NumeradoNoEmitido
        ComunicadoBaja = NumeradoNoEmitido
    End Enum
#End Region

#Region "Funciones"

    ''' <summary>
    ''' As a module member this is one list for the whole process, created once, so errors added by
    ''' every caller collect in the same list.
    ''' </summary>
    Public Property lstErrores As New List(Of ENError)
    ''' <summary>
    ''' Also a single shared instance, so any caller that changes it changes it for all others.
    ''' </summary>
    Public Property oENError As New ENError
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' None of these settings has a default value; each stays Nothing until assigned.
    ''' </summary>
    Public Property ParamConfRutaLog As String
    Public Property ParamConfCertificado As String      'Archivo PFX para firma
    Public Property ParamConfArchivoXSD As String       'Archivo XSD de la KDR
    Public Property ParamConfRutaError As String        'Disco C:\Carpeta\ o bien estación D:\Carpeta\
    Public Property ParamConfRutaProcesaOk As String    'Disco C:\Carpeta\ o bien estación D:\Carpeta\
    Public Property ParamConfRutaMailbox As String      'Disco C:\Carpeta\ o bien estación D:\Carpeta\
    Public Property ParamConfCasillaOrigen As String    'Ejm. "notificador@mail.com"
    Public Property ParamConfCasillaDestino As String   'Ejm. "notificador@mail.com"
    Public Property ParamConfRutaSAT As String          'Disco C:\Carpeta\ o bien estación D:\Carpeta\
    Public Property ParamConfRutaBandejaSalida As String  'Disco C:\Carpeta\ o bien estación D:\Carpeta\
    Public Property ParamConfRutaRptaProcesado As String  'Disco C:\Carpeta\ o bien estación D:\Carpeta\
    Public Property ParamConfRutaAdjuntos As String     'Disco C:\Carpeta\ o bien estación D:\Carpeta\
    Public Property ParamConfRutaRepositorio As String  'Ejm. C:\Carpeta\archivo.pfx
    Public Property ParamConfClaveRepositorio As String
    Public Property ParamConfClaveCertificado As String
    Public Property Log As LogEVDARIA
    Public Property RutaCarpetaLog As String
    Public Property CadenaStrConexion As String
#End Region

End Module

Imports System.Data

''' <summary>
''' Holds DataTables by reference; each one is Nothing until assigned, and no table is copied here.
''' </summary>
Public Class ENComprobante_dt

    Private _dtDatoContacto As DataTable
    Private _dtTipoCambio As DataTable

    Private _dtCabeceraComprobanteCabecera As DataTable
    ''' <summary>
    ''' DataTable del Dato de contacto del cliente
    ''' </summary>
    Public Property dtDatoContacto() As DataTable
        Get
            Return _dtDatoContacto
        End Get
        Set(ByVal Value As DataTable)
            ' The same DataTable instance is shared with the caller, so changes made on either
            ' side are seen by both.
            _dtDatoContacto = Value
        End Set
    End Property
    ''' <summary>
    ''' DataTable del Tipo de Cambio
    ''' </summary>
    Public Property dtTipoCambio() As DataTable
        Get
            Return _dtTipoCambio
        End Get
        Set(ByVal Value As DataTable)
            _dtTipoCambio = Value
        End Set
    End Property
    ''' <summary>
    ''' DataTable de la cabecera del comprobante.
    ''' </summary>
    Public Property dtCabeceraComprobanteCabecera() As DataTable
        Get
            Return _dtCabeceraComprobanteCabecera
        End Get
        Set(ByVal Value As DataTable)
            _dtCabeceraComprobanteCabecera = Value
        End Set
    End Property


End Class

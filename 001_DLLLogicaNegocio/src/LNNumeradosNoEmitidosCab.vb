' Validates a point-of-sale configuration against the database and registers cancellation-control
' records, passing all database work to one shared data-access instance. ValidarPuntoVenta reports
' errors as "code|message" strings and returns the point-of-sale id by reference.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports Libreria.XML.Facturacion
Imports DLL_AccesoDatos.ENxmlFact
Public Class LNNumeradosNoEmitidosCab

    Dim oADNumeradosNoEmitidosCab As New ADNumeradosNoEmitidosCab

    Private Function ValidarPuntoVentaBD(parametrosPuntoVenta As ENPuntoVentaConfiguracion, rucEmisor As String) As String
        Return oADNumeradosNoEmitidosCab.ValidarPuntoVenta(parametrosPuntoVenta, rucEmisor)
    End Function

    ''' <summary>
    ''' Runs its checks in order: RUC, point-of-sale code, MAC, then integration type, where only
    ''' "POS" after trimming is accepted. The first failure returns False with code 0 or a negative
    ''' code.
    ''' </summary>
    Public Function ValidarPuntoVenta(parametrosPuntoVenta As ENPuntoVentaConfiguracion, ByVal ruc As String, ByRef menError As String, ByRef IdPuntoVenta As Integer) As Boolean
        menError = ""
        IdPuntoVenta = 0
        If ruc.Trim() = "" Then
            menError = "0|No se ha ingresado el Ruc de la empresa emisora"
            Return False
        End If
        Dim objValidacionPuntoVenta As New LNNumeradosNoEmitidosCab
        If parametrosPuntoVenta.CodigoPuntoVenta Is Nothing OrElse parametrosPuntoVenta.CodigoPuntoVenta.Trim() = "" Then
            menError = "-4|No se ha ingresado el CodigoPuntoVenta"
            Return False
        ElseIf parametrosPuntoVenta.Mac Is Nothing OrElse parametrosPuntoVenta.Mac.Trim() = "" Then
            menError = "-5|No se ha ingresado la Mac"
            Return False
        ElseIf parametrosPuntoVenta.TipoIntegracion Is Nothing OrElse parametrosPuntoVenta.TipoIntegracion.Trim() = "" Then
            menError = "-6|No se ha ingresado el TipoIntegracion"
            Return False
        ElseIf parametrosPuntoVenta.TipoIntegracion.Trim() <> "POS" Then
            menError = String.Format("-7|El TipoIntegracion {0} no esta registrado", parametrosPuntoVenta.TipoIntegracion.Trim())
            Return False
        End If
        ' The database answer is read as "message,id". For example, ",15" gives IdPuntoVenta 15
        ' and True, while "No existe,0" gives False with that message. Any other number of
        ' comma-separated parts skips this block and returns True with IdPuntoVenta 0.
        Dim ArrayPuntoVenta As String = ValidarPuntoVentaBD(parametrosPuntoVenta, ruc)
        Dim result As String() = ArrayPuntoVenta.Split(New Char() {","c})
        If result.GetUpperBound(0) = 1 Then
            menError = result(0)
            IdPuntoVenta = CInt(result(1))
            If menError.Trim().ToString() <> "" Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Wraps the given text as the description of a single error in a new one-item list.
    ''' </summary>
    Public Function ValidarRegistroComunicadoBaja(cadena As String) As List(Of ENErrorComunicacion)
        Dim errores As New ENErrorComunicacion
        Dim listErrores As New List(Of ENErrorComunicacion)
        With errores
            .DescripcionError = cadena
        End With
        listErrores.Add(errores)
        Return listErrores
    End Function
    Public Function RegistrarControlAnulacion(nne As ENNumeradosNoEmitidosCab, tipoIntegracion As String, idCliente As Integer) As DataSet
        Return oADNumeradosNoEmitidosCab.RegistrarControlAnulacion(nne, tipoIntegracion, idCliente)
    End Function

End Class

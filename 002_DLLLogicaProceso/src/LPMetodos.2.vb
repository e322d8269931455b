' Calls a remote XML validator for an electronic document and turns its answer into a list of
' communication errors, and adds tax rows to a DataTable. ValidadorXMLCasoNegocio sends the
' document's raw XML bytes, with the business case and affectation codes taken from oGeneral, to
' the service at oENxmlFACT.WSValidadorXML. It maps either a failed call or each returned
' observation to an ENErrorComunicacion stamped with the document's series, number and type.
' AgregarImpuestoComprobante appends one tax row per call to a table the caller supplies.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports System.Web.Services.Protocols
Imports log4net
Imports System.Security.Cryptography.X509Certificates
Partial Public Class LPMetodos

#Region "Auxiliares de Registrar: validador XML de caso de negocio e impuestos"


    ''' <summary>
    ''' Returns an empty list when the service answers without observations, so a non-empty list
    ''' means a call failure or validation findings. Each entry's DescripcionError has the form
    ''' "code|text": an observation with Codigo A and Cadena B becomes "A|B".
    ''' </summary>
    Private Function ValidadorXMLCasoNegocio(ByVal oGeneral As Libreria.XML.Facturacion.General, ByVal datosComprobante As String, ByVal XmlByte() As Byte) As List(Of DLL_EntidadNegocio.ENErrorComunicacion)

        Dim oListaErrorComunicacionDos As New List(Of DLL_EntidadNegocio.ENErrorComunicacion)
        Dim oEN_ErrorComunicacion As DLL_EntidadNegocio.ENErrorComunicacion
        Dim Validador As New WSValidador.ServiceValidador1
        Validador.Url = oENxmlFACT.WSValidadorXML


        Dim resp As New WSValidador.ENRValidarComprobante
        'informacion para enviar al WS para saber si tiene caso de negocio para validar catalogos
        Dim ModeloValidaXML As New WSValidador.ENIntegraciones
        ' These empty defaults are kept when CasoNegocio or either of its codes is Nothing, so the
        ' request fields are never assigned Nothing.
        Dim CodigoAfectacion As String = ""
        Dim codigoCaso As String = ""

        If oGeneral.oENComprobante.CasoNegocio IsNot Nothing Then
            If oGeneral.oENComprobante.CasoNegocio.CodigoAfectacion IsNot Nothing Then CodigoAfectacion = oGeneral.oENComprobante.CasoNegocio.CodigoAfectacion
            If oGeneral.oENComprobante.CasoNegocio.CodigoCaso IsNot Nothing Then codigoCaso = oGeneral.oENComprobante.CasoNegocio.CodigoCaso
        End If

        With ModeloValidaXML
            .Caso = codigoCaso
            .TipoAfectacion = CodigoAfectacion
        End With

        'enviando xml al servicio
        Dim bResult As Boolean = True

        ' A failed call is not rethrown. bResult becomes False and exactly one error with the
        ' fixed code 9998 is returned, carrying the document data, the service URL and the
        ' exception message. The observation loop below is then skipped.
        Try
            resp = Validador.ValidarComprobante(XmlByte, ModeloValidaXML) ' ENRValidarComprobante
        Catch Error_Validador As Exception
            bResult = False
            log.Error("Validador : " & datosComprobante & " " & oENxmlFACT.WSValidadorXML & " :" & Error_Validador.Message)

            oEN_ErrorComunicacion = New DLL_EntidadNegocio.ENErrorComunicacion

            oEN_ErrorComunicacion.DescripcionError = String.Format("{0}|{1}", 9998, datosComprobante & " " & oENxmlFACT.WSValidadorXML & " :" & Error_Validador.Message)
            If oGeneral.oENComprobante.Serie IsNot Nothing Then oEN_ErrorComunicacion.Serie = oGeneral.oENComprobante.Serie
            If oGeneral.oENComprobante.Numero IsNot Nothing Then oEN_ErrorComunicacion.Numero = oGeneral.oENComprobante.Numero
            If oGeneral.oENComprobante.TipoComprobante IsNot Nothing Then oEN_ErrorComunicacion.TipoComprobante = oGeneral.oENComprobante.TipoComprobante
            oEN_ErrorComunicacion.Fecha = Now

            oListaErrorComunicacionDos.Add(oEN_ErrorComunicacion)
        End Try

        If bResult Then
            'Recibido la respuesta
            Dim Json As String = ""

            ' The JSON is built only for the log line. If serialization throws, the exception
            ' message is logged in its place and processing continues.
            Try
                Json = Newtonsoft.Json.JsonConvert.SerializeObject(resp)
            Catch ex As Exception
                Json = ex.Message.ToString()
            End Try

            log.Info("Validador : " & datosComprobante & " : " & Json)

            If resp.ListaObservacion IsNot Nothing Then
                For intCount_ErrorIndex As Integer = 0 To resp.ListaObservacion.Count - 1
                    ' Nothing entries in ListaObservacion are skipped, so the returned list can be
                    ' shorter than the observation count.
                    If resp.ListaObservacion(intCount_ErrorIndex) IsNot Nothing Then

                        oEN_ErrorComunicacion = New DLL_EntidadNegocio.ENErrorComunicacion

                        oEN_ErrorComunicacion.DescripcionError = String.Format("{0}|{1}", resp.ListaObservacion(intCount_ErrorIndex).Codigo, resp.ListaObservacion(intCount_ErrorIndex).Cadena)
                        If oGeneral.oENComprobante.Serie IsNot Nothing Then oEN_ErrorComunicacion.Serie = oGeneral.oENComprobante.Serie
                        If oGeneral.oENComprobante.Numero IsNot Nothing Then oEN_ErrorComunicacion.Numero = oGeneral.oENComprobante.Numero
                        If oGeneral.oENComprobante.TipoComprobante IsNot Nothing Then oEN_ErrorComunicacion.TipoComprobante = oGeneral.oENComprobante.TipoComprobante
                        oEN_ErrorComunicacion.Fecha = Now

                        oListaErrorComunicacionDos.Add(oEN_ErrorComunicacion)
                    End If
                Next
            End If
        End If

        Return oListaErrorComunicacionDos
    End Function
    ''' <summary>
    ''' The same amount goes into both the ImporteTributo and ImporteExplicito columns. All five
    ''' column names must already exist in dt, or the assignments throw.
    ''' </summary>
    Private Sub AgregarImpuestoComprobante(ByVal valorImpuesto As Double, ByVal codigo As String, ByVal nombre As String,
                                           ByVal codigoUN As String, ByRef dt As DataTable)
        Dim dr As DataRow = dt.NewRow
        dr("ImporteTributo") = valorImpuesto
        dr("ImporteExplicito") = valorImpuesto
        dr("CodigoTributo") = codigo
        dr("NombreTributo") = nombre
        dr("CodigoTributo5153") = codigoUN
        dt.Rows.Add(dr)
        ' AcceptChanges commits every pending change in the table, not only this row. Rows the
        ' caller added or edited earlier also lose their Added or Modified state.
        dt.AcceptChanges()
    End Sub

#End Region

End Class

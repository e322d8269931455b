Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports Libreria.XML.Facturacion.ModUtil
Imports Libreria.XML.Facturacion.ENDocumentoAdicional
Imports ProyPruebaFirma_v1._2
Imports log4net


Partial Public Class GeneraXML

#Region "Metodos Privados"

#Region "METODOS PRIVADOS 2.X"


    Private Sub p_Genera_AdicionalPercepcion(ByRef writer As XmlTextWriter, ByVal comprobante As ENComprobante)
        _strGrupo = "p_Genera_AdicionalPercepcion"

        Try
            With writer
                If comprobante.ComprobanteMontosAdicionalesPercepcion IsNot Nothing Then
                    If comprobante.ComprobanteMontosAdicionalesPercepcion.Count > 0 Then
                        If comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0) IsNot Nothing Then
                            ' Only the first item in the list is used, and any later items are
                            ' ignored. The extension block is written if either the regime code or
                            ' the rate qualifies.
                            If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0).CodigoRegimen) OrElse
                                 comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0).TasaAplicada > 0 Then
                                .WriteStartElement("ext:UBLExtension")
                                .WriteStartElement("ext:ExtensionContent")
                                .WriteStartElement("sac:AdditionalPerception")

                                If p_ValidaNuloVacio_Cadena(comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0).CodigoRegimen) Then
                                    p_WriteElementString(writer, comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0).CodigoRegimen, "sac:RegimeCode", "CodigoRegimen", "C")
                                End If

                                ' A rate of zero or below leaves out sac:AppliedRate, even when
                                ' the block itself is written for the regime code.
                                If comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0).TasaAplicada > 0 Then
                                    p_WriteElementString(writer, CStr(comprobante.ComprobanteMontosAdicionalesPercepcion.Item(0).TasaAplicada), "sac:AppliedRate", "TasaAplicada", "C")
                                End If

                                ' These three closes match the three opens above in reverse order,
                                ' so they must stay paired with them.
                                .WriteEndElement() 'AdditionalPerception
                                .WriteEndElement() 'Ext Content
                                .WriteEndElement() 'Ext
                            End If
                        End If
                    End If
                End If

            End With

        Catch ex As Exception
            ' The new message has the form "|Proc;p_Genera_AdicionalPercepcion Motivo;<original
            ' message>", taking the name from _strGrupo.
            Throw New Exception("|Proc;" & _strGrupo & " Motivo;" & ex.Message)
        End Try

    End Sub

#End Region
#End Region

End Class
''' <summary>
''' Clase usada para guardar el Log de Errores (en las clases adecuadamente)
''' </summary>
''' <remarks>
''' El archivo de Log solo se crea si aparece un error en la aplicación
''' </remarks>
Public Class ErrorLog

#Region "Declaracion de Propiedades"
    Public Property TipoMensajeError As Integer
    Public Property ArchivoLog As String
    Public Property Aplicacion As String
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property AccesoDatos As String
    Public Property LogicaNegocio As String
    Public Property Presentacion As String
    Public Property Errores As String
#End Region

#Region "Declaracion de Tipo de Errores"
    Public Enum Mensaje
        MiError = 1
        MiAdvertencia = 2
        MiAviso = 3
        ErrorAccesoDatos = 4
    End Enum
#End Region

#Region "Declaracion de Metodos"
    Public Sub Limpiar_InformacionLog()
        AccesoDatos = ""
        Presentacion = ""
    End Sub

    Public Shared Sub GuardarErrores(ByVal oError As ErrorLog, Optional ByVal TipoError As Mensaje = Mensaje.MiError)

        ' When no log path is set, nothing is written and no file is created.
        Dim rutaLog As String = If(ErrorLogVariables.oErrorLog.ArchivoLog, oError.ArchivoLog)
        If rutaLog Is Nothing Then Exit Sub

        With oError
            Dim pwErr As StreamWriter
            ' The application, user and machine come from the shared ErrorLogVariables
            ' instance, not from oError; so does the path when set there, else oError's path is
            ' used. True appends to the file and creates it if it is missing.
            pwErr = New StreamWriter(rutaLog, True)

            Try
                Dim Texto As String
                Dim Errore As String

                .TipoMensajeError = TipoError

                Errore = .Errores
                ' Carriage returns and line feeds become spaces, so each entry stays on one line.
                Errore = Errore.Replace(Chr(13), " "c)
                Errore = Errore.Replace(Chr(10), " "c)

                ' The type is written as a number, for example "Tipo  :1" for MiError.
                Texto = "Tipo  :" & .TipoMensajeError.ToString & "|Fecha :" & Now.ToString & "|Aplicacion :" & ErrorLogVariables.oErrorLog.Aplicacion & "|Usuario :" & ErrorLogVariables.oErrorLog.Usuario & " |Equipo : " & ErrorLogVariables.oErrorLog.Maquina & "|Capa AccesoDatos :" & .AccesoDatos & " |Capa Presentacion :" & .Presentacion & " |Mensaje :" & Errore & " "
                pwErr.WriteLine(Texto)

                pwErr.Flush()

            Finally
                ' Disposing in Finally closes the file even if building the text fails.
                If pwErr IsNot Nothing Then pwErr.Dispose()
            End Try

        End With

    End Sub


#End Region


End Class
''' <summary>
''' Se crea nueva variables para pasar los diferentes modulos del mantenimiento a la libreria
''' </summary>
''' <remarks>
''' De esta variable se puede acceder desde todos los modulos del mantenimiento a las 
''' propiedades de la clase "oErrorLog"
''' </remarks>
Public Module ErrorLogVariables

    Public oErrorLog As New ErrorLog

End Module

' A SOAP client for a remote validation service that sends an XML document's bytes together with
' four integration strings and receives a pass/fail flag plus a list of coded observations.
' ServiceValidador1 makes the call either synchronously through Invoke or asynchronously through
' InvokeAsync. In the asynchronous case, the completion callback wraps the outcome in
' ValidarComprobanteCompletedEventArgs and raises ValidarComprobanteCompleted. The endpoint comes
' from application settings. The shadowed Url and UseDefaultCredentials properties share a flag so
' that default credentials switched on automatically for a local endpoint are switched off again
' if the URL later moves elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WSValidador
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceValidador1Soap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ServiceValidador1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created lazily on the first asynchronous call and then reused for every later call, so
        ''' only one delegate instance ever exists per proxy.
        ''' </summary>
        Private ValidarComprobanteOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were enabled automatically by the constructor. Any
        ''' explicit assignment through UseDefaultCredentials sets it to true.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowed setter below rather than the base
            ' property directly.
            Me.Url = Global.DLL_LogicaProceso.My.MySettings.Default.DLL_LogicaProceso_WSValidador_ServiceValidador1
            ' For example, a URL with host localhost and port 8080 qualifies, so default
            ' credentials are turned on and the flag stays false. A URL on port 80 or on any other
            ' host leaves the base default and marks the choice as explicit.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current URL is local, credentials were
                ' enabled automatically, and the new URL is not local. Only then are the
                ' automatically enabled default credentials dropped, so a move from a local
                ' endpoint to a remote one does not carry them along unless the caller set them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base URL is replaced only after the check, because the check needs the old
                ' value.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Even assigning False counts as explicit, so later Url changes will no longer
                ' touch the credential setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event ValidarComprobanteCompleted As ValidarComprobanteCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ValidarComprobante", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ValidarComprobante(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal ArchivoXML() As Byte, ByVal Integraciones As ENIntegraciones) As ENRValidarComprobante
            ' The arguments go in the order of the SOAP operation's parameters, and the byte array
            ' travels as a base64 element. The first element of the result array is the
            ' deserialized response body.
            Dim results() As Object = Me.Invoke("ValidarComprobante", New Object() {ArchivoXML, Integraciones})
            Return CType(results(0),ENRValidarComprobante)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ValidarComprobanteAsync(ByVal ArchivoXML() As Byte, ByVal Integraciones As ENIntegraciones)
            ' Passes no user state, so the outcome can only be told apart through the
            ' ValidarComprobanteCompleted event itself.
            Me.ValidarComprobanteAsync(ArchivoXML, Integraciones, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ValidarComprobanteAsync(ByVal ArchivoXML() As Byte, ByVal Integraciones As ENIntegraciones, ByVal userState As Object)
            If (Me.ValidarComprobanteOperationCompleted Is Nothing) Then
                Me.ValidarComprobanteOperationCompleted = AddressOf Me.OnValidarComprobanteOperationCompleted
            End If
            ' The same cached callback is handed to every call. The userState object comes back
            ' unchanged in the event arguments so the caller can match the results to its request.
            Me.InvokeAsync("ValidarComprobante", New Object() {ArchivoXML, Integraciones}, Me.ValidarComprobanteOperationCompleted, userState)
        End Sub
        
        Private Sub OnValidarComprobanteOperationCompleted(ByVal arg As Object)
            ' When nobody has subscribed, the completion is discarded, including any error or
            ' cancellation.
            If (Not (Me.ValidarComprobanteCompletedEvent) Is Nothing) Then
                ' The results, error, cancelled flag and user state are copied into the typed
                ' argument object that handlers receive.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ValidarComprobanteCompleted(Me, New ValidarComprobanteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Delegates to the base protocol, which cancels the pending asynchronous call
            ' registered under the same userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL is never treated as local.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw, which would surface
            ' from the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host comparison ignores case, so LOCALHOST:5000 counts as local, while
            ' localhost:80 does not because the port is below 1024.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class ENIntegraciones
        
        ''' <summary>
        ''' These four strings are sent as child elements of the Integraciones parameter. A value
        ''' left as Nothing is omitted from the request.
        ''' </summary>
        Private tipoComprobanteField As String
        
        Private tipoOperacionField As String
        
        Private tipoAfectacionField As String
        
        Private casoField As String
        
        '''<remarks/>
        Public Property TipoComprobante() As String
            Get
                Return Me.tipoComprobanteField
            End Get
            Set
                Me.tipoComprobanteField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TipoOperacion() As String
            Get
                Return Me.tipoOperacionField
            End Get
            Set
                Me.tipoOperacionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TipoAfectacion() As String
            Get
                Return Me.tipoAfectacionField
            End Get
            Set
                Me.tipoAfectacionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Caso() As String
            Get
                Return Me.casoField
            End Get
            Set
                Me.casoField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class ENObservacion
        
        ''' <summary>
        ''' One observation pairs a code with its accompanying text, as returned inside the
        ''' validation response.
        ''' </summary>
        Private codigoField As String
        
        Private cadenaField As String
        
        '''<remarks/>
        Public Property Codigo() As String
            Get
                Return Me.codigoField
            End Get
            Set
                Me.codigoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Cadena() As String
            Get
                Return Me.cadenaField
            End Get
            Set
                Me.cadenaField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class ENRValidarComprobante
        
        ''' <summary>
        ''' This is the overall outcome of the validation and stays False if the response omits it.
        ''' </summary>
        Private codigoResultadoField As Boolean
        
        ''' <summary>
        ''' The array stays Nothing when the response carries no observation elements, so callers
        ''' should check it before iterating.
        ''' </summary>
        Private listaObservacionField() As ENObservacion
        
        '''<remarks/>
        Public Property CodigoResultado() As Boolean
            Get
                Return Me.codigoResultadoField
            End Get
            Set
                Me.codigoResultadoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ListaObservacion() As ENObservacion()
            Get
                Return Me.listaObservacionField
            End Get
            Set
                Me.listaObservacionField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ValidarComprobanteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw result array of the asynchronous invoke, and its first element is the
        ''' response object.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ENRValidarComprobante
            Get
                ' Throws instead of returning when the call failed or was cancelled: a
                ' TargetInvocationException wrapping the error, or an InvalidOperationException on
                ' cancellation. The cast below therefore runs only after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ENRValidarComprobante)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ValidarComprobanteCompletedEventHandler(ByVal sender As Object, ByVal e As ValidarComprobanteCompletedEventArgs)
End Namespace

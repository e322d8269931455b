Imports System.Net
Imports System.Xml

''' <summary>
''' Calls the running web service (start.sh serves it) the way a client does: a SOAP 1.1 envelope by HTTP POST.
''' </summary>
Public Module Servicio
    Public Const Url As String = "http://127.0.0.1:8080/WSComprobante.asmx"
    Public Const RucEmpresa As String = "20100066603"
    Public Const Clave As String = "clave123"

    ''' <summary>The credentials every request carries.</summary>
    Public Function Autenticacion(Optional ruc As String = RucEmpresa, Optional clave As String = Servicio.Clave) As String
        Return "<Autenticacion><Ruc>" & ruc & "</Ruc><Clave>" & clave & "</Clave></Autenticacion>"
    End Function

    ''' <summary>Posts the web method with its parameters (the XML inside the method element) and returns its Response element.</summary>
    Public Function Llamar(metodo As String, parametros As String) As XmlElement
        Dim sobre As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""" &
            " xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><soap:Body><" & metodo & " xmlns=""http://tempuri.org/"">" &
            parametros & "</" & metodo & "></soap:Body></soap:Envelope>"
        Using cliente As New WebClient()
            cliente.Encoding = Text.Encoding.UTF8
            cliente.Headers("Content-Type") = "text/xml; charset=utf-8"
            cliente.Headers("SOAPAction") = """http://tempuri.org/" & metodo & """"
            Dim documento As New XmlDocument()
            documento.LoadXml(cliente.UploadString(Url, sobre))
            Return CType(documento.GetElementsByTagName(metodo & "Response", "http://tempuri.org/")(0), XmlElement)
        End Using
    End Function

    ''' <summary>Text of the first element of that name under the node ("" when there is none).</summary>
    Public Function Valor(nodo As XmlElement, nombre As String) As String
        Dim hallado As XmlNodeList = nodo.GetElementsByTagName(nombre, "http://tempuri.org/")
        Return If(hallado.Count = 0, "", hallado(0).InnerText)
    End Function
End Module

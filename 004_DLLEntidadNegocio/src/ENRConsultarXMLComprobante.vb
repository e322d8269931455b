''' <summary>
''' Reply for an XML download; ArchivoXML holds the file bytes by reference, and no copy is made.
''' </summary>
Public Class ENRConsultarXMLComprobante
    ''' <summary>Indica si se encontro el XML para su descarga</summary>
    Public Property Resultado As Boolean

    ''' <summary>Indica la información sobre la descarga del XML del comprobante.</summary>
    Public Property Descripcion As String

    ''' <summary>Nombre del archivo XML</summary>
    Public Property NombreXML As String

    ''' <summary>Archivo del XML, transmitido en binario</summary>
    Public Property ArchivoXML As Byte()
End Class

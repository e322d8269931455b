' Holds one party's trade name, address parts, country code, phone and fax as plain strings, with
' no checks or logic; unset properties stay Nothing.
#Region "Imports"

Imports System.Xml
Imports Libreria.XML.LIB_LibreriaFE

#End Region

#Region "INFORMACION DE ENCABEZADO"

Public Class ENAgenteCarga
    Property NombreComercial As String
    Property Ubigeo As String
    Property Calle As String
    Property Urbanizacion As String
    Property Provincia As String
    Property Departamento As String
    Property Distrito As String
    Property CodPais As String
    Property Telefono As String
    Property Fax As String
End Class

#End Region

' Stores contact strings alongside a DataTable, whose type System.Data supplies.
Imports System.Data

Public Class ENVendedor

    Public Property dtvendedor() As DataTable

    Public Property Codigo() As String
    Public Property Nombre() As String
    Public Property Correo() As String
    Public Property Telefono() As String


End Class

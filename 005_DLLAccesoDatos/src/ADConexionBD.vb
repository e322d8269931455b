' Builds a SQL Server connection string from the server, database, user and password in
' ADVariables.oENXML, stores it in ADVariables.ConexionBD, and returns it.
Imports System.Data.SqlClient

Public Class ADConexionBD
    Public Function fstrConexion() As String
        Dim strConexion As String
        strConexion = "Data Source=" & ADVariables.oENXML.Servidor & ";Initial Catalog=" & ADVariables.oENXML.BaseDatos & ";User ID=" & ADVariables.oENXML.Usuario & ";Password=" & ADVariables.oENXML.Contrasenia & ";Connect TimeOut=15;"
        ADVariables.ConexionBD = strConexion
        Return strConexion
    End Function
End Class

' Looks up the client tied to a voucher through ADCliente and copies the first row's IdCliente and
' Contacto into a new ENCliente.
Imports Libreria.XML.Facturacion
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio

Public Class LNCliente
    Public Function Listar(oENComprobante As ENComprobante) As ENCliente
        Dim oADCliente As New ADCliente
        Dim oENCliente As New ENCliente
        Dim dt As DataTable = Nothing
        dt = oADCliente.Listar(oENComprobante)

        If dt IsNot Nothing AndAlso dt.Columns.Count > 0 AndAlso dt.Rows.Count > 0 Then
            oENCliente.IdCliente = dt.Rows(0)("IdCliente").ToString()
            oENCliente.Contacto = dt.Rows(0)("Contacto").ToString()
        Else
            ' A Nothing table, a table with no columns and a table with no rows all give zero in
            ' both fields.
            oENCliente.IdCliente = 0
            oENCliente.Contacto = 0
        End If

        Return oENCliente
    End Function
End Class

' Central stored-procedure helpers for the data layer: each method sets the given command to
' StoredProcedure type with a 120-second timeout, runs it, and returns a count, an output value,
' scalar text, a table, a data set or a reader. Overloads without a connection argument build one
' through fcn_ObtenerConexion, open it, and close it in Finally. Overloads taking oConx and oTr
' bind the command to the caller's connection and transaction, and leave opening, commit, rollback
' and closing to the caller. Every method that takes a command disposes it, and any failure is
' rethrown as a plain System.Exception carrying only the original message.
Imports System.Data
Imports System.Data.SqlClient

Public NotInheritable Class ADMetodosADO
    ''' <summary>
    ''' Builds a new, unopened connection from ADConexionBD.fstrConexion; whoever receives it must
    ''' open it and dispose of it.
    ''' </summary>
    Public Shared Function fcn_ObtenerConexion() As SqlConnection
        Dim ConexiónBD As New ADConexionBD()
        Dim cnx As New SqlConnection(ConexiónBD.fstrConexion)
        Return cnx
    End Function

    ''' <summary>
    ''' Builds the connection exactly like fcn_ObtenerConexion, but as an instance member it needs
    ''' an ADMetodosADO object to be called.
    ''' </summary>
    Public Function fcn_ObtenerConexionTransaccion() As SqlConnection
        Dim ConexiónBD As New ADConexionBD()
        Dim cnx As New SqlConnection(ConexiónBD.fstrConexion)
        Return cnx
    End Function

#Region "Ejecutar Querys - Tipo de Resultado : Integer "

    ''' <summary>
    ''' Returns the value of SqlCommand.ExecuteNonQuery, which is -1 when the procedure suppresses
    ''' row counts.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal spName As String, ByVal cmd As SqlCommand) As Integer
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        ' A missing command is replaced by an empty one, so this works only for procedures that
        ' take no parameters.
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120
        Try
            cnx.Open()
            Return cmd.ExecuteNonQuery()
        Catch ex As System.Exception
            ' Only the message text survives; the original exception type and stack trace are not
            ' passed on.
            Throw New System.Exception(ex.Message)
        Finally
            ' Close and Dispose run only when the connection is open, so the branch is skipped
            ' when Open itself threw.
            If cnx.State = ConnectionState.Open Then
                cnx.Close()
                cnx.Dispose()
                cnx = Nothing
            End If
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' oConx must already be open and oTr must belong to it; the command joins that transaction,
    ''' and the connection is neither opened nor closed here.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal oConx As SqlConnection, ByVal spName As String, ByVal cmd As SqlCommand, ByVal oTr As SqlTransaction) As Integer
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = oConx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Transaction = oTr
        cmd.CommandTimeout = 120
        Try
            Return cmd.ExecuteNonQuery()
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally

            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    Public Shared Function ExecuteNonQuery_ReturnID(ByVal spName As String, ByVal cmd As SqlCommand, ByRef code As String) As Integer
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120
        Try
            cnx.Open()
            cmd.ExecuteNonQuery
            ' Output values are read before Finally disposes the command.
            code = CType(cmd.Parameters("@Codigo").Value, String)
            Dim Id As Integer = CType(cmd.Parameters("@Id").Value, Integer)
            Return Id
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            If cnx.State = ConnectionState.Open Then
                cnx.Close()
                cnx.Dispose()
                cnx = Nothing
            End If
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same outputs as the overload above, but run on the caller's open connection inside oTr.
    ''' </summary>
    Public Shared Function ExecuteNonQuery_ReturnID(ByVal oConx As SqlConnection, ByVal spName As String, ByVal cmd As SqlCommand, ByRef code As String, ByVal oTr As SqlTransaction) As Integer
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = oConx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Transaction = oTr
        cmd.CommandTimeout = 120
        Try
            cmd.ExecuteNonQuery
            code = CType(cmd.Parameters("@Codigo").Value, String)
            Dim Id As Integer = CType(cmd.Parameters("@Id").Value, Integer)
            Return Id
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    Public Shared Function ExecuteNonQuery_ReturnID(ByVal spName As String, ByVal cmd As SqlCommand) As Integer
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120
        Try
            cnx.Open()
            cmd.ExecuteNonQuery
            Dim Id As Integer = CType(cmd.Parameters("@Id").Value, Integer)
            Return Id
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            If cnx.State = ConnectionState.Open Then
                cnx.Close()
                cnx.Dispose()
                cnx = Nothing
            End If
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    Public Shared Function ExecuteNonQuery_ReturnID(ByVal oConx As SqlConnection, ByVal spName As String, ByVal cmd As SqlCommand, ByVal oTr As SqlTransaction) As Integer
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = oConx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Transaction = oTr
        cmd.CommandTimeout = 120
        Try
            cmd.ExecuteNonQuery
            Dim Id As Integer = CType(cmd.Parameters("@ID").Value, Integer)
            Return Id
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    Public Shared Function ExecuteNonQuery_ReturnValue(ByVal spName As String, ByVal cmd As SqlCommand, ByVal strParametro As String) As Integer
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120
        Try
            cnx.Open()
            cmd.ExecuteNonQuery
            Dim Valor As Integer = CType(cmd.Parameters(strParametro).Value, Integer)
            Return Valor
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            If cnx.State = ConnectionState.Open Then
                cnx.Close()
                cnx.Dispose()
                cnx = Nothing
            End If
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transaction variant: oConx must be open and oTr must belong to it, and strParametro names
    ''' the output parameter to return.
    ''' </summary>
    Public Shared Function ExecuteNonQuery_ReturnValue(ByVal oConx As SqlConnection, ByVal spName As String, ByVal cmd As SqlCommand, ByVal strParametro As String, ByVal oTr As SqlTransaction) As Integer
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = oConx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Transaction = oTr
        cmd.CommandTimeout = 120
        Try
            cmd.ExecuteNonQuery
            Dim Valor As Integer = CType(cmd.Parameters(strParametro).Value, Integer)
            Return Valor
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the first column of the first row as text. A NULL value and an empty result both
    ''' give "", and other values go through VB's CType conversion, so an integer 5 comes back as
    ''' "5".
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal spName As String, ByVal cmd As SqlCommand) As String
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120
        Try
            cnx.Open()
            Dim Obj As Object = cmd.ExecuteScalar()
            Dim texto As String = ""

            If Obj Is DBNull.Value Then
                texto = ""
            ElseIf Obj Is Nothing Then
                texto = ""
            Else
                texto = CType(Obj, String)
            End If

            Return texto
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            If cnx.State = ConnectionState.Open Then
                cnx.Close()
                cnx.Dispose()
                cnx = Nothing
            End If
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The caller's connection and transaction are used as given. SqlDataAdapter.Fill opens a
    ''' closed connection itself and closes it afterwards, but with a transaction the connection
    ''' must already be open.
    ''' </summary>
    Public Shared Function FillDataTable_cn(ByVal oConx As SqlConnection, ByVal spName As String, ByVal cmd As SqlCommand, ByVal oTr As SqlTransaction) As DataTable
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = oConx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Transaction = oTr
        cmd.CommandTimeout = 120
        Dim da As New SqlDataAdapter(cmd)
        Dim dt As New DataTable
        Try
            da.Fill(dt)
            Return dt
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            cmd.Dispose()
            cmd = Nothing
            da.Dispose()
            da = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opening explicitly before Fill means the adapter leaves the connection open, so Finally is
    ''' what closes it. Only the first result set becomes rows of the returned table.
    ''' </summary>
    Public Shared Function FillDataTable(ByVal spName As String, ByVal cmd As SqlCommand) As DataTable
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120
        Dim da As New SqlDataAdapter(cmd)
        Dim dt As New DataTable
        Try
            cnx.Open()
            da.Fill(dt)
            Return dt
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            If cnx.State = ConnectionState.Open Then
                cnx.Close()
                cnx.Dispose()
                cnx = Nothing
            End If
            cmd.Dispose()
            cmd = Nothing
            da.Dispose()
            da = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fill adds one DataTable per result set to the DataSet, named Table, Table1 and so on.
    ''' </summary>
    Public Shared Function FillDataSet(ByVal spName As String, ByVal cmd As SqlCommand) As DataSet
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120
        Dim da As New SqlDataAdapter(cmd)
        Dim ds As New DataSet
        Try
            cnx.Open()
            da.Fill(ds)
            Return ds
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        Finally
            If cnx.State = ConnectionState.Open Then
                cnx.Close()
                cnx.Dispose()
                cnx = Nothing
            End If
            cmd.Dispose()
            cmd = Nothing
            da.Dispose()
            da = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The connection stays open after return. CommandBehavior.CloseConnection closes it when the
    ''' caller closes the returned reader, so the caller must close or dispose that reader.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal spName As String, ByVal cmd As SqlCommand) As SqlDataReader
        Dim cnx As SqlConnection = fcn_ObtenerConexion()
        If (cmd Is Nothing) Then cmd = New SqlCommand()
        cmd.Connection = cnx
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 120

        Dim dr As SqlDataReader
        Try
            cnx.Open()
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As System.Exception
            ' On failure no reader exists to close the connection, so it is disposed here before
            ' the exception is rethrown.
            cnx.Dispose()
            Throw New System.Exception(ex.Message)
        Finally
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return dr
    End Function

End Class

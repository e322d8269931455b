' Reads the Configuracion XML file in the application base folder, passes each value through
' ModUtil.fstr_Desencriptar, and builds a SQL Server connection string with a 15-second connect
' timeout. CargarConfiguracion uses that string to query configuration rows, pick the RutaLog
' value, and set the shared ModGeneral.CadenaStrConexion and ModGeneral.RutaCarpetaLog.
' UtilizaFirmaNativa rebuilds the same connection string and asks the database for a certificate
' name for a RUC. ExisteCertificado then checks that name against the LocalMachine personal store.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Xml.XPath

Public Class ConfigLog
    ''' <summary>
    ''' Returns an empty string when the argument is Nothing. Otherwise the four fields are placed
    ''' into the connection string as they are.
    ''' </summary>
    Public Shared Function ObtenerConnectionString(ByVal configuracionXml As EntidadLog) As String

        If configuracionXml Is Nothing Then Return String.Empty

        Dim cadenaConn As String = String.Empty

        cadenaConn = String.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3};Connect TimeOut=15;",
                                   configuracionXml.Servidor, configuracionXml.BaseDatos, configuracionXml.Usuario, configuracionXml.Contrasenia)

        Return cadenaConn
    End Function

    ''' <summary>
    ''' Any exception is swallowed, and the EntidadLog is returned with whatever fields were filled
    ''' before the failure.
    ''' </summary>
    Public Shared Function CargarConfiguracion(Optional ByVal esServicio As Boolean = False) As EntidadLog
        Dim configXML As New EntidadLog
        Try
            Dim connection As String


            Dim rutaBase As String = AppDomain.CurrentDomain.BaseDirectory
            Dim rutaArchivo As String = rutaBase & "ConfiguracionBD.xml"
            Dim Doc As XPathDocument = New XPathDocument(rutaArchivo)
            Dim Nav As XPathNavigator = Doc.CreateNavigator
            ' The root navigator's child Configuracion can only be the document element, so the
            ' loop runs once, or not at all if the root has another name; in that case the fields
            ' stay unset.
            Dim Iterador As XPathNodeIterator = Nav.Select("Configuracion")

            For Each NodoActual As XPathNavigator In Iterador
                ' A missing child node becomes an empty string through ValorNodo before it reaches
                ' fstr_Desencriptar.
                configXML.Servidor = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("Servidor"), String.Empty))
                configXML.BaseDatos = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("BaseDatos"), String.Empty))
                configXML.Usuario = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("Usuario"), String.Empty))
                configXML.Contrasenia = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("Contrasenia"), String.Empty))
            Next

            'Connection
            connection = String.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3};Connect TimeOut=15;", configXML.Servidor, configXML.BaseDatos, configXML.Usuario, configXML.Contrasenia)

            ' ListarConfiguracion returns Nothing on any database error, which leaves ruta as
            ' Nothing.
            Dim tabla As DataTable = ListarConfiguracion(connection)

            Dim ruta As Object = Nothing
            If tabla IsNot Nothing Then
                ' The rows are late-bound, and the query takes the Valor of the first row whose
                ' CodigoConfiguracion is RutaLog. If no row matches, the result is Nothing. A
                ' DBNull Valor makes CStr throw, and the Catch then skips the remaining
                ' assignments.
                ruta = (From c In tabla.Rows
                        Where c("CodigoConfiguracion") = "RutaLog"
                        Select c("Valor")).FirstOrDefault
            End If

            configXML.RutaLog = CStr(ruta)
            ModGeneral.CadenaStrConexion = connection

            ' An already set RutaCarpetaLog is kept here, but it is replaced below whenever
            ' RutaLog came back empty.
            If IsNothing(ModGeneral.RutaCarpetaLog) Then ModGeneral.RutaCarpetaLog = configXML.RutaLog ''Ruta log servicio
            If String.IsNullOrEmpty(configXML.RutaLog) Then
                Dim rootRuta As String = Directory.GetCurrentDirectory
                ' The fallback is built from the root of the current directory. For example, a
                ' current directory of D:\app\bin gives D:\ followed by the fixed subfolders
                ' ending in LOGS.
                rootRuta = IO.Path.Combine(Directory.GetDirectoryRoot(rootRuta), "EVDARIA", "Facturacion Electronica", "LOGS")  'Ruta log aplicacion
                configXML.RutaLog = rootRuta
                ModGeneral.RutaCarpetaLog = configXML.RutaLog
            End If

        Catch ex As Exception
        End Try

        Return configXML
    End Function

    Public Shared Function ListarConfiguracion(ByVal cadenaConexion As String) As DataTable
        Dim conexion As New SqlConnection(cadenaConexion)
        Dim comando As New SqlCommand("Seguridad.usp_Configuracion_lst", conexion)
        Try
            comando.CommandType = CommandType.StoredProcedure
            With comando.Parameters
                .Add(New SqlParameter("@Servicio", SqlDbType.VarChar, 50)).Value = "all"
                .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = 0
            End With
            Dim tabla As New DataTable
            Dim adaptador As New SqlDataAdapter(comando)
            adaptador.Fill(tabla)
            Return tabla
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the database gives a non-empty certificate name for the RUC and that
    ''' certificate exists with a private key. The name is also passed back through
    ''' nombreCertificado. Errors while reading the XML file are outside the Try and reach the
    ''' caller.
    ''' </summary>
    Public Shared Function UtilizaFirmaNativa(ByVal ruc As String,
                                      Optional ByRef nombreCertificado As String = "") As Boolean

        Dim servidor, baseDatos, usuario, contrasenia As String
        Dim rutaBase As String = AppDomain.CurrentDomain.BaseDirectory
        Dim rutaArchivo As String = rutaBase & "ConfiguracionBD.xml"
        Dim Doc As XPathDocument = New XPathDocument(rutaArchivo)
        Dim Nav As XPathNavigator = Doc.CreateNavigator
        Dim Iterador As XPathNodeIterator = Nav.Select("Configuracion")
        For Each NodoActual As XPathNavigator In Iterador
            servidor = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("Servidor"), String.Empty))
            baseDatos = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("BaseDatos"), String.Empty))
            usuario = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("Usuario"), String.Empty))
            contrasenia = ModUtil.fstr_Desencriptar(ValorNodo(NodoActual.SelectSingleNode("Contrasenia"), String.Empty))
        Next

        Dim connection As String
        connection = String.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3};Connect TimeOut=15;", servidor, baseDatos, usuario, contrasenia)

        Dim conn As New SqlConnection(connection)

        Dim cmd As New SqlCommand("Maestro.ObtenerNombreCertificado", conn)

        Try

            cmd.CommandType = CommandType.StoredProcedure

            With cmd.Parameters
                .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 20)).Value = ruc
            End With

            Dim usaFirmaNativa = False

            conn.Open()

            ' A result of Nothing makes ToString throw, so the Catch returns False. A DBNull
            ' result gives an empty string and takes the Else branch.
            nombreCertificado = cmd.ExecuteScalar.ToString

            If nombreCertificado <> "" Then

                UtilizaFirmaNativa = ExisteCertificado(nombreCertificado)

            Else

                conn.Close()

                UtilizaFirmaNativa = usaFirmaNativa

            End If

        Catch
            Return False
        Finally
            ' The connection is closed here on every path, including after the Return in the
            ' Catch.
            If conn.State = ConnectionState.Open Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns defaultValue when the node is Nothing or its Value is Nothing.
    ''' </summary>
    Private Shared Function ValorNodo(ByVal node As XPathItem, ByVal defaultValue As String) As String
        If node IsNot Nothing Then Return CType(IIf(node.Value Is Nothing, defaultValue, node.Value), String)
        Return defaultValue
    End Function

    Private Shared Function ExisteCertificado(ByVal nombreCertificado As String) As Boolean
        Dim flag As Boolean = False

        ' Only the LocalMachine personal store is searched, and it is opened read-only.
        Dim store As System.Security.Cryptography.X509Certificates.X509Store = New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
        store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

        For Each certificado As System.Security.Cryptography.X509Certificates.X509Certificate2 In store.Certificates
            ' The FriendlyName comparison is exact and case-sensitive, and the loop stops at the
            ' first match.
            If certificado.FriendlyName.Equals(nombreCertificado) Then
                flag = True
                Exit For
            End If
        Next

        store.Close()

        ''Verificar si posee clave privada
        If flag Then
            Try
                ' The certificate is fetched again through FirmaXML.DevuelveCertificado. A missing
                ' private key or any exception makes the result False.
                Dim cert = FirmaXML.DevuelveCertificado(nombreCertificado)
                If cert.PrivateKey Is Nothing Then flag = False
            Catch ex As Exception
                flag = False
            End Try
        End If

        Return flag
    End Function
End Class

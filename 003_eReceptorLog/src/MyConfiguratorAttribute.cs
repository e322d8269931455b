/*
 * Builds the log4net setup for the assembly: a date-rolling file appender on the root logger at
 * Info level. Configure asks RutaLogBD for the base folder. RutaLogBD reads encrypted connection
 * details from an XML file beside the program, decrypts each one with fstr_Desencriptar, runs a
 * stored procedure and uses VerificarDatos to pick the RutaLog row. fstr_Desencriptar gets its key
 * and IV from TruncateHash. If any step fails, the fixed default folder is used instead.
 */
using System;
using System.Linq;
using System.Text;
using log4net;
using log4net.Layout;
using log4net.Appender;
using System.Xml.XPath;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.IO;

namespace eReceptor_Log
{
    /// <summary>
    /// Restricted to assemblies, so log4net calls Configure while configuring the repository of the
    /// assembly that carries it.
    /// </summary>
    [AttributeUsage(AttributeTargets.Assembly)] 
    public class MyConfiguratorAttribute : log4net.Config.ConfiguratorAttribute
    {
        /// <summary>
        /// Goes into every log file name through the date pattern.
        /// </summary>
        string NombreLog;
        /// <summary>
        /// Picks between the two folder layouts in Configure.
        /// </summary>
        bool EsServicio;
        public MyConfiguratorAttribute(string nombreLog,bool esServicio)
            : base(0)
        {
            NombreLog = nombreLog;
            EsServicio = esServicio;
        }


        /// <summary>
        /// Metodo que configura el log
        /// </summary>
        public override void Configure(System.Reflection.Assembly sourceAssembly, log4net.Repository.ILoggerRepository targetRepository)
        {
            // This cast assumes a Hierarchy repository and throws InvalidCastException for any
            // other kind.
            var rep = (log4net.Repository.Hierarchy.Hierarchy)targetRepository;
            var patternLayout = new PatternLayout();
            patternLayout.ConversionPattern = "%date{dd-MM-yyyy HH:mm:ss,fff} %-5level %thread %logger %method %message %exception %newline";
            // The layout must be activated before an appender uses it.
            patternLayout.ActivateOptions();

            var roller = new RollingFileAppender();
            roller.AppendToFile = true;
            // This base path, from the database or the fallback, is the prefix that the date
            // pattern below is appended to.
            roller.File = RutaLogBD();
            roller.Layout = patternLayout;
            roller.RollingStyle = RollingFileAppender.RollingMode.Date;
            if (EsServicio)
            {
                // Quoted parts are literal text and unquoted parts are date fields, so the file
                // lands at the base path plus /yy/MM/EVDARIA_LOG_<NombreLog>_yyyyMMdd.log, with a
                // new file each day.
                roller.DatePattern = "'/'" + "yy" + "'/'" + "MM" + "'/" + "EVDARIA_LOG_" + NombreLog + "_'" + "yyyyMMdd" + "'.log'";
            }
            else
            {
                // Same as the service pattern but with an extra day folder, giving the base path
                // plus /yy/MM/dd/EVDARIA_LOG_<NombreLog>_yyyyMMdd.log.
                roller.DatePattern = "'/'" + "yy" + "'/'" + "MM" + "'/'" + "dd" + "'/" + "EVDARIA_LOG_" + NombreLog + "_'" + "yyyyMMdd" + "'.log'";
            }
            // With false, the active file name includes the date pattern rather than being a fixed
            // name that gets renamed when it rolls.
            roller.StaticLogFileName = false;
            // The file is opened and closed around each write, so other processes can open it
            // between writes.
            roller.LockingModel = new FileAppender.MinimalLock();
            roller.ActivateOptions();

            rep.Root.AddAppender(roller);
            // Info and above are kept, so Debug messages are dropped.
            rep.Root.Level = log4net.Core.Level.Info;
            rep.Configured = true;
        }

        /// <summary>
        /// Metodo que encuentra la ruta del log
        /// </summary>
        public string RutaLogBD()
        {
            // BaseDirectory is the folder the program runs from, so the XML must sit beside the
            // executable.
            String ArchivoConfiguracion = AppDomain.CurrentDomain.BaseDirectory + "ConfiguracionBD.xml";

            try
            {
                // Returned unchanged when the procedure gives no rows.
                string Ruta = "C:\\EVDARIA\\Facturacion Electronica\\LOGS";
                XPathDocument myXPathDoc = new XPathDocument(ArchivoConfiguracion);
                XPathNavigator myNavigator = myXPathDoc.CreateNavigator();
                XPathNodeIterator nodesConfig = myNavigator.Select("Configuracion");

                string NombreServidor = "";
                string NombreBaseDato = "";
                string Usuario = "";
                string Contrasenia = "";
                // If there are several Configuracion nodes, the last one wins; if there are none,
                // all four values stay empty strings.
                foreach (XPathNavigator Nodo in nodesConfig)
                {
                    NombreServidor = fstr_Desencriptar(NodeValue(Nodo.SelectSingleNode("Servidor"), string.Empty));
                    NombreBaseDato = fstr_Desencriptar(NodeValue(Nodo.SelectSingleNode("BaseDatos"), string.Empty));
                    Usuario = fstr_Desencriptar(NodeValue(Nodo.SelectSingleNode("Usuario"), string.Empty));
                    Contrasenia = fstr_Desencriptar(NodeValue(Nodo.SelectSingleNode("Contrasenia"), string.Empty));
                }
                // A null from a failed decryption is formatted as empty text, and the connect
                // timeout is 15 seconds.
                string cadenaConexion = string.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3};Connect TimeOut=15;", NombreServidor, NombreBaseDato, Usuario, Contrasenia);
                SqlConnection Cn = new SqlConnection(cadenaConexion);
                SqlCommand Cmd = new SqlCommand("Seguridad.usp_Configuracion_lst", Cn);
                Cmd.CommandType = CommandType.StoredProcedure;
                Cmd.Parameters.Add("@Servicio", SqlDbType.VarChar, 10).Value = "ALL";
                Cmd.Parameters.Add("@IdEmpresa", SqlDbType.Int).Value = 0;
                SqlDataAdapter Da = new SqlDataAdapter(Cmd);
                DataTable dtConfiguracion = new DataTable();
                // Fill opens and closes the connection itself.
                Da.Fill(dtConfiguracion);
                
                if (dtConfiguracion.Rows.Count > 0)
                {
                    // If rows exist but none is RutaLog, this is an empty string, so the log file
                    // path starts from the date pattern alone.
                    Ruta = VerificarDatos("RutaLog", dtConfiguracion);
                }
                return Ruta;
            }
            catch (Exception ex)
            {
                // Any failure, such as a missing XML file or a database error, lands here.
                return "C:\\EVDARIA\\Facturacion Electronica\\LOGS";
            }
        }


        /// <summary>
        /// "Metodo que desencripta texto cifrado"
        /// </summary>
        private System.String fstr_Desencriptar(System.String cadenaCifrada)
        {
            TripleDESCryptoServiceProvider tripleDES = new TripleDESCryptoServiceProvider();
            
            try
            {
                // Input that is not valid Base64 throws here and ends up in the null return.
                byte[] inputBuffer = Convert.FromBase64String(cadenaCifrada);
                MemoryStream ms = new MemoryStream();

                // The key is the SHA-1 hash resized to KeySize/8 bytes; with the default 192-bit
                // size that is 24 bytes, so the 20-byte hash is padded with 4 zero bytes.
                tripleDES.Key = TruncateHash("ENCRYPTION_KEY_PLACEHOLDER", tripleDES.KeySize / 8);
                // The IV is derived the same way and cut to the 8-byte block size.
                tripleDES.IV = TruncateHash("", tripleDES.BlockSize / 8);
             
                CryptoStream cs = new CryptoStream(ms, tripleDES.CreateDecryptor(), CryptoStreamMode.Write);

                cs.Write(inputBuffer, 0, inputBuffer.Length);
                // FlushFinalBlock writes out the last block and removes the padding; bad padding
                // or a wrong key throws.
                cs.FlushFinalBlock();

                // The decrypted bytes are read as UTF-16 text.
                return (System.Text.Encoding.Unicode.GetString(ms.ToArray()));
            }
            catch (Exception ex)
            {
                // Every failure gives null instead of an exception.
                return null;
            }
        }

        /// <summary>
        /// "Metodo que trunca clave de encriptacion"
        /// </summary>
        private byte[] TruncateHash(string key, int length)
        {
            SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider();

            //"Clave de cifrado codificado unicode"
            byte[] keyBytes = System.Text.Encoding.Unicode.GetBytes(key);
            // The hash is always 20 bytes; the resize below cuts it to the first bytes or pads the
            // end with zeros.
            byte[] hash = sha1.ComputeHash(keyBytes);

            //"Mantenga la longitud del hash requerido"
            Array.Resize(ref hash, length);

            return hash;
        }


        /// <summary>
        /// Metodo que busca el valor de una configuracion
        /// </summary>
        private string VerificarDatos(string Config, DataTable dt)
        {
            string Retorneme = "";
            try
            {
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    // This is an exact, case-sensitive match, and the first matching row wins; a
                    // missing column throws and the catch returns the empty string.
                    if (dt.Rows[i]["CodigoConfiguracion"].ToString() == Config)
                    {
                        Retorneme = dt.Rows[i]["Valor"].ToString();
                        return Retorneme;

                    }

                }
                return Retorneme;
            }
            catch (Exception ex)
            {
                return Retorneme;
            }
        }

        /// <summary>
        /// Metodo que obtiene el valor del nodo
        /// </summary>
        private string NodeValue(XPathItem node, string defaultValue)
        {
            // A missing node or a node without a value gives the default, which callers pass as an
            // empty string.
            return ((node != null) ? ((node.Value != null) ? node.Value : defaultValue) : defaultValue);
        }
    }
}

Imports System.IO
Imports Xunit

Public Class PruebaLog
    ' Sin ConfiguracionBD.xml legible el configurador cae en su carpeta por omisión: aun así el log se escribe.
    <Fact>
    Public Sub ElConfiguradorEscribeLasLineasDelLogEnUnArchivo()
        Dim repositorio = log4net.LogManager.CreateRepository("PruebaLog")
        Dim configurador As New eReceptor_Log.MyConfiguratorAttribute("PRUEBA", True)
        configurador.Configure(GetType(PruebaLog).Assembly, repositorio)
        log4net.LogManager.GetLogger("PruebaLog", "prueba").Info("linea de prueba")
        Dim carpeta = configurador.RutaLogBD()
        Dim archivo = Path.Combine(carpeta.Replace("\"c, "/"c), Date.Now.ToString("yy"), Date.Now.ToString("MM"), "EVDARIA_LOG_PRUEBA_" & Date.Now.ToString("yyyyMMdd") & ".log")
        Assert.Contains("linea de prueba", File.ReadAllText(archivo))
    End Sub
End Class

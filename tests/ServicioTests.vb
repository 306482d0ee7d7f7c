Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' Arranque y parada del servicio como los hace mono-service, y su instalador.
''' </summary>
Public Class ServicioTests

    <Fact>
    Public Sub ArrancaYSeDetieneConMonoService()
        ' A unique temporary folder keeps the lock file and logs of each run apart.
        Dim lCarpeta As String = Path.Combine(Path.GetTempPath(), "servicio_" & Guid.NewGuid().ToString("N"))
        Dim lBin As String = Path.Combine(Entorno.Raiz, "src", "bin", "Debug", "net48")
        Directory.CreateDirectory(lCarpeta)
        ' --no-daemon keeps mono-service in the foreground, so this Process handle follows the
        ' service itself.
        Dim lInfo As New ProcessStartInfo("mono-service", $"--no-daemon -l:""{lCarpeta}/servicio.lock"" -d:""{lBin}"" ""{lBin}/App.exe""") With {.UseShellExecute = False}
        ' local:folder makes Mono's EventLog write its entries as files under the folder, which
        ' LeeRegistro reads.
        lInfo.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & lCarpeta
        Dim lServicio As Process = Process.Start(lInfo)
        Try
            Espera(Function() LeeRegistro(lCarpeta).Contains("Servicio iniciado"))
            ' Bajo Mono el servidor de la tubería no tiene ACL: lo anota y el servicio sigue
            Espera(Function() LeeRegistro(lCarpeta).Contains("Error en el servidor de named pipe"))
            Assert.False(lServicio.HasExited)

            ' SIGTERM asks mono-service to stop the service, which must then log "Servicio
            ' detenido".
            Process.Start("kill", "-TERM " & lServicio.Id).WaitForExit()
            Assert.True(lServicio.WaitForExit(20000))
            Assert.Contains("Servicio detenido", LeeRegistro(lCarpeta))
        Finally
            ' Kills the process if an assertion failed first, so no service is left running.
            If Not lServicio.HasExited Then lServicio.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ElInstaladorRegistraElServicioYSuConfiguracion()
        Dim lInstalador As New ProjectInstaller()
        Dim lServicio As New SrvImprimir()

        ' Exactly one ServiceInstaller must exist, and its name must match the service's own.
        Assert.Equal(lServicio.ServiceName, lInstalador.Installers.OfType(Of ServiceProcess.ServiceInstaller)().Single().ServiceName)
        Assert.Single(lInstalador.Installers.OfType(Of ServiceProcess.ServiceProcessInstaller)())
        ' GetConfigurationValue lee el App.exe.config del ensamblado del instalador
        Assert.Equal("SqlServer.PostgreSQL", lServicio.GetConfigurationValue("ProveedorBD"))
    End Sub

    <Fact>
    Public Sub LaOrdenFrecuencyEncuentraSuValorEnLaConfiguracion()
        ' La orden FRECUENCY de la tubería guarda el valor en este nodo del App.exe.config
        Dim lConfiguracion As New Xml.XmlDocument()
        lConfiguracion.Load(Path.Combine(Entorno.Raiz, "src", "bin", "Debug", "net48", "App.exe.config"))
        Dim lNodo = lConfiguracion.SelectSingleNode("/configuration/userSettings/My.MySettings/setting[@name='Frecuencia']/value")
        ' The node must exist and hold the setting's default value, or the FRECUENCY order would
        ' find nothing to update.
        Assert.Equal(Global.My.MySettings.Default.Properties("Frecuencia").DefaultValue.ToString(), lNodo.InnerText)
    End Sub

    Private Shared Function LeeRegistro(aCarpeta As String) As String
        If Not Directory.Exists(aCarpeta) Then Return ""
        ' Joins every .log file under the folder with LF; it returns an empty string before the
        ' folder exists.
        Return String.Join(vbLf, Directory.GetFiles(aCarpeta, "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    Private Shared Sub Espera(aCondicion As Func(Of Boolean))
        ' Up to 150 polls 200 ms apart, about 30 seconds in total.
        For i As Integer = 1 To 150
            If aCondicion() Then Return
            Thread.Sleep(200)
        Next
        ' Evaluates the condition once more so that a timeout fails the test through the
        ' assertion.
        Assert.True(aCondicion())
    End Sub

End Class

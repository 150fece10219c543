' Starts Program.Main in its two windowless roles. The service runs under mono-service with
' --no-daemon, a lock file and a log folder in a fresh temp directory. The test waits for its
' logon line and then stops it with SIGTERM. The relay runs in-process against a short-lived
' process. It must copy this exe over the target and start it as Helper, which is then found
' through its log and killed.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Los arranques de Program.Main que no abren ventana.</summary>
Public Class InicioTests

    <Fact>
    Public Sub ElServicioArrancaBajoMonoServiceYParaAlPedirlo()
        Dim carpeta = CarpetaNueva()
        Dim psi As New ProcessStartInfo("mono-service",
            $"--no-daemon -l:""{Path.Combine(carpeta, "lock")}"" ""{Program.RutaInstalada()}"" --servicio") With {.UseShellExecute = False}
        psi.EnvironmentVariables("NORVATEC_REMOTE_LOG_DIR") = carpeta
        Dim log = Path.Combine(carpeta, $"norvatec_remote_diag_{Environment.MachineName}.log")
        Using servicio = Process.Start(psi)
            Try
                Assert.True(Esperar("Esperando evento SessionLogon", ruta:=log))
                Assert.Contains("=== INICIO (Servicio)", LeerLog(log))
                Assert.Contains("SesionConUsuarioReal=-1", LeerLog(log))
                ' SIGTERM is the stop request here; the service is then expected to exit within 10
                ' s.
                Process.Start("kill", "-TERM " & servicio.Id).WaitForExit()
                Assert.True(servicio.WaitForExit(10000))
            Finally
                ' Runs even when an assertion fails, so no service process is left behind.
                If Not servicio.HasExited Then servicio.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ElRelevoEsperaAlViejoReemplazaLaRutaYLaArranca()
        ' The Helper that the relay starts inherits this variable, so its update check goes to a
        ' loopback port instead of the real server.
        Environment.SetEnvironmentVariable("NORVATEC_REMOTE_UPDATE_URL", "http://127.0.0.1:1/")
        Dim carpeta = CarpetaNueva()
        Dim destino = Path.Combine(carpeta, "CalnoRia.exe")
        File.WriteAllText(destino, "viejo")
        ' "sleep 2" supplies a pid that ends after about 2 s; Reemplazar polls HasExited every 200
        ' ms, so Main returns only after it ended.
        Using viejo = Process.Start("sleep", "2")
            Program.Main({"--reemplazar", destino, viejo.Id.ToString()})
            Assert.True(viejo.HasExited)
        End Using
        Assert.Equal(File.ReadAllBytes(Program.RutaInstalada()), File.ReadAllBytes(destino))

        ' Lo arrancado es el Helper: deja su INICIO en el log junto a sí.
        Dim log = Path.Combine(carpeta, "logs", "norvatec_remote_diag.log")
        Assert.True(Esperar("INICIO (Helper)", ruta:=log))
        ' The PID comes from the INICIO line; killing it ends the Helper, which would otherwise
        ' stay in Application.Run.
        Process.GetProcessById(CInt(Regex.Match(LeerLog(log), "INICIO \(Helper\) PID=(\d+)").Groups(1).Value)).Kill()
    End Sub

End Class

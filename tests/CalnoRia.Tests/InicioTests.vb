Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>Los arranques de Program.Main que no abren ventana.</summary>
Public Class InicioTests

    ''' <summary>Espera hasta 20 s a que el texto aparezca en el archivo.</summary>
    Public Shared Function EsperarTexto(ruta As String, texto As String) As Boolean
        Dim limite = Date.Now.AddSeconds(20)
        Do
            If File.Exists(ruta) AndAlso File.ReadAllText(ruta).Contains(texto) Then Return True
            Thread.Sleep(200)
        Loop While Date.Now < limite
        Return False
    End Function

    <Fact>
    Public Sub ElServicioArrancaBajoMonoServiceYParaAlPedirlo()
        Dim carpeta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim psi As New ProcessStartInfo("mono-service",
            $"--no-daemon -l:""{Path.Combine(carpeta, "lock")}"" ""{Program.RutaInstalada()}"" --servicio") With {.UseShellExecute = False}
        psi.EnvironmentVariables("NORVATEC_REMOTE_LOG_DIR") = carpeta
        Dim log = Path.Combine(carpeta, $"norvatec_remote_diag_{Environment.MachineName}.log")
        Using servicio = Process.Start(psi)
            Try
                Assert.True(EsperarTexto(log, "Esperando evento SessionLogon"))
                Assert.Contains("=== INICIO (Servicio)", File.ReadAllText(log))
                Assert.Contains("SesionConUsuarioReal=-1", File.ReadAllText(log))
                Process.Start("kill", "-TERM " & servicio.Id).WaitForExit()
                Assert.True(servicio.WaitForExit(10000))
            Finally
                If Not servicio.HasExited Then servicio.Kill()
            End Try
        End Using
    End Sub

End Class

' Checks DiagLog's log files. One test starts this exe as a relay under mono with
' NORVATEC_REMOTE_LOG_DIR set to a temp folder. It then checks the line format in that folder and
' beside the exe, plus the move of an oversized log to .old. The other test checks that
' WriteIfChanged skips repeats per key.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class DiagLogTests

    <Fact>
    Public Sub InitYWriteEscribenEnCadaRutaYUnLogDeMasDe3MBPasaAOld()
        Dim carpeta = CarpetaNueva()
        Dim forzado = Path.Combine(carpeta, $"norvatec_remote_diag_{Environment.MachineName}.log")
        File.WriteAllText(forzado, New String("x"c, 3 * 1024 * 1024))
        ' Un relevo que no puede copiar: arranca (Init) y escribe su fallo (Write).
        Dim destino = Path.Combine(carpeta, "no", "existe.exe")
        ' Pid 0 makes the relay skip waiting; the missing folder makes the copy fail.
        Dim psi As New ProcessStartInfo("mono", $"""{Program.RutaInstalada()}"" --reemplazar ""{destino}"" 0") With {.UseShellExecute = False}
        psi.EnvironmentVariables("NORVATEC_REMOTE_LOG_DIR") = carpeta
        Process.Start(psi).WaitForExit()

        Const HORA = "\[\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}\] \[Relevo\] \[T\d+\] "
        Dim fallo As New Regex($"^{HORA}relevo: fallo al reemplazar '{Regex.Escape(destino)}'", RegexOptions.Multiline)
        Assert.Matches(New Regex($"^{HORA}=== INICIO \(Relevo\) PID=\d+"), LeerLog(forzado))
        Assert.Matches(fallo, LeerLog(forzado))
        Assert.Matches(fallo, LeerLog(LogJuntoAlExe))
        Assert.Equal(3 * 1024 * 1024, New FileInfo(forzado & ".old").Length)
    End Sub

    <Fact>
    Public Sub WriteIfChangedSoloEscribeCuandoCambiaElMensaje()
        Dim clave = Guid.NewGuid().ToString()
        ' A, A, B, A writes A twice, since the repeat is skipped but A after B is a change, and B
        ' once; "fin" is awaited because writes happen on a background thread.
        For Each m In {"A", "A", "B", "A", "fin"}
            DiagLog.WriteIfChanged(clave, clave & m & "|")
        Next
        Assert.True(Esperar(clave & "fin|"))
        Assert.Equal(2, Veces(clave & "A|"))
        Assert.Equal(1, Veces(clave & "B|"))
    End Sub

End Class

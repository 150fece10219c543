' Tests Updater's silent update path against a local HTTP server, with nothing shown on screen.
' The Publicacion fixture takes a free loopback port, points Updater at it through
' NORVATEC_REMOTE_UPDATE_URL and records each requested path. It is shared by the whole class.
' Each test first calls Publicar to set the JSON and file and clear old requests. It then runs
' ActualizarEnSilencio and checks which paths were fetched and which lines DiagLog added to the
' log next to the exe.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>Servidor de publicación de las pruebas, en 127.0.0.1; Updater lo toma de NORVATEC_REMOTE_UPDATE_URL.</summary>
Public Class Publicacion
    Implements IDisposable

    Private ReadOnly _oyente As New HttpListener()
    Public Property Json As String = "{}"
    ''' <summary>Lo que se sirve en /_exe/nuevo.exe; Nothing responde 404.</summary>
    Public Property Archivo As Byte()
    Public ReadOnly Pedidos As New ConcurrentQueue(Of String)()
    Public ReadOnly Url As String

    Public Sub New()
        ' Binding port 0 makes the OS pick a free port; it is read and released so HttpListener
        ' can take it.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Url = $"http://127.0.0.1:{CType(libre.LocalEndpoint, IPEndPoint).Port}/"
        libre.Stop()
        ' The query string is ignored by the server, which compares only AbsolutePath, so
        ' "/_exe/api.php" still matches.
        Environment.SetEnvironmentVariable("NORVATEC_REMOTE_UPDATE_URL", Url & "_exe/api.php?action=remote_version")
        _oyente.Prefixes.Add(Url)
        _oyente.Start()
        Dim hilo As New Thread(AddressOf Atender) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Private Sub Atender()
        ' Al cerrar el oyente (Dispose), GetContext falla y el hilo termina.
        Try
            While _oyente.IsListening
                Dim ctx = _oyente.GetContext()
                Pedidos.Enqueue(ctx.Request.Url.AbsolutePath)
                ' Every path other than the JSON one gets Archivo, so a Nothing file turns the
                ' download into a 404.
                Dim cuerpo = If(ctx.Request.Url.AbsolutePath = "/_exe/api.php", Encoding.UTF8.GetBytes(Json), Archivo)
                If cuerpo Is Nothing Then ctx.Response.StatusCode = 404 Else ctx.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length)
                ctx.Response.Close()
            End While
        Catch ex As Exception When Not _oyente.IsListening
        End Try
    End Sub

    Public Sub Publicar(version As String, sha256 As String, archivo As Byte())
        ' With a Nothing hash the sha256 key is left out altogether, not sent empty; the version
        ' goes in unescaped.
        Json = $"{{""version"": ""{version}"", ""url"": ""{Url}_exe/nuevo.exe"", ""notes"": ""pruebas""" &
               If(sha256 Is Nothing, "", $", ""sha256"": ""{sha256}""") & "}"
        Me.Archivo = archivo
        ' Drains the queue so a test sees only requests made after its own Publicar.
        While Pedidos.TryDequeue(Nothing)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _oyente.Close()
    End Sub

End Class

''' <summary>Updater contra el servidor de las pruebas. Sólo el camino silencioso: ninguno abre un diálogo.</summary>
Public Class ActualizacionTests
    Implements IClassFixture(Of Publicacion)

    Private ReadOnly _pub As Publicacion
    ''' <summary>
    ''' Tests that reject the download assert this file is not left beside the exe.
    ''' </summary>
    Private ReadOnly _descarga As String = Path.Combine(Path.GetDirectoryName(Program.RutaInstalada()), "NORVATEC Remote Client.nuevo.exe")

    Public Sub New(pub As Publicacion)
        _pub = pub
    End Sub

    Private Shared Function HuellaDelExe() As String
        Using sha = SHA256.Create()
            ' Gives uppercase hex without dashes.
            Return BitConverter.ToString(sha.ComputeHash(File.ReadAllBytes(Program.RutaInstalada()))).Replace("-", "")
        End Using
    End Function

    <Fact>
    Public Sub ConUnTecnicoConectadoNoSeConsultaNada()
        ' With True, no request at all must reach the server; the 1.5 s sleep gives a background
        ' check time to show up before asserting the queue is empty.
        _pub.Publicar("999.0", "00", {1, 2, 3})
        Call New Updater().ActualizarEnSilencio(True)
        Thread.Sleep(1500)
        Assert.Empty(_pub.Pedidos)
    End Sub

    <Fact>
    Public Sub UnaDescargaQueNoCoincideConLaHuellaSeDescarta()
        _pub.Publicar("999.0", New String("a"c, 64), {1, 2, 3})
        ' The log keeps lines from earlier tests and runs, so counts are taken before and
        ' compared, never checked as absolute numbers.
        Dim antes = Veces("no coincide con lo publicado; se descarta")
        Dim lanzados = Veces("relevo lanzado")
        Call New Updater().ActualizarEnSilencio(False)
        Assert.True(Esperar("no coincide con lo publicado; se descarta", antes))
        Assert.Contains("/_exe/nuevo.exe", _pub.Pedidos)
        Assert.False(File.Exists(_descarga))
        ' An unchanged count of "relevo lanzado" shows the rejected file never started a relay.
        Assert.Equal(lanzados, Veces("relevo lanzado"))
    End Sub

    <Fact>
    Public Sub LaMismaHuellaQueElExeInstaladoNoEsActualizacion()
        _pub.Publicar("999.0", HuellaDelExe(), {1, 2, 3})
        Call New Updater().ActualizarEnSilencio(False)
        Thread.Sleep(1500)
        ' Comparing the whole queue with one path shows the file was never fetched once the hash
        ' equals the installed exe's.
        Assert.Equal({"/_exe/api.php"}, _pub.Pedidos)
    End Sub

    <Fact>
    Public Sub SinHuellaSeComparaElNumeroDeVersion()
        ' Version 0.1 with no hash is expected to be older than the installed one, so only the
        ' JSON is requested.
        _pub.Publicar("0.1", Nothing, Nothing)
        Call New Updater().ActualizarEnSilencio(False)
        Thread.Sleep(1500)
        Assert.Equal({"/_exe/api.php"}, _pub.Pedidos)

        _pub.Publicar("999.0", Nothing, Nothing)
        ' At 999.0 the file is requested, but Archivo is Nothing, so the 404 must produce "fallo
        ' al descargar" and leave no file.
        Dim antes = Veces("fallo al descargar")
        Call New Updater().ActualizarEnSilencio(False)
        Assert.True(Esperar("fallo al descargar", antes))
        Assert.Contains("/_exe/nuevo.exe", _pub.Pedidos)
        Assert.False(File.Exists(_descarga))
    End Sub

End Class

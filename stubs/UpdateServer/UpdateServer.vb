' Stand-in for the update server (not the real one): serves, on 127.0.0.1, the version
' JSON that Updater reads at /_exe/api.php and the one published file it points to.
'
'   mono UpdateServer.exe <port> <file> <version> [notes]
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module UpdateServer

    Sub Main(args As String())
        Dim puerto = CInt(args(0))
        Dim archivo = File.ReadAllBytes(args(1))
        Dim rutaArchivo = "/_exe/" & Uri.EscapeDataString(Path.GetFileName(args(1)))
        Dim sha As String
        Using h = SHA256.Create()
            sha = BitConverter.ToString(h.ComputeHash(archivo)).Replace("-", "").ToLowerInvariant()
        End Using
        Dim notas = If(args.Length > 3, args(3), "")
        Dim json = $"{{""version"": ""{Escapar(args(2))}"", ""url"": ""http://127.0.0.1:{puerto}{rutaArchivo}"", " &
                   $"""notes"": ""{Escapar(notas)}"", ""sha256"": ""{sha}""}}"

        Dim oyente As New HttpListener()
        oyente.Prefixes.Add($"http://127.0.0.1:{puerto}/")
        oyente.Start()
        Console.WriteLine($"Publicando v{args(2)} ({sha}) en http://127.0.0.1:{puerto}/_exe/api.php")
        Do
            Dim ctx = oyente.GetContext()
            Dim cuerpo As Byte() = Nothing
            If ctx.Request.Url.AbsolutePath = "/_exe/api.php" Then
                cuerpo = Encoding.UTF8.GetBytes(json)
                ctx.Response.ContentType = "application/json"
            ElseIf ctx.Request.Url.AbsolutePath = rutaArchivo Then
                cuerpo = archivo
                ctx.Response.ContentType = "application/octet-stream"
            Else
                ctx.Response.StatusCode = 404
            End If
            Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.PathAndQuery} -> {ctx.Response.StatusCode}")
            If cuerpo IsNot Nothing Then ctx.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Escapar(texto As String) As String
        Return texto.Replace("\", "\\").Replace("""", "\""")
    End Function

End Module

Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>
''' Verifica actualizaciones contra el servidor y descarga/instala
''' de forma transparente. No requiere contexto UI - corre en hilo separado.
''' </summary>
Public Class Updater

    Private Shared ReadOnly VERSION_URL As String = If(Environment.GetEnvironmentVariable("NORVATEC_REMOTE_UPDATE_URL"), "https://weltarel.com/_exe/api.php?action=remote_version")

    ''' <summary>
    ''' Verifica si hay una versión actualizada SIN mostrar nada si no hay internet (silencioso).
    ''' Si hay actualización, la descarga e instala sin preguntar.
    ''' </summary>
    Public Sub ActualizarEnSilencio(hayTecnicoConectado As Boolean)
        ' No descargar/instalar mientras hay un técnico conectado: el reemplazo
        ' interrumpiría la ayuda remota a mitad del trabajo.
        ' Se deja para la próxima vez que el equipo quede libre.
        If hayTecnicoConectado Then
            DiagLog.WriteIfChanged("upd_sesion", "actualizacion: hay sesion en curso; se deja para luego.")
            Return
        End If

        Dim t As New Thread(Sub()
                                CheckAndNotify(forcePrompt:=False, silencioso:=True)
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Chequea y muestra balloon si hay actualización (sin forzar el diálogo).</summary>
    Public Sub CheckInBackground()
        Dim t As New Thread(Sub()
                                CheckAndNotify(forcePrompt:=False)
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Chequea y muestra el diálogo de descarga directamente (click del usuario).</summary>
    Public Sub CheckAndPrompt()
        Dim t As New Thread(Sub()
                                CheckAndNotify(forcePrompt:=True)
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub CheckAndNotify(Optional forcePrompt As Boolean = False, Optional silencioso As Boolean = False)
        Try
            Using http As New HttpClient()
                http.Timeout = TimeSpan.FromSeconds(10)
                Dim json = http.GetStringAsync(VERSION_URL).Result

                ' Parsear JSON manualmente (sin dependencia de Newtonsoft)
                Dim versionStr = ExtractJson(json, "version")
                Dim url = ExtractJson(json, "url")
                Dim notes = ExtractJson(json, "notes")
                Dim shaPub = ExtractJson(json, "sha256")

                If String.IsNullOrEmpty(versionStr) OrElse String.IsNullOrEmpty(url) Then Return

                Dim miVersion = Assembly.GetExecutingAssembly().GetName().Version
                Dim hayActualizacion As Boolean

                If shaPub <> "" Then
                    ' Hay huella publicada: se compara por contenido, no por número.
                    ' El exe vigente se deja solo si coincide con la huella; cualquier
                    ' otro - más nuevo, más viejo, retirado o reemplazado - se reinstala.
                    Dim shaLocal = HuellaDe(Assembly.GetExecutingAssembly().Location)
                    hayActualizacion = shaLocal <> "" AndAlso
                                       Not String.Equals(shaLocal, shaPub, StringComparison.OrdinalIgnoreCase)
                Else
                    ' Publicación antigua sin huella: queda la comparación por número.
                    hayActualizacion = Version.Parse(versionStr) > miVersion
                End If

                If hayActualizacion Then
                    If silencioso Then
                        ' Actualización automática — sin balloon, descargar directo
                        DiagLog.Write($"actualizacion: hay v{versionStr}; instalando en silencio.")
                        DownloadAndInstall(url, shaPub, silencioso:=True)
                        Return
                    End If

                    If Program._tray IsNot Nothing Then
                        Program._tray.ShowBalloon(
                            $"Nueva version disponible: v{versionStr}",
                            "Haga clic derecho en el icono y seleccione 'Buscar actualizaciones' para instalar.")
                    End If

                    If forcePrompt Then
                        Dim result = MessageBox.Show(
                            $"Hay una nueva version disponible:{vbCrLf}Actual: v{miVersion}  →  Nueva: v{versionStr}{vbCrLf}{vbCrLf}{notes}{vbCrLf}{vbCrLf}¿Desea descargar e instalar la actualizacion ahora?",
                            "NORVATEC Remote — Actualizacion disponible",
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Information)
                        If result = DialogResult.Yes Then
                            DownloadAndInstall(url, shaPub, silencioso:=False)
                        End If
                    End If
                Else
                    If forcePrompt Then
                        MessageBox.Show($"NORVATEC Remote ya está actualizado (v{miVersion}).",
                                        "NORVATEC Remote",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    End If
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine($"[Updater] Error al verificar: {ex.Message}")
            If forcePrompt Then
                MessageBox.Show("No se pudo verificar la actualizacion. Revise su conexion a internet.",
                                "NORVATEC Remote",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            End If
        End Try
    End Sub

    ''' <summary>Huella SHA-256 de un archivo, en minúsculas y sin guiones. "" si no se puede leer.</summary>
    Private Shared Function HuellaDe(ruta As String) As String
        Try
            Using sha As SHA256 = SHA256.Create()
                Using fs As System.IO.FileStream = System.IO.File.OpenRead(ruta)
                    Return BitConverter.ToString(sha.ComputeHash(fs)).Replace("-", "").ToLowerInvariant()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' ¿Este archivo es el que el servidor dice que debe existir? Se decide
    ''' siempre por la huella; sin huella publicada se da por bueno.
    ''' </summary>
    Private Shared Function Coincide(ruta As String, shaEsperado As String) As Boolean
        If shaEsperado = "" Then Return True
        Return String.Equals(HuellaDe(ruta), shaEsperado, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub DownloadAndInstall(url As String, shaEsperado As String, silencioso As Boolean)
        Dim rutaNueva As String = Nothing
        Try
            ' La actualización se descarga en la carpeta de instalación.
            Dim rutaExe As String = Program.RutaInstalada()
            Dim carpeta As String = Path.GetDirectoryName(rutaExe)
            rutaNueva = Path.Combine(carpeta, "NORVATEC Remote Client.nuevo.exe")

            If Not silencioso AndAlso Program._tray IsNot Nothing Then
                Program._tray.ShowBalloon("Descargando actualizacion...", "Por favor espere.")
            End If

            ' Asegurar que el directorio exista
            Directory.CreateDirectory(carpeta)

            Using wc As New Net.WebClient()
                wc.DownloadFile(url, rutaNueva)
            End Using

            ' Lo descargado debe ser exactamente lo publicado: una descarga
            ' incompleta o alterada no se instala.
            If Not Coincide(rutaNueva, shaEsperado) Then
                DiagLog.Write("actualizacion: lo descargado no coincide con lo publicado; se descarta.")
                Try : File.Delete(rutaNueva) : Catch : End Try
                If Not silencioso Then
                    MessageBox.Show("La descarga llego incompleta o alterada. Intentalo de nuevo.",
                                    "NORVATEC Remote", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                Return
            End If

            ' Lanzar el ejecutable nuevo con un argumento especial.
            Dim yoPid As Integer = If(silencioso, 0, Process.GetCurrentProcess().Id)
            Dim psi As New ProcessStartInfo(rutaNueva, $"--reemplazar ""{rutaExe}"" {yoPid}") With {
                .UseShellExecute = True,
                .WorkingDirectory = carpeta
            }

            ' Si el directorio requiere permisos elevados o hay servicio instalado,
            ' re-lanzar como admin.
            Dim dirRequiereElevacion As Boolean =
                rutaExe.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
                                   StringComparison.OrdinalIgnoreCase)
            If Not Program.EsAdministrador() AndAlso (Program.ServicioInstalado() OrElse dirRequiereElevacion) Then
                psi.Verb = "runas"
            End If

            Process.Start(psi)

            ' Mostrar mensaje antes de salir
            If Not silencioso AndAlso Program._tray IsNot Nothing Then
                Program._tray.ShowBalloon("Actualizando", "La aplicacion se reiniciara sola.")
            End If
            DiagLog.Write($"actualizacion: relevo lanzado desde '{rutaNueva}'.")

            If Not silencioso Then Application.Exit()

        Catch ex As Exception
            DiagLog.Write($"actualizacion: fallo al descargar: {ex.Message}")
            ' Limpiar archivo temporal si existe
            Try
                If rutaNueva IsNot Nothing AndAlso System.IO.File.Exists(rutaNueva) Then
                    System.IO.File.Delete(rutaNueva)
                End If
            Catch
            End Try
            If Not silencioso Then
                MessageBox.Show($"Error al descargar la actualizacion:{vbCrLf}{ex.Message}",
                                "NORVATEC Remote",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    ''' <summary>Extrae un valor string de un JSON sin parser.</summary>
    Private Shared Function ExtractJson(json As String, key As String) As String
        Dim patterns() As String = {
            """" & key & """:""",
            """" & key & """: """
        }
        For Each pattern In patterns
            Dim idx = json.IndexOf(pattern)
            If idx > -1 Then
                Dim start = idx + pattern.Length
                ' Hasta la siguiente comilla doble no escapada; se devuelve sin los escapes (\/, \", \uXXXX...)
                Dim valor = Text.RegularExpressions.Regex.Match(json.Substring(start), "^(?:\\.|[^""\\])*(?="")").Value
                If valor <> "" Then
                    Return Text.RegularExpressions.Regex.Unescape(valor)
                End If
            End If
        Next
        Return ""
    End Function

End Class

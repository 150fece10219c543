Imports System.Threading
Imports System.Collections.Concurrent

''' <summary>
''' Diagnóstico de bajo coste: las líneas se encolan al momento y un único
''' hilo de fondo las añade a cada ruta de log disponible.
'''
'''     - Write escribe siempre; WriteIfChanged sólo si el mensaje de esa clave cambió.
'''     - Rotación: al pasar de 3 MB el log se renombra a .old.
''' </summary>
Public Module DiagLog

    ''' <summary>
    ''' Checked before each append, so a file can pass 3 MB by one line; with .old, a path keeps at
    ''' most two files.
    ''' </summary>
    Private Const MAX_BYTES As Long = 3 * 1024 * 1024

    ' Lock
    Private ReadOnly _lock As New Object()

    ' Rutas de log, calculadas una sola vez
    Private _rutas As List(Of String) = Nothing
    ''' <summary>
    ''' Lines queued before Init carry "?".
    ''' </summary>
    Private _modo As String = "?"

    ' Cola de líneas pendientes y su hilo escritor
    Private ReadOnly _cola As New ConcurrentQueue(Of String)()
    Private _escritor As Thread = Nothing

    ' Último mensaje escrito por clave, para WriteIfChanged
    Private ReadOnly _ultimos As New Dictionary(Of String, String)()

    Public Sub Init(modo As String)
        _modo = modo
        Dim build As String = "?"
        Try
            build = IO.File.GetLastWriteTime(Reflection.Assembly.GetExecutingAssembly().Location) _
                      .ToString("yyyy-MM-dd HH:mm")
        Catch
        End Try
        Write($"=== INICIO ({modo}) PID={Process.GetCurrentProcess().Id} " +
              $"Usuario={Environment.UserName} build={build} ===")
        For Each p As String In Rutas()
            Write($"Log escribiendo en: {p}")
        Next
    End Sub

    ' Encola la línea. El texto se prepara ahora para que la hora sea fiel.
    Public Sub Write(mensaje As String)
        ' Timestamp and thread id are taken here because the writer may run much later.
        Dim linea As String = $"[{Date.Now:yyyy-MM-dd HH:mm:ss.fff}] [{_modo}] [T{Thread.CurrentThread.ManagedThreadId}] {mensaje}"
        _cola.Enqueue(linea)
        ArrancarEscritor()
    End Sub

#Region "Escritor único asíncrono"

    Private Sub ArrancarEscritor()
        ' The unlocked check is the fast path; the locked recheck ensures a single writer thread.
        ' It runs in the background, so queued lines are lost if the process exits.
        If _escritor IsNot Nothing Then Return
        SyncLock _lock
            If _escritor IsNot Nothing Then Return
            _escritor = New Thread(AddressOf BucleEscritor) With {
                .IsBackground = True,
                .Name = "DiagLog"
            }
            _escritor.Start()
        End SyncLock
    End Sub

    Private Sub BucleEscritor()
        While True
            Try
                Dim linea As String = Nothing
                If _cola.TryDequeue(linea) Then
                    ' Failures are swallowed per path, so an unwritable path does not stop the
                    ' others.
                    For Each ruta As String In Rutas()
                        Try
                            Rotar(ruta)
                            IO.File.AppendAllText(ruta, linea & vbCrLf)
                        Catch
                        End Try
                    Next
                Else
                    ' Lines can reach disk up to about 150 ms after being queued.
                    Thread.Sleep(150)
                End If
            Catch
                ' Keeps the loop alive after any error.
                Thread.Sleep(500)
            End Try
        End While
    End Sub

#End Region

#Region "Log por cambio"

    Public Sub WriteIfChanged(clave As String, mensaje As String)
        SyncLock _lock
            Dim previo As String = Nothing
            ' The first message for a key is always written; keys are never removed.
            If _ultimos.TryGetValue(clave, previo) AndAlso previo = mensaje Then Return
            _ultimos(clave) = mensaje
        End SyncLock
        ' Written outside the lock; Write does not need it.
        Write(mensaje)
    End Sub

#End Region

#Region "Rutas y rotación"

    ' Se escribe en todas las rutas que se puedan crear.

    Private Function Rutas() As List(Of String)
        ' Computed once and cached even if empty; folders that appear later are not tried.
        If _rutas IsNot Nothing Then Return _rutas
        Dim r As New List(Of String)()
        Dim base As String = ""
        Try
            base = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Catch
        End Try
        ' 1. Carpeta forzada por la variable de entorno o por norvatec_log_dir.txt junto al ejecutable
        Try
            ' The environment variable wins over the file.
            Dim forzado As String = Environment.GetEnvironmentVariable("NORVATEC_REMOTE_LOG_DIR")
            If String.IsNullOrWhiteSpace(forzado) AndAlso base <> "" Then
                Dim leido As String = IO.Path.Combine(base, "norvatec_log_dir.txt")
                If IO.File.Exists(leido) Then forzado = IO.File.ReadAllText(leido).Trim()
            End If
            If Not String.IsNullOrWhiteSpace(forzado) Then
                IO.Directory.CreateDirectory(forzado)
                ' Un archivo por máquina, por si varias comparten la carpeta
                r.Add(IO.Path.Combine(forzado, $"norvatec_remote_diag_{Environment.MachineName}.log"))
            End If
        Catch
        End Try
        ' 2. Carpeta logs junto al ejecutable
        Try
            ' If base is empty, this becomes the relative folder logs under the working directory.
            Dim carpeta As String = IO.Path.Combine(base, "logs")
            IO.Directory.CreateDirectory(carpeta)
            r.Add(IO.Path.Combine(carpeta, "norvatec_remote_diag.log"))
        Catch
        End Try
        ' 3. Carpeta común de datos de aplicación
        Try
            Dim comun As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "NORVATEC Remote")
            IO.Directory.CreateDirectory(comun)
            r.Add(IO.Path.Combine(comun, "norvatec_remote_diag.log"))
        Catch
        End Try
        _rutas = r
        Return _rutas
    End Function

    Private Sub Rotar(ruta As String)
        Try
            Dim inf As New IO.FileInfo(ruta)
            If Not inf.Exists OrElse inf.Length < MAX_BYTES Then Return
            Dim viejo As String = ruta & ".old"
            ' File.Move fails when the destination exists, so the old copy is removed first.
            If IO.File.Exists(viejo) Then IO.File.Delete(viejo)
            IO.File.Move(ruta, viejo)
        Catch
        End Try
    End Sub

#End Region

End Module

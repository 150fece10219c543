Imports System.IO
Imports System.Threading
Imports Xunit

' Las pruebas cambian variables de entorno y lanzan procesos: van de una en una.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Lectura de los logs que escribe DiagLog, propios o de procesos lanzados.</summary>
Public Module Comun

    ''' <summary>El log junto al exe (la carpeta logs).</summary>
    Public ReadOnly LogJuntoAlExe As String =
        Path.Combine(Path.GetDirectoryName(Program.RutaInstalada()), "logs", "norvatec_remote_diag.log")

    Public Function LeerLog(ruta As String) As String
        If Not File.Exists(ruta) Then Return ""
        Using f As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete),
              r As New StreamReader(f)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>Veces que el texto aparece en el log.</summary>
    Public Function Veces(texto As String, Optional ruta As String = Nothing) As Integer
        Return LeerLog(If(ruta, LogJuntoAlExe)).Split(New String() {texto}, StringSplitOptions.None).Length - 1
    End Function

    ''' <summary>Espera hasta 20 s a que el texto aparezca en el log más de 'antes' veces.</summary>
    Public Function Esperar(texto As String, Optional antes As Integer = 0, Optional ruta As String = Nothing) As Boolean
        Dim limite = Date.Now.AddSeconds(20)
        Do
            If Veces(texto, ruta) > antes Then Return True
            Thread.Sleep(200)
        Loop While Date.Now < limite
        Return False
    End Function

    ''' <summary>Una carpeta temporal nueva.</summary>
    Public Function CarpetaNueva() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

End Module

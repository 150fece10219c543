Imports System.ServiceProcess

''' <summary>
''' Inicio del programa. El mismo ejecutable hace de Helper (sin argumentos)
''' y de servicio (--servicio); el exe descargado por Updater hace de relevo (--reemplazar).
''' </summary>
Public Module Program

    Public Const NOMBRE_SERVICIO As String = "NORVATEC Remote"

    ' Icono de bandeja del Helper; Nothing en los demás papeles.
    Public _tray As TrayIcon

    Public Sub Main(args As String())
        If args.Length > 0 AndAlso args(0) = "--servicio" Then
            DiagLog.Init("Servicio")
            ServiceBase.Run(New RemoteService())
        ElseIf args.Length > 2 AndAlso args(0) = "--reemplazar" Then
            DiagLog.Init("Relevo")
            Reemplazar(args(1), CInt(args(2)))
        Else
            DiagLog.Init("Helper")
            Dim updater As New Updater()
            _tray = New TrayIcon(updater)
            updater.CheckInBackground()
            Application.Run()
            ' Quita el icono de la bandeja al salir (bajo Mono, sin esto el cierre se cuelga).
            _tray.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Relevo: espera a que termine el proceso pid (si no es 0), copia este exe
    ''' sobre la ruta instalada y la arranca.
    ''' </summary>
    Private Sub Reemplazar(ruta As String, pid As Integer)
        Try
            If pid <> 0 Then
                Try
                    ' Se consulta HasExited: bajo Mono, WaitForExit no espera a un proceso que no es hijo.
                    Dim viejo = Process.GetProcessById(pid)
                    Do Until viejo.HasExited
                        Threading.Thread.Sleep(200)
                    Loop
                Catch ex As ArgumentException
                    ' Ya había terminado.
                End Try
            End If
            IO.File.Copy(RutaInstalada(), ruta, True)
            Process.Start(ruta)
            DiagLog.Write($"relevo: '{ruta}' reemplazado y arrancado.")
        Catch ex As Exception
            DiagLog.Write($"relevo: fallo al reemplazar '{ruta}': {ex.Message}")
        End Try
        ' DiagLog escribe desde un hilo de fondo: se le deja vaciar la cola antes de salir.
        Threading.Thread.Sleep(1000)
    End Sub

    ''' <summary>Ruta de este ensamblado (bajo mono-service, Application.ExecutablePath es la de mono-service).</summary>
    Public Function RutaInstalada() As String
        Return Reflection.Assembly.GetExecutingAssembly().Location
    End Function

    Public Function EsAdministrador() As Boolean
        Dim principal As New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
        Return principal.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>¿Hay un servicio instalado con nuestro nombre? Falso si no se puede consultar.</summary>
    Public Function ServicioInstalado() As Boolean
        Try
            Return ServiceController.GetServices().Any(Function(s) s.ServiceName = NOMBRE_SERVICIO)
        Catch
            Return False
        End Try
    End Function

End Module

''' <summary>Icono de bandeja del Helper, con su menú.</summary>
Public Class TrayIcon
    Implements IDisposable

    Private ReadOnly _icono As New NotifyIcon()
    ' Updater avisa desde hilos de fondo; el globo se muestra en el hilo del icono.
    Private ReadOnly _hiloIcono As New WindowsFormsSynchronizationContext()

    Public Sub New(updater As Updater)
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("Buscar actualizaciones", Nothing, Sub() updater.CheckAndPrompt())
        _icono.Icon = Drawing.SystemIcons.Application
        _icono.Text = NOMBRE_SERVICIO
        _icono.ContextMenuStrip = menu
        _icono.Visible = True
    End Sub

    Public Sub ShowBalloon(titulo As String, texto As String)
        _hiloIcono.Post(Sub() _icono.ShowBalloonTip(5000, titulo, texto, ToolTipIcon.Info), Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _icono.Dispose()
    End Sub

End Class

''' <summary>El servicio de Windows: une los eventos de sesión con SessionManager.</summary>
Public Class RemoteService
    Inherits ServiceBase

    Private ReadOnly _sesiones As New SessionManager()

    Public Sub New()
        ServiceName = NOMBRE_SERVICIO
        CanHandleSessionChangeEvent = True
    End Sub

    Protected Overrides Sub OnStart(args As String())
        _sesiones.Start(New DesktopHelper())
    End Sub

    Protected Overrides Sub OnSessionChange(changeDescription As SessionChangeDescription)
        _sesiones.HandleSessionChange(changeDescription.Reason, changeDescription.SessionId)
    End Sub

    Protected Overrides Sub OnStop()
        _sesiones.Stop()
    End Sub

End Class

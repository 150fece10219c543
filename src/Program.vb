Imports System.ServiceProcess

''' <summary>
''' Inicio del programa. El mismo ejecutable hace de Helper (sin argumentos)
''' y de servicio (--servicio).
''' </summary>
Public Module Program

    Public Const NOMBRE_SERVICIO As String = "NORVATEC Remote"

    ' Icono de bandeja del Helper; Nothing en los demás papeles.
    Public _tray As TrayIcon

    Public Sub Main(args As String())
        If args.Length > 0 AndAlso args(0) = "--servicio" Then
            DiagLog.Init("Servicio")
            ServiceBase.Run(New RemoteService())
        Else
            DiagLog.Init("Helper")
            Dim updater As New Updater()
            _tray = New TrayIcon(updater)
            updater.CheckInBackground()
            Application.Run()
        End If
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

    Private ReadOnly _icono As New NotifyIcon()

    Public Sub New(updater As Updater)
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("Buscar actualizaciones", Nothing, Sub() updater.CheckAndPrompt())
        _icono.Icon = Drawing.SystemIcons.Application
        _icono.Text = NOMBRE_SERVICIO
        _icono.ContextMenuStrip = menu
        _icono.Visible = True
    End Sub

    Public Sub ShowBalloon(titulo As String, texto As String)
        _icono.ShowBalloonTip(5000, titulo, texto, ToolTipIcon.Info)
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

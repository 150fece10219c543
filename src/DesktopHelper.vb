''' <summary>
''' Arranca, vigila y detiene el Helper (este mismo ejecutable sin argumentos)
''' por encargo de SessionManager.
''' </summary>
Public Class DesktopHelper

    Private _proceso As Process

    Public Sub LaunchHelper(sessionId As Integer)
        DiagLog.Write($"[Helper] Lanzando Helper para la sesion {sessionId}")
        _proceso = Process.Start(Program.RutaInstalada())
    End Sub

    Public ReadOnly Property IsHelperRunning As Boolean
        Get
            Return _proceso IsNot Nothing AndAlso Not _proceso.HasExited
        End Get
    End Property

    Public Sub KillHelper()
        If Not IsHelperRunning Then Return
        _proceso.Kill()
        _proceso.WaitForExit()
    End Sub

End Class

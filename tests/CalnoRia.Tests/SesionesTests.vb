' Drives SessionManager by hand with a real DesktopHelper, which starts this same exe without
' arguments as Helper. After each session event it checks IsHelperRunning and SesionDelHelper.
' Logon, or unlock and console connect once the Helper is dead, start it for that session. Lock
' and remote events leave it alone. Console disconnect and logoff kill it and reset the session to
' -1.
Imports System.ServiceProcess
Imports Xunit

''' <summary>El servicio: eventos de sesión con el Helper real (este mismo exe).</summary>
Public Class SesionesTests

    <Fact>
    Public Sub LosEventosDeSesionLanzanVigilanYMatanElHelper()
        ' Launched Helpers inherit this, so their update check stays on loopback.
        Environment.SetEnvironmentVariable("NORVATEC_REMOTE_UPDATE_URL", "http://127.0.0.1:1/")
        Dim helper As New DesktopHelper()
        Dim sm As New SessionManager()
        sm.Start(helper)
        Try
            Assert.Equal(-1, sm.SesionDelHelper)
            ' The Helper writes to the same log next to the exe, which keeps earlier runs, so the
            ' count is taken first.
            Dim antes = Veces("INICIO (Helper)")
            sm.HandleSessionChange(SessionChangeReason.SessionLogon, 3)
            Assert.Equal(3, sm.SesionDelHelper)
            Assert.True(Esperar("INICIO (Helper)", antes))
            Assert.True(helper.IsHelperRunning)

            ' Ni el bloqueo, ni el desbloqueo con el Helper vivo, ni lo remoto relanzan o matan.
            For Each motivo In {SessionChangeReason.SessionLock, SessionChangeReason.SessionUnlock,
                                SessionChangeReason.RemoteConnect, SessionChangeReason.RemoteDisconnect}
                sm.HandleSessionChange(motivo, 9)
            Next
            Assert.True(helper.IsHelperRunning)
            Assert.Equal(3, sm.SesionDelHelper)

            ' KillHelper waits for the exit, so the unlock that follows sees a dead Helper and
            ' relaunches it.
            helper.KillHelper()
            sm.HandleSessionChange(SessionChangeReason.SessionUnlock, 4)
            Assert.True(helper.IsHelperRunning)
            Assert.Equal(4, sm.SesionDelHelper)

            sm.HandleSessionChange(SessionChangeReason.ConsoleDisconnect, 4)
            Assert.False(helper.IsHelperRunning)
            Assert.Equal(-1, sm.SesionDelHelper)

            sm.HandleSessionChange(SessionChangeReason.ConsoleConnect, 5)
            Assert.True(helper.IsHelperRunning)
            sm.HandleSessionChange(SessionChangeReason.SessionLogoff, 5)
            Assert.False(helper.IsHelperRunning)
            Assert.Equal(-1, sm.SesionDelHelper)
        Finally
            ' Runs even when an assertion fails.
            sm.Stop()
        End Try
    End Sub

End Class

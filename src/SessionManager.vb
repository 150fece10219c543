Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Threading

' =====================================================================
' SessionManager — Detecta cambios de sesión y lanza el Helper
' =====================================================================
' Determina en qué sesión de Windows debe ejecutarse el Helper.
'
' Lógica de detección de sesión:
'
'   1) winlogon: se buscan los procesos winlogon.exe y se quedan las
'      sesiones que tienen un usuario (WTSQueryUserToken). Si hay
'      varias, gana la que está activa.
'
'   2) Un hilo de polling (cada 5 s) relanza el Helper si cambia la
'      sesión con usuario o si el Helper ha muerto.
'
'   3) Eventos de sesión del servicio también se usan como trigger
'      auxiliar (ver HandleSessionChange).
'
' Se habilita el privilegio "SeTcbPrivilege" (Act as part of the OS)
' para poder llamar a WTSQueryUserToken().
' =====================================================================
Public Class SessionManager

    ' ==================== PInvokes ====================

    Private Const ERROR_NOT_ALL_ASSIGNED As Integer = 1300
    Private Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
    Private Const TOKEN_QUERY As Integer = &H8
    Private Const SE_PRIVILEGE_ENABLED As Integer = &H2

    <DllImport("kernel32.dll")>
    Private Shared Function WTSGetActiveConsoleSessionId() As Integer
    End Function

    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Shared Function WTSQueryUserToken(sessionId As Integer, ByRef Token As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function OpenProcessToken(hProcess As IntPtr, dwAccess As Integer, ByRef hToken As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function GetCurrentProcess() As IntPtr
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LookupPrivilegeValue(lpSystem As String, lpName As String, ByRef lpLuid As Long) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function AdjustTokenPrivileges(hToken As IntPtr, bDisable As Boolean,
        ByRef NewState As TOKEN_PRIVILEGES, cbBuffer As Integer, PreviousState As IntPtr, ReturnLength As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Pack 1 keeps the layout at 16 bytes: count at offset 0, LUID at offset 4, attributes at
    ''' offset 12. Without it, Long alignment would push Luid to offset 8 and the struct to 24
    ''' bytes, and the API would read the wrong LUID.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public Luid As Long
        Public Attributes As Integer
    End Structure

    ' -- Consultar el estado de la sesion (WTSQuerySessionInformation) --
    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Shared Function WTSQuerySessionInformation(hServer As IntPtr, sessionId As Integer, infoClass As Integer, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As Integer) As Boolean
    End Function

    <DllImport("wtsapi32.dll")>
    Private Shared Sub WTSFreeMemory(pMemory As IntPtr)
    End Sub

    ' Tipo de informacion pedida y valores posibles.
    Private Const WTS_ACTIVE As Integer = 0                    ' Sesion en uso
    Private Const WTS_CONNECTSTATE_CLASS As Integer = 8        ' Pidiendo el estado de conexion
    Private Const WTS_DISCONNECTED As Integer = 4

    ' infoClass con la que se pide el protocolo de la sesion
    ' (WTSClientProtocolType, se devuelve como un USHORT; 2 = RDP).
    Private Const WTS_CLIENTPROTOCOLTYPE As Integer = 16

    ' ==================== Estado ====================

    Private _currentSessionId As Integer = -1
    Private _pollThread As Thread
    Private _isRunning As Boolean = False
    Private _desktopHelper As DesktopHelper
    ' Stop y el lanzamiento de RelanzarHelper no se cruzan: tras Stop no se lanza otro Helper.
    Private ReadOnly _lockHelper As New Object()

    ' ==================== Eventos ====================

    Public Event SessionChanged(sessionId As Integer)

    ' ==================== Inicio ====================

    Public Sub Start(desktopHelper As DesktopHelper)
        _desktopHelper = desktopHelper
        _isRunning = True

        ' Habilitar privilegio SeTcbPrivilege
        HabilitarPrivilegio("SeTcbPrivilege")

        ' Listar sesiones con winlogon para diagnóstico
        Try
            Dim sb As New Text.StringBuilder()
            ' Diagnostic only. Any failure listing winlogon is ignored, and startup continues.
            Dim procs = Process.GetProcessesByName("winlogon")
            For Each p In procs
                sb.AppendLine($"  winlogon PID={p.Id} Session={p.SessionId}")
            Next
            Log($"WinlogonSessions:{vbCrLf}{sb}")
        Catch
        End Try

        ' Detectar sesión con usuario interactivo
        Dim sesionConUsuario = EncontrarSesionConUsuario()
        Log($"SesionConUsuarioReal={sesionConUsuario}")

        ' Zero and -1 both mean no user session. The Helper is then started later by polling
        ' or a logon event.
        If sesionConUsuario > 0 Then
            _currentSessionId = sesionConUsuario
            ' Lanzar Helper en la sesión con usuario
            _desktopHelper.LaunchHelper(sesionConUsuario)
        Else
            ' Nadie logueado — Helper se lanzará cuando llegue SessionLogon
            Log("No hay sesion con usuario activo. Esperando evento SessionLogon...")
        End If

        ' Polling cada 5s: detecta cambios de sesión además de los
        ' eventos del servicio.
        _pollThread = New Thread(AddressOf PollSessionId) With {.IsBackground = True}
        ' Background thread, so it does not keep the process alive after the service stops.
        _pollThread.Start()
    End Sub

    Public Sub [Stop]()
        ' Clears the flag and kills the Helper. A relaunch in progress launches no new one after
        ' this. The polling thread ends on its own after its current sleep.
        SyncLock _lockHelper
            _isRunning = False
            _desktopHelper?.KillHelper()
        End SyncLock
    End Sub

    ' ==================== Evento OnSessionChange ====================

    Public Sub HandleSessionChange(reason As SessionChangeReason, sessionId As Integer)
        Log($"SessionChange: {reason} SessionId={sessionId}")

        Select Case reason
            ' Logon de usuario
            Case SessionChangeReason.ConsoleConnect,
                 SessionChangeReason.SessionLogon
                ' Relaunches even if the Helper is already running in this same session.
                RelanzarHelper(sessionId)

            ' LOCK: solo se registra; el Helper sigue en la sesión.
            Case SessionChangeReason.SessionLock
                Log($"Lock Screen detectado. Helper vivo={_desktopHelper.IsHelperRunning}")

            ' UNLOCK: relanzar SOLO si el Helper murió.
            Case SessionChangeReason.SessionUnlock
                ' Relaunches in the session from the event, not in _currentSessionId.
                If Not _desktopHelper.IsHelperRunning Then
                    Log($"Unlock: Helper muerto, relanzando en sesion {sessionId}...")
                    RelanzarHelper(sessionId)
                Else
                    Log($"Unlock: Helper sigue vivo en sesion {_currentSessionId}.")
                End If

            ' LOGOFF / DISCONNECT de consola: se mata el Helper.
            Case SessionChangeReason.ConsoleDisconnect,
                 SessionChangeReason.SessionLogoff
                Log("Logoff/Disconnect: matando Helper.")
                _desktopHelper.KillHelper()
                ' Reset to -1 so the next pass that finds a user session treats it as new and
                ' relaunches. MotivoSinPantalla then returns an empty string.
                _currentSessionId = -1

            ' Conexiones remotas: no se toca nada.
            Case SessionChangeReason.RemoteConnect,
                 SessionChangeReason.RemoteDisconnect
        End Select
    End Sub

    ' ==================== Thread: Polling de sesión ====================

    Private Sub PollSessionId()
        While _isRunning
            Try
                ' Busca la sesión con usuario por la presencia de winlogon.exe.
                Dim sesionConUsuario = EncontrarSesionConUsuario()
                ' A result of -1 (no user) leaves the current Helper and session untouched.
                ' Polling only ever relaunches. The Helper is killed only by a logoff or
                ' disconnect event, by Stop, or inside a relaunch.
                If sesionConUsuario > 0 Then
                    If sesionConUsuario <> _currentSessionId Then
                        Log($"Polling: nueva sesion con usuario {_currentSessionId}→{sesionConUsuario}")
                        RelanzarHelper(sesionConUsuario)
                    ElseIf Not _desktopHelper.IsHelperRunning Then
                        Log($"Polling: Helper muerto, relanzando en sesion {sesionConUsuario}")
                        RelanzarHelper(sesionConUsuario)
                    End If
                End If
            Catch
            End Try
            ' The loop checks _isRunning only after this sleep. After Stop, the thread can run
            ' one more pass, up to 5 s later.
            Thread.Sleep(5000)
        End While
    End Sub

    ' ==================== Sesion detectada ====================

    ' Sesión donde se está lanzando / vigilando el Helper (-1 si no hay ninguna).
    Public ReadOnly Property SesionDelHelper As Integer
        Get
            Return _currentSessionId
        End Get
    End Property

    ' Texto con el motivo por el que NO hay pantalla que mandar:
    ' solo cuando la sesión detectada está DESCONECTADA la devuelve;
    ' en otro caso, la cadena vacía.
    ' Distingue RDP (protocolo 2) del resto de protocolos.
    Public Function MotivoSinPantalla() As String
        Dim sesion = _currentSessionId
        ' No session yet (-1) or session 0 means no reason is given.
        If sesion <= 0 Then Return ""
        ' A failed state read (-1) is treated as not disconnected, so it also gives an empty
        ' string.
        If EstadoDeSesion(sesion) <> WTS_DISCONNECTED Then Return ""

        ' A failed protocol read (-1) falls through to the generic disconnected message.
        If ProtocoloDeSesion(sesion) = 2 Then
            ' RDP desconectado.
            Return "El equipo se esta usando por Escritorio remoto y esa ventana esta " &
                   "cerrada o desconectada. Windows deja de dibujar la pantalla, asi que " &
                   "no hay imagen que enviar. El teclado y el raton si llegan. Para verlo: " &
                   "que alguien vuelva a abrir la conexion de Escritorio remoto a ese equipo."
        Else
            ' Resto de protocolos: sesión desconectada.
            Return "La sesion de Windows del equipo esta desconectada y no se esta dibujando. " &
                   "No hay imagen que enviar hasta que alguien la reconecte."
        End If
    End Function

    ' Devuelve el protocolo de la sesión (WTS_CLIENTPROTOCOLTYPE);
    ' -1 si no se ha podido leer.
    Private Function ProtocoloDeSesion(sessionId As Integer) As Integer
        Dim pBuffer As IntPtr = IntPtr.Zero
        Dim bytesReturned As Integer = 0

        Try
            If Not WTSQuerySessionInformation(IntPtr.Zero, sessionId, WTS_CLIENTPROTOCOLTYPE, pBuffer, bytesReturned) Then
                Return -1
            End If
            ' WTSClientProtocolType is a 2-byte USHORT. A shorter buffer is treated as
            ' unreadable.
            If pBuffer = IntPtr.Zero OrElse bytesReturned < 2 Then Return -1
            Return Marshal.ReadInt16(pBuffer)
        Catch
            Return -1
        Finally
            ' Runs on every path, including the early Returns above, so the WTS buffer is
            ' always freed once it was allocated.
            If pBuffer <> IntPtr.Zero Then WTSFreeMemory(pBuffer)
        End Try
    End Function

    ' Relanza el Helper en la sesión con usuario actual, dejando
    ' constancia del motivo en el log.
    Public Sub ReiniciarHelper(motivo As String)
        Dim sessionId = EncontrarSesionConUsuario()
        If sessionId <= 0 Then
            Log($"No se puede reanimar el Helper ({motivo}): no hay sesion con usuario.")
            Return
        End If
        Log($"Reanimando el Helper en la sesion {sessionId}. Motivo: {motivo}")
        RelanzarHelper(sessionId)
    End Sub

    Private Sub RelanzarHelper(sessionId As Integer)
        ' The session is recorded before the kill and launch. A polling pass that runs
        ' meanwhile then compares against the new session, not the old one.
        _currentSessionId = sessionId
        _desktopHelper.KillHelper()
        ' The old Helper is killed first, and there is a 500 ms pause before the new launch.
        Thread.Sleep(500)
        SyncLock _lockHelper
            If Not _isRunning Then Return
            _desktopHelper.LaunchHelper(sessionId)
        End SyncLock
        RaiseEvent SessionChanged(sessionId)
    End Sub

    ' Lee el estado de conexión actual de una sesión. Devuelve un valor
    ' WTS_* (-1 si no se ha podido leer).
    Private Function EstadoDeSesion(sessionId As Integer) As Integer
        Dim pBuffer As IntPtr = IntPtr.Zero
        Dim bytesReturned As Integer = 0

        Try
            If Not WTSQuerySessionInformation(IntPtr.Zero, sessionId, WTS_CONNECTSTATE_CLASS, pBuffer, bytesReturned) Then
                Return -1
            End If
            ' The connection state comes back as a 4-byte enum. Fewer bytes count as
            ' unreadable.
            If pBuffer = IntPtr.Zero OrElse bytesReturned < 4 Then Return -1
            Return Marshal.ReadInt32(pBuffer)
        Catch
            Return -1
        Finally
            If pBuffer <> IntPtr.Zero Then WTSFreeMemory(pBuffer)
        End Try
    End Function

    Private Function SesionTieneUsuario(sessionId As Integer) As Boolean
        ' Session 0 holds services, not users. Zero and -1 are rejected before any WTS call.
        If sessionId <= 0 Then Return False

        Dim hToken As IntPtr = IntPtr.Zero
        ' Needs SeTcbPrivilege, which Start enables before the first lookup. Without it this
        ' call fails for every session, so no session is found and no Helper is launched.
        Dim result = WTSQueryUserToken(sessionId, hToken)
        ' Only whether a token exists matters. It is closed at once, and only when the call
        ' succeeded and returned a handle.
        If result AndAlso hToken <> IntPtr.Zero Then CloseHandle(hToken)
        ' The error code is read only on failure. On success it is logged as 0.
        DiagLog.WriteIfChanged($"sesion_usuario_{sessionId}", $"[Session] SesionTieneUsuario({sessionId})={result} Err={If(result, 0, Marshal.GetLastWin32Error())}")
        Return result
    End Function

    ' ==================== Auxiliares ====================

    ' Devuelve la sesión con usuario donde se ejecuta winlogon.exe.
    ' Si no hay ninguna, devuelve -1.
    Private Function EncontrarSesionConUsuario() As Integer
        Dim candidatas As New List(Of Integer)

        ' 1) Procesos winlogon.exe en sesiones interactivas.
        Try
            Dim winlogons = Process.GetProcessesByName("winlogon")
            For Each wl In winlogons
                If SesionTieneUsuario(wl.SessionId) Then
                    candidatas.Add(wl.SessionId)
                End If
            Next
        Catch
        End Try

        ' A single candidate is returned without checking its state, so a disconnected session
        ' can be chosen.
        If candidatas.Count = 0 Then Return -1
        If candidatas.Count = 1 Then Return candidatas(0)

        ' Varias sesiones con usuario: se prioriza SIEMPRE la activa.
        For Each sesion In candidatas
            ' A state read failure (-1) never counts as active.
            If EstadoDeSesion(sesion) = WTS_ACTIVE Then
                DiagLog.WriteIfChanged("sesion_elegida",
                    $"[Session] Varias sesiones con usuario ({String.Join(", ", candidatas)}); " &
                    $"se elige la ACTIVA: {sesion}")
                Return sesion
            End If
        Next

        ' Ninguna está activa (caso raro): la primera con winlogon.
        DiagLog.WriteIfChanged("sesion_elegida",
            $"[Session] Varias sesiones con usuario ({String.Join(", ", candidatas)}) y ninguna " &
            $"activa; se usa la primera: {candidatas(0)}")
        ' The "first" one is in the order GetProcessesByName returned, not the lowest session
        ' id.
        Return candidatas(0)
    End Function

    Private Sub HabilitarPrivilegio(nombre As String)
        Try
            Dim hToken As IntPtr = IntPtr.Zero
            ' TOKEN_ADJUST_PRIVILEGES is needed to enable the privilege. On failure the method
            ' returns without logging.
            If Not OpenProcessToken(GetCurrentProcess(), TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, hToken) Then
                Return
            End If

            Try
                Dim luidPriv As Long = 0
                ' Nothing looks the name up on the local machine.
                If Not LookupPrivilegeValue(Nothing, nombre, luidPriv) Then
                    Return
                End If

                Dim tp As New TOKEN_PRIVILEGES()
                tp.PrivilegeCount = 1
                tp.Luid = luidPriv
                tp.Attributes = SE_PRIVILEGE_ENABLED

                ' Marshal.SizeOf(tp) is 16 here, one privilege entry. No previous state is
                ' requested.
                Dim result = AdjustTokenPrivileges(hToken, False, tp, Marshal.SizeOf(tp), IntPtr.Zero, IntPtr.Zero)
                ' Must be read right after the call. AdjustTokenPrivileges returns True even
                ' when the privilege was not granted, so only the last error tells full
                ' success (0) from ERROR_NOT_ALL_ASSIGNED.
                Dim lastError = Marshal.GetLastWin32Error()
                If result AndAlso lastError = 0 Then
                    Log($"Privilegio habilitado: {nombre}")
                ElseIf result AndAlso lastError = ERROR_NOT_ALL_ASSIGNED Then
                    ' La cuenta no tiene este privilegio. No es un fallo del cliente.
                    Log($"Privilegio NO asignado: {nombre} (la cuenta no lo tiene)")
                Else
                    Log($"Privilegio NO habilitado: {nombre} (ok={result} err={lastError})")
                End If
            Finally
                ' Also runs when the lookup fails and returns early, so the token handle is
                ' always closed.
                CloseHandle(hToken)
            End Try
        Catch ex As Exception
            Log($"HabilitarPrivilegio CRASH: {ex.Message}")
        End Try
    End Sub

    Private Sub Log(mensaje As String)
        DiagLog.Write("[Session] " & mensaje)
    End Sub

End Class

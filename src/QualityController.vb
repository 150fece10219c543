''' <summary>
''' Selector de resolución y calidad JPEG según el caudal medido en los envíos,
''' no por estimaciones fijas de megapíxeles.
'''
''' Registra tres cosas simples de cada envío: sus bytes, su duración y si es
''' un frame completo o uno refinado.
'''
''' Escalera, del más cuidado al menos:
'''   0  3840px q80        4  1920px q45
'''   1  2560px q70        5  1600px q40
'''   2  2560px q50        6  1280px q35
'''   3  1920px q60        7  1280px q28
''' </summary>
Public Class QualityController

    ' Nivel en el que arranca
    Private Const ESCALON_INICIAL As Integer = 4

    ''' <summary>
    ''' One rung of the ladder: maximum width in pixels and JPEG quality.
    ''' </summary>
    Private Structure Escalon
        Public Ancho As Integer
        Public Calidad As Integer
        Public Sub New(a As Integer, c As Integer)
            Ancho = a : Calidad = c
        End Sub
    End Structure

    ''' <summary>
    ''' Ordered from most to least costly. Index 0 is the best level, so stepping down raises the
    ''' index. ESCALON_INICIAL 4 starts at 1920 px q45.
    ''' </summary>
    Private Shared ReadOnly ESCALERA As Escalon() = {
        New Escalon(3840, 80),
        New Escalon(2560, 70),
        New Escalon(2560, 50),
        New Escalon(1920, 60),
        New Escalon(1920, 45),
        New Escalon(1600, 40),
        New Escalon(1280, 35),
        New Escalon(1280, 28)
    }

#Region "Parámetros de medida"

    Private Const BUFFER_KB As Double = 128.0       ' KB que absorbe el búfer de envío tras una pausa
    Private Const MS_MINIMO_MEDIDA As Long = 80     ' envíos más cortos son ráfagas, no medidas
    Private Const GAP_REPOSO_MS As Integer = 200    ' pausa entre envíos que vacía el búfer
    Private Const PRESUPUESTO_MS As Double = 250.0  ' duración objetivo de un frame completo
    Private Const HOLGURA_SUBIR As Double = 0.8     ' sube sólo si el nivel superior cabe con holgura
    Private Const FACTOR_BAJAR As Double = 1.6      ' baja cuando el estimado supera el presupuesto por este factor
    Private Const ESPERA_SUBIR_MS As Integer = 2000 ' espera mínima entre subidas con medida
    Private Const ESPERA_SONDA_MS As Integer = 4000 ' sin medida, sube un nivel como mucho cada 4 s
    Private Const MEDIDA_CADUCA_MS As Integer = 10000 ' una medida más vieja ya no cuenta
    Private Const MAX_BAJADA As Integer = 2         ' niveles que se bajan como mucho de una vez
    Private Const COTA_BAJADA_MUESTRA As Double = 0.6 ' una muestra no hunde el caudal por debajo de esta fracción

#End Region

#Region "Sonda H.264"

    Public Const KBPS_H264_INICIAL As Integer = 2000
    Private Const FACTOR_H264 As Double = 6.4       ' KB/s medidos -> kbit/s para la codificadora
    Private Const PASO_SONDA_H264 As Double = 1.2   ' cada paso de la sonda sube el caudal un 20 %

    ' Cuándo dio la sonda su último paso
    Private _tickSondaH264 As Integer = 0
    Private _esperaSondaH264 As Integer = ESPERA_SONDA_MS
    Private Const ESPERA_SONDA_MAX_MS As Integer = 60000
    Private Const SONDA_CONFIRMADA As Double = 0.9
    Private _kbpsDeSonda As Boolean = False
    Private _kbpsAntesDeSonda As Double = 0
    Private _ultimaMuestra As Double = 0
    Private Const TOLERANCIA_COHERENCIA As Double = 0.7
    Private Const VENTANA_COHERENCIA_MS As Integer = 60000

#End Region

#Region "Estado"

    Private _escalon As Integer = ESCALON_INICIAL
    Private _kbps As Double = 0 ' 0 = sin medir
    Private _kbPorMpx As Double = 75.0 ' KB estimados por megapíxel
    Private _screenW As Integer = 1920
    Private _screenH As Integer = 1080

    ' Cuándo terminó el último envío
    Private _tickFinUltimoEnvio As Integer = 0
    Private _tickUltimoCambio As Integer = 0
    Private _tickUltimaMedida As Integer = 0
    Private ReadOnly _lock As New Object()

#End Region

#Region "Lectura"

    Public ReadOnly Property Quality As Integer
        Get
            SyncLock _lock
                Return ESCALERA(_escalon).Calidad
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property AnchoMaximo As Integer
        Get
            SyncLock _lock
                Return ESCALERA(_escalon).Ancho
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Nivel As String
        Get
            SyncLock _lock
                Return $"{_escalon + 1}/{ESCALERA.Length}"
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Guarda la resolución de la pantalla.
    ''' </summary>
    Public Sub Pantalla(sw As Integer, sh As Integer)
        SyncLock _lock
            ' Non-positive sizes are ignored and the previous ones kept; EstKB divides by
            ' _screenW, so it must stay above 0.
            If sw > 0 AndAlso sh > 0 Then _screenW = sw : _screenH = sh
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calidad más alta que la del nivel actual con la que un frame completo
    ''' tardaría como mucho 400 ms con el caudal medido; 0 si ninguna cabe.
    ''' </summary>
    Public Function QRefinado() As Integer
        SyncLock _lock
            If _kbps <= 0 Then Return 0
            ' Cost per unit of FQ at the current width; other qualities are assumed to scale
            ' linearly with FQ. Example: 155.5 KB at q45 and 500 KB/s gives q55 (186.6 KB, 373
            ' ms).
            Dim densidad As Double = EstKB(_escalon) / FQ(ESCALERA(_escalon).Calidad)
            ' Tried from highest down, so the first one that fits is the highest.
            For Each q As Integer In {85, 75, 65, 55}
                If q > ESCALERA(_escalon).Calidad AndAlso densidad * FQ(q) * 1000.0 / _kbps <= 400.0 Then Return q
            Next
            Return 0
        End SyncLock
    End Function

#End Region

#Region "Medición"

    ''' <summary>
    ''' Registra un envío.
    '''
    '''   bytes       Bytes JPEG del envío
    '''   ms          Duración del envío
    '''   esCompleto  Frame completo o incremental
    '''   esRefinado  Frame de refinado de calidad
    ''' </summary>
    Public Sub RecordSend(bytes As Integer, ms As Long,
                          esCompleto As Boolean, esRefinado As Boolean,
                          frameW As Integer, frameH As Integer)
        SyncLock _lock
            Dim ahora As Integer = Environment.TickCount
            Dim kb As Double = bytes / 1024.0

            ' Primer envío o envío tras una pausa: el búfer vacío absorbe el arranque
            Dim trasPausa As Boolean = (_tickFinUltimoEnvio = 0) OrElse
                MsDesdeTick(_tickFinUltimoEnvio) - ms > GAP_REPOSO_MS

            _tickFinUltimoEnvio = ahora

            ' After a pause the first 128 KB go into the buffer, not the link, so a 100 KB send
            ' after a pause measures nothing.
            Dim kbMedibles As Double = kb - If(trasPausa, BUFFER_KB, 0.0)

            Dim esMedida As Boolean = kbMedibles > 16 AndAlso ms >= MS_MINIMO_MEDIDA

            If kbMedibles > 16 Then
                If ms >= MS_MINIMO_MEDIDA Then
                    Dim caudal As Double = kbMedibles * 1000.0 / ms
                    Dim muestra As Double = caudal
                    ' La sonda subió el caudal y el enlace no lo confirma
                    Dim sondaFallida As Boolean = _kbpsDeSonda AndAlso caudal < _kbps * SONDA_CONFIRMADA
                    ' A failed probe only cuts the rate if the sample matches the previous one or
                    ' stays above 60 % of the pre-probe rate; otherwise it is blended like any
                    ' other sample.
                    Dim fiable As Boolean = MedidaCoherente(caudal, ahora) OrElse caudal >= _kbpsAntesDeSonda * COTA_BAJADA_MUESTRA
                    If sondaFallida AndAlso fiable Then
                        Dim previo As Double = _kbps
                        ' The floor is 60 % of the pre-probe rate. The probe wait doubles up to 60
                        ' s: 4, 8, 16, 32, 60.
                        _kbps = Math.Max(caudal, _kbpsAntesDeSonda * COTA_BAJADA_MUESTRA)
                        _esperaSondaH264 = Math.Min(ESPERA_SONDA_MAX_MS, _esperaSondaH264 * 2)
                        DiagLog.Write($"[Calidad] La sonda subio a {previo * FACTOR_H264:F0} kbit/s y el enlace " +
                                      $"midio {caudal * FACTOR_H264:F0}: se queda en {_kbps * FACTOR_H264:F0}; " +
                                      $"la sonda espera ahora {_esperaSondaH264 \ 1000} s entre pasos.")
                    Else
                        If _kbpsDeSonda AndAlso Not sondaFallida Then _esperaSondaH264 = ESPERA_SONDA_MS
                        ' Flooring at 60 % limits one slow sample: at 1000 KB/s a 200 KB/s sample
                        ' gives 0.7 × 1000 + 0.3 × 600 = 880.
                        If _kbps > 0 Then caudal = Math.Max(caudal, _kbps * COTA_BAJADA_MUESTRA)
                        _kbps = If(_kbps = 0, caudal, _kbps * 0.7 + caudal * 0.3)
                    End If
                    ' Stores the raw sample, before flooring, for the coherence check.
                    _ultimaMuestra = muestra
                    _kbpsDeSonda = False
                    _tickUltimaMedida = ahora
                    ' Any real measurement ends the probe and restarts its timer.
                    _tickSondaH264 = ahora
                Else
                    ' Ráfaga inferior a la duración mínima
                    Dim caudal As Double = kbMedibles * 1000.0 / MS_MINIMO_MEDIDA
                    If _kbps > 0 Then caudal = Math.Min(caudal, _kbps * 1.5)
                    If caudal > _kbps Then _kbps = caudal
                End If
            End If

            ' El coste por megapíxel sólo se saca de frames completos de rutina
            If esCompleto AndAlso Not esRefinado AndAlso frameW > 0 AndAlso frameH > 0 Then
                ' KB per megapixel normalized to q45 by FQ, using the quality of the level in
                ' force, so this must run before the level changes. Example: 200 KB at 1920×1080
                ' q60 gives 200 / 2.07 / 1.2 = 80.4.
                Dim muestra As Double = kb / ((CDbl(frameW) * CDbl(frameH)) / 1000000.0) / FQ(ESCALERA(_escalon).Calidad)
                _kbPorMpx = _kbPorMpx * 0.7 + muestra * 0.3
            End If

            Dim antes As Integer = _escalon

            ' - Con medida reciente: bajar si el frame completo estimado no cabe
            '   o si un envío tardó más de 600 ms; subir si el nivel superior cabe con holgura.
            ' - Sin medida: subir un nivel con cada frame completo, como mucho cada 4 s.
            If _kbps > 0 AndAlso MsDesdeTick(_tickUltimaMedida) < MEDIDA_CADUCA_MS Then
                ' Estimated ms for a full frame at the current level. It goes down above 400 ms
                ' (250 × 1.6) and up only if the level above fits in 200 ms; the gap between them
                ' avoids oscillation.
                Dim estPrevio As Double = EstKB(_escalon) * 1000.0 / _kbps
                If (esMedida AndAlso estPrevio > PRESUPUESTO_MS * FACTOR_BAJAR) OrElse
                   (ms > 600 AndAlso MsDesdeTick(_tickUltimoCambio) > 1000) Then
                    ' Bajar: saltar los niveles que hagan falta, como mucho dos
                    Dim nuevo As Integer = _escalon + 1
                    ' Stops at the first level that fits in 250 ms, at two levels down, or at the
                    ' last level.
                    While nuevo < ESCALERA.Length - 1 AndAlso
                          EstKB(nuevo) * 1000.0 / _kbps > PRESUPUESTO_MS AndAlso
                          nuevo - _escalon < 2
                        nuevo += 1
                    End While
                    ' When already at the last level, nuevo runs past the end and this keeps the
                    ' level.
                    _escalon = Math.Min(ESCALERA.Length - 1, nuevo)
                ElseIf _escalon > 0 AndAlso
                    MsDesdeTick(_tickUltimoCambio) >= ESPERA_SUBIR_MS AndAlso
                    EstKB(_escalon - 1) * 1000.0 / _kbps <= HOLGURA_SUBIR * PRESUPUESTO_MS Then
                    ' Subir un nivel
                    _escalon -= 1
                End If
            ElseIf esCompleto AndAlso Not esRefinado AndAlso _escalon > 0 AndAlso
                   MsDesdeTick(_tickUltimoCambio) >= ESPERA_SONDA_MS Then
                ' Without a recent measurement, only routine full frames step up, one level per 4
                ' s.
                _escalon -= 1
            End If

            If _escalon <> antes Then
                ' Both the wait to climb and the wait after a change count from here.
                _tickUltimoCambio = ahora
                Dim elegido As Escalon = ESCALERA(_escalon)
                DiagLog.Write($"[Calidad] {kb:F0} KB en {ms} ms, caudal {_kbps:F0} KB/s, " +
                              $"completo estimado {EstKB(_escalon):F0} KB -> nivel {_escalon + 1}/{ESCALERA.Length} " +
                              $"({elegido.Ancho} px, q{elegido.Calidad})")
            End If
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' Caudal, en kbit/s, que debe ponerse en la codificadora H.264.
    ''' Retorna 0 mientras no hay medición (el servidor usa entonces su base).
    ''' Sin medida reciente, la sonda sube el caudal paso a paso hasta el inicial.
    ''' </summary>
    Public Function KbpsParaH264() As Integer
        SyncLock _lock
            ' Stays 0 until a send has set a rate.
            If _kbps <= 0 Then Return 0

            Dim ahora As Integer = Environment.TickCount

            ' The probe runs only when no measurement is younger than 10 s.
            If _tickUltimaMedida = 0 OrElse Transcurrido(ahora, _tickUltimaMedida) >= MEDIDA_CADUCA_MS Then
                ' 2000 / 6.4 = 312.5 KB/s; the probe never goes above this.
                Dim techo As Double = KBPS_H264_INICIAL / FACTOR_H264
                If _kbps < techo Then
                    If _tickSondaH264 = 0 OrElse Transcurrido(ahora, _tickSondaH264) >= _esperaSondaH264 Then
                        ' Kept only on the first step, so a failed probe falls back against the
                        ' rate from before the whole probe.
                        If Not _kbpsDeSonda Then _kbpsAntesDeSonda = _kbps
                        _kbpsDeSonda = True
                        ' Each call may take one step: 200, 240, 288, 312.5 KB/s. The pace follows
                        ' the calls but is never faster than the wait.
                        _kbps = Math.Min(techo, _kbps * PASO_SONDA_H264)
                        _tickSondaH264 = ahora
                    End If
                End If
            End If

            ' The result is always within 300–6000 kbit/s; 30 KB/s × 6.4 = 192 returns 300.
            Return CInt(Math.Max(300.0, Math.Min(6000.0, _kbps * FACTOR_H264)))
        End SyncLock
    End Function

    ''' <summary>
    ''' Vuelve a la resolución inicial. Se llama al iniciar una sesión de
    ''' captura, para que las decisiones no arrastren el caudal y las
    ''' medidas de una conexión anterior que pudo cambiar de condiciones.
    ''' </summary>
    Public Sub Reset()
        SyncLock _lock
            ' Every tick goes back to 0, which the checks read as never.
            _escalon = ESCALON_INICIAL
            _kbps = 0
            _kbPorMpx = 75.0
            _tickFinUltimoEnvio = 0
            _tickUltimoCambio = 0
            _tickUltimaMedida = 0
            _tickSondaH264 = 0
            _esperaSondaH264 = ESPERA_SONDA_MS
            _kbpsDeSonda = False
            _kbpsAntesDeSonda = 0
            _ultimaMuestra = 0
        End SyncLock
    End Sub

    ''' <summary>
    ''' Una muestra es coherente si se parece a la anterior, tomada hace menos de un minuto.
    ''' </summary>
    Private Function MedidaCoherente(muestra As Double, ahora As Integer) As Boolean
        ' The caller holds the lock. This runs before the new measurement time is stored, so it
        ' compares against the previous sample.
        If _ultimaMuestra <= 0 OrElse _tickUltimaMedida = 0 Then Return False
        If Transcurrido(ahora, _tickUltimaMedida) > VENTANA_COHERENCIA_MS Then Return False
        Dim menor As Double = Math.Min(muestra, _ultimaMuestra)
        Dim mayor As Double = Math.Max(muestra, _ultimaMuestra)
        ' Coherent when the smaller is at least 70 % of the larger: 500 and 360 pass, 500 and 340
        ' do not.
        Return menor >= mayor * TOLERANCIA_COHERENCIA
    End Function

    Public ReadOnly Property KbpsEsDeSonda As Boolean
        Get
            SyncLock _lock
                Return _kbpsDeSonda
            End SyncLock
        End Get
    End Property

#Region "Auxiliares"

    ''' <summary>
    ''' Signed difference that survives TickCount wrapping: antes 2147483600 and ahora -2147483600
    ''' give 96.
    ''' </summary>
    Private Shared Function Transcurrido(ahora As Integer, antes As Integer) As Long
        Dim d As Long = CLng(ahora) - CLng(antes)
        If d < Integer.MinValue Then d += 4294967296L
        If d > Integer.MaxValue Then d -= 4294967296L
        Return d
    End Function

    ''' <summary>
    ''' Always 0 or more; across a wrap it adds 2^32, so the same ticks give 96.
    ''' </summary>
    Private Shared Function MsDesdeTick(tick As Integer) As Long
        Dim d As Long = CLng(Environment.TickCount) - CLng(tick)
        If d < 0 Then d += 4294967296L
        Return d
    End Function

    ''' <summary>
    ''' Size factor relative to q45 = 1.0. It never decreases as q rises, so higher quality never
    ''' estimates smaller.
    ''' </summary>
    Private Shared Function FQ(q As Integer) As Double
        If q <= 20 Then Return 65.0 / 100
        If q <= 28 Then Return 75.0 / 100
        If q <= 35 Then Return 85.0 / 100
        If q <= 40 Then Return 92.0 / 100
        If q <= 45 Then Return 100.0 / 100
        If q <= 50 Then Return 106.0 / 100
        If q <= 60 Then Return 120.0 / 100
        If q <= 70 Then Return 136.0 / 100
        If q <= 75 Then Return 144.0 / 100
        If q <= 80 Then Return 160.0 / 100
        Return 185.0 / 100
    End Function

    ''' <summary>
    ''' Width is capped at the screen width and height kept in proportion, so it never upscales. At
    ''' 1920×1080, level 4 gives 75 × 2.07 × 1.0 = 155.5 KB.
    ''' </summary>
    Private Function EstKB(i As Integer) As Double
        Dim w As Integer = Math.Min(ESCALERA(i).Ancho, _screenW)
        Dim h As Double = _screenH * (CDbl(w) / _screenW)
        Return _kbPorMpx * (w * h / 1000000.0) * FQ(ESCALERA(i).Calidad)
    End Function

#End Region

End Class

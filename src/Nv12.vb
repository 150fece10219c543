''' <summary>
''' Only Shared members. The private constructor prevents instances.
''' </summary>
Public NotInheritable Class Nv12

    '-----------------------------------------------------------------------
    '
    ' Conversión BGRA -> NV12 (BT.601, rango limitado).
    '
    ' Destino = un único bufer contiguo: el plano Y seguido del plano UV.
    '
    ' Tamaño = ancho * alto + ((ancho + 1) \ 2) * 2 * ((alto + 1) \ 2).
    '
    ' Plano Y, una muestra por píxel:
    '   NIVEL_Y = (66*R + 129*G + 25*B + 128) >> 8 + 16
    '
    ' Plano UV, submuestreado 2x2: por cada bloque suma las cuatro
    ' muestras del bgra y luego computa
    '   UV_U = (-38*R - 74*G + 112*B + 512) >> 10 + 128
    '   UV_V = (112*R - 94*G -  18*B + 512) >> 10 + 128
    ' sobre las sumas sin normalizar (cada una es cuatro veces el
    ' promedio, de donde el >> 10 = >> 8 normalizador y >> 2 del
    ' promedio); los octetos van intercalados U,V en bytes consecutivos
    ' del renglón UV.
    '
    ' Renglón y columna impares extremos: su bloque se completa repitiendo
    ' sus propias muestras.
    '-----------------------------------------------------------------------

    ' Redondeo (128) más el desfase de Y (16 << 8).
    Private Const REDONDEO_Y As Integer = 4224
    ' Redondeo (512) más el desfase de UV (128 << 10).
    Private Const REDONDEO_UV As Integer = 131584

    '8 barras: blanco, amarillo, cian, verde, magenta, rojo, azul, negro.
    Private Shared ReadOnly BARRAS_R As Byte() = {255, 255, 0, 0, 255, 255, 0, 0}

    Private Shared ReadOnly BARRAS_G() As Byte = {255, 255, 255, 255, 0, 0, 0, 0}

    Private Shared ReadOnly BARRAS_B() As Byte = {255, 0, 255, 0, 255, 0, 255, 0}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' For example, 5x3 gives 15 luma bytes plus 3*2*2=12 UV bytes, 27 in total.
    ''' </summary>
    Public Shared Function TamanoNv12(ancho As Integer, alto As Integer) As Integer
        If ancho <= 0 OrElse alto <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(ancho) & "/" & NameOf(alto), "Las dimensiones deben ser positivas")
        Return ancho * alto + ((ancho + 1) \ 2) * 2 * ((alto + 1) \ 2)
    End Function

    Public Shared Sub Convertir(bgra() As Byte, stride As Integer, ancho As Integer, alto As Integer, destino() As Byte)
        If bgra Is Nothing Then Throw New ArgumentNullException(NameOf(bgra))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If ancho <= 0 OrElse alto <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(ancho) & "/" & NameOf(alto), "Las dimensiones deben ser positivas")
        If stride < ancho * 4 Then Throw New ArgumentException("El stride (" & stride & ") es menor que ancho*4 (" & ancho * 4 & ")")
        ' Computed as Long so that alto*stride cannot overflow Integer. The last row only needs
        ' ancho*4 bytes, not a full stride. For example, alto=2, stride=4000 and ancho=900 give
        ' 4000+3600=7600.
        Dim finBgra As Long = CLng(alto - 1) * stride + ancho * 4L
        If bgra.Length < finBgra Then Throw New ArgumentException("bgra tiene " & bgra.Length & " bytes y hacen falta " & finBgra)
        If destino.Length < TamanoNv12(ancho, alto) Then Throw New ArgumentException("destino tiene " & destino.Length & " bytes y hacen falta " & TamanoNv12(ancho, alto))

        ' Ancho y alto pares, renglón del plano UV y base del plano UV en destino.
        Dim anchoPar As Integer = ancho And (-2)
        ' alto rounded down to even. The odd last row, if any, is handled after the chunks.
        Dim altoPar As Integer = alto And (-2)
        ' UV row length in bytes is ceil(ancho/2) pairs of U,V. For example, ancho=5 gives 6.
        Dim strideUV As Integer = ((ancho + 1) >> 1) << 1
        Dim baseUV As Integer = ancho * alto

        ' Reparto de los pares de renglones en tramos, unos cuatro por
        ' procesador y al menos cuatro pares por tramo.
        Dim pares As Integer = altoPar \ 2
        ' With 1080 rows (540 pairs) and 8 processors, the divisor is 32. That gives
        ' (540+31)\32=17 pairs per chunk, and numTramos=(540+16)\17=32.
        Dim paresPorTramo As Integer = Math.Max(4, (pares + Environment.ProcessorCount * 4 - 1) \ (Environment.ProcessorCount * 4))
        Dim numTramos As Integer = (pares + paresPorTramo - 1) \ paresPorTramo

        ' With a single chunk or a single processor, everything runs on the calling thread.
        If numTramos <= 1 OrElse Environment.ProcessorCount <= 1 Then
            ConvertirTramo(bgra, stride, ancho, destino, anchoPar, strideUV, baseUV, 0, altoPar)
        Else
            Parallel.For(0, numTramos, Sub(tramo As Integer)
                                             ' yDesde is always even and chunks never overlap.
                                             ' Each chunk writes only its own Y rows and UV rows
                                             ' (renglon>>1), so no locking is needed.
                                             Dim yDesde As Integer = tramo * paresPorTramo * 2
                                             Dim yHasta As Integer = Math.Min(altoPar, yDesde + paresPorTramo * 2)
                                             ConvertirTramo(bgra, stride, ancho, destino, anchoPar, strideUV, baseUV, yDesde, yHasta)
                                         End Sub)
        End If

        ' Renglón impar extremo: su bloque UV se forma con sus propias
        ' muestras repetidas.
        If altoPar < alto Then
            ' This runs after the chunks finish. It touches only row altoPar and the last UV row,
            ' which no chunk writes.
            Dim origenY As Integer = altoPar * stride
            Dim destinoY As Integer = altoPar * ancho
            Dim destinoUV As Integer = baseUV + (altoPar >> 1) * strideUV
            Dim fin As Integer = origenY + anchoPar * 4
            Do While origenY < fin
                Dim bA As Integer = bgra(origenY)
                Dim gA As Integer = bgra(origenY + 1)
                Dim rA As Integer = bgra(origenY + 2)
                Dim bB As Integer = bgra(origenY + 4)
                Dim gB As Integer = bgra(origenY + 5)
                Dim rB As Integer = bgra(origenY + 6)
                ' With R=G=B=255, (220*255+4224)>>8 gives 235. Black gives 4224>>8=16. Y always
                ' stays in 16..235.
                destino(destinoY) = CByte((66 * rA + 129 * gA + 25 * bA + REDONDEO_Y) >> 8)
                destino(destinoY + 1) = CByte((66 * rB + 129 * gB + 25 * bB + REDONDEO_Y) >> 8)
                ' Two samples doubled give the same scale as a four-sample sum, so the shared >>10
                ' still applies. For example, R=200 in both gives sumaR=800=4*200.
                Dim sumaR As Integer = (rA + rB) << 1
                Dim sumaG As Integer = (gA + gB) << 1
                Dim sumaB As Integer = (bA + bB) << 1
                ' The sums reach at most 1020, so U and V fall in 16..240. The shifted value is
                ' never negative, because the lowest case is -112*1020+131584=17344. CByte
                ' therefore never overflows.
                destino(destinoUV) = CByte((-38 * sumaR - 74 * sumaG + 112 * sumaB + REDONDEO_UV) >> 10)
                destino(destinoUV + 1) = CByte((112 * sumaR - 94 * sumaG - 18 * sumaB + REDONDEO_UV) >> 10)
                origenY += 8
                destinoY += 2
                destinoUV += 2
            Loop
            If anchoPar < ancho Then
                '  Columna impar: una muestra repetida de UV, el mismo color.
                Dim bA As Integer = bgra(origenY)
                Dim gA As Integer = bgra(origenY + 1)
                Dim rA As Integer = bgra(origenY + 2)
                destino(destinoY) = CByte((66 * rA + 129 * gA + 25 * bA + REDONDEO_Y) >> 8)
                ' A lone pixel is its own 2x2 block, so its samples count four times.
                Dim sumaR As Integer = (rA << 2)
                Dim sumaG As Integer = (gA << 2)
                Dim sumaB As Integer = (bA << 2)
                destino(destinoUV) = CByte((-38 * sumaR - 74 * sumaG + 112 * sumaB + REDONDEO_UV) >> 10)
                destino(destinoUV + 1) = CByte((112 * sumaR - 94 * sumaG - 18 * sumaB + REDONDEO_UV) >> 10)
            End If
        End If

    End Sub

    Private Shared Sub ConvertirTramo(bgra() As Byte, stride As Integer, ancho As Integer, destino() As Byte,
                                      anchoPar As Integer, strideUV As Integer, baseUV As Integer,
                                      yDesde As Integer, yHasta As Integer)
        ' Bloque 2x2 = 2 muestras seguidas por renglón, en cada uno de los
        ' 2 renglones del par.
        For renglon As Integer = yDesde To yHasta - 1 Step 2
            Dim origenR1 As Integer = renglon * stride
            Dim origenR2 As Integer = origenR1 + stride
            Dim destinoR1 As Integer = renglon * ancho
            Dim destinoR2 As Integer = destinoR1 + ancho
            Dim destinoUV As Integer = baseUV + (renglon >> 1) * strideUV
            Dim fin As Integer = origenR1 + anchoPar * 4

            Do While origenR1 < fin
                Dim bA As Integer = bgra(origenR1)
                Dim gA As Integer = bgra(origenR1 + 1)
                Dim rA As Integer = bgra(origenR1 + 2)
                Dim bB As Integer = bgra(origenR1 + 4)
                Dim gB As Integer = bgra(origenR1 + 5)
                Dim rB As Integer = bgra(origenR1 + 6)
                Dim bC As Integer = bgra(origenR2)
                Dim gC As Integer = bgra(origenR2 + 1)
                Dim rC As Integer = bgra(origenR2 + 2)
                Dim bD As Integer = bgra(origenR2 + 4)
                Dim gD As Integer = bgra(origenR2 + 5)
                Dim rD As Integer = bgra(origenR2 + 6)

                destino(destinoR1) = CByte((66 * rA + 129 * gA + 25 * bA + REDONDEO_Y) >> 8)
                destino(destinoR1 + 1) = CByte((66 * rB + 129 * gB + 25 * bB + REDONDEO_Y) >> 8)
                destino(destinoR2) = CByte((66 * rC + 129 * gC + 25 * bC + REDONDEO_Y) >> 8)
                destino(destinoR2 + 1) = CByte((66 * rD + 129 * gD + 25 * bD + REDONDEO_Y) >> 8)

                ' sumaR adds the R bytes (offset 2), sumaG the G bytes and sumaB the B bytes. The
                ' alpha byte at offset 3 is never read.
                Dim sumaR As Integer = rA + rB + rC + rD
                Dim sumaG As Integer = gA + gB + gC + gD
                Dim sumaB As Integer = bA + bB + bC + bD
                destino(destinoUV) = CByte((-38 * sumaR - 74 * sumaG + 112 * sumaB + REDONDEO_UV) >> 10)
                destino(destinoUV + 1) = CByte((112 * sumaR - 94 * sumaG - 18 * sumaB + REDONDEO_UV) >> 10)

                origenR1 += 8
                origenR2 += 8
                destinoR1 += 2
                destinoR2 += 2
                destinoUV += 2
            Loop

            ' After the loop, origenR1 and origenR2 already point at the last pixel of each row.
            If anchoPar < ancho Then
                '  Columna impar: dos muestras Y (su renglón y su pareja)
                ' repiten el mismo color y, de un píxel, son su propio bloque.
                Dim bA As Integer = bgra(origenR1)
                Dim gA As Integer = bgra(origenR1 + 1)
                Dim rA As Integer = bgra(origenR1 + 2)
                Dim bB As Integer = bgra(origenR2)
                Dim gB As Integer = bgra(origenR2 + 1)
                Dim rB As Integer = bgra(origenR2 + 2)
                destino(destinoR1) = CByte((66 * rA + 129 * gA + 25 * bA + REDONDEO_Y) >> 8)
                destino(destinoR2) = CByte((66 * rB + 129 * gB + 25 * bB + REDONDEO_Y) >> 8)
                Dim sumaR As Integer = (rA + rB) << 1
                Dim sumaG As Integer = (gA + gB) << 1
                Dim sumaB As Integer = (bA + bB) << 1
                destino(destinoUV) = CByte((-38 * sumaR - 74 * sumaG + 112 * sumaB + REDONDEO_UV) >> 10)
                destino(destinoUV + 1) = CByte((112 * sumaR - 94 * sumaG - 18 * sumaB + REDONDEO_UV) >> 10)
            End If
        Next
    End Sub

    ' Patrón de prueba determinista en función del cuadro t: barras de
    ' color que se desplazan, un cuadrado que se mueve, un ajedrez que
    ' alterna en cada cuadro y los 16 bits bajos de t.
    Public Shared Sub PatronDePrueba(bgra() As Byte, ancho As Integer, alto As Integer, t As Integer)
        If bgra Is Nothing Then Throw New ArgumentNullException(NameOf(bgra))
        If ancho <= 0 OrElse alto <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(ancho) & "/" & NameOf(alto), "Las dimensiones deben ser positivas")
        Dim stride As Integer = ancho * 4
        If bgra.Length < stride * alto Then Throw New ArgumentException("bgra necesita ancho*alto*4 = " & stride * alto & " bytes y tiene " & bgra.Length)

        ' Reduce t a un valor no negativo menor que un millón.
        t = t Mod 1000000
        If t < 0 Then t += 1000000

        '8 barras en el primer renglón, desplazadas con el tiempo.
        Dim anchoBarra As Integer = ancho \ 8
        If anchoBarra < 1 Then anchoBarra = 1
        Dim desplazamiento As Integer = (t * 2) Mod ancho
        Dim p As Integer = 0
        For x As Integer = 0 To ancho - 1
            Dim columna As Integer = x + desplazamiento
            If columna >= ancho Then columna -= ancho
            Dim color As Integer = columna \ anchoBarra
            ' When ancho is not a multiple of 8, the leftover columns would give indices above 7.
            ' For example, ancho=10 gives columns 8 and 9.
            If color > 7 Then color = 7
            bgra(p) = BARRAS_B(color)
            bgra(p + 1) = BARRAS_G(color)
            bgra(p + 2) = BARRAS_R(color)
            bgra(p + 3) = 255
            p += 4
        Next
        ' El resto de la imagen copia el primer renglón.
        For renglon As Integer = 1 To alto - 1
            ' Row 0 must be complete before this loop. Every other row is a copy of it.
            System.Buffer.BlockCopy(bgra, 0, bgra, renglon * stride, stride)
        Next

        ' Cuadrado naranja con borde oscuro que se mueve con el tiempo.
        Dim anchoCaja As Integer = ancho \ 6
        If anchoCaja < 4 Then anchoCaja = 4
        If anchoCaja > ancho Then anchoCaja = ancho
        Dim altoCaja As Integer = alto \ 6
        If altoCaja < 4 Then altoCaja = 4
        If altoCaja > alto Then altoCaja = alto
        ' cajaX runs from -anchoCaja to ancho-1, so the square enters from the left edge. For
        ' example, ancho=600 and anchoCaja=100 give -100..599. cx0 and cx1 clip it to the image.
        Dim cajaX As Integer = (t * 5) Mod (ancho + anchoCaja) - anchoCaja
        Dim cajaY As Integer = 0
        Dim rango As Integer = alto - altoCaja
        If rango > 0 Then
            Dim v As Integer = (t * 3) Mod (2 * rango)
            ' This is a triangle wave that bounces between 0 and rango. For example, rango=100
            ' gives v=150, which maps to 50.
            cajaY = If(v <= rango, v, 2 * rango - v)
        End If
        Dim cx0 As Integer = If(cajaX < 0, 0, cajaX)
        Dim cx1 As Integer = If(cajaX + anchoCaja > ancho, ancho, cajaX + anchoCaja)
        ' cajaY never exceeds rango, so the last row stays inside the image.
        For y As Integer = cajaY To cajaY + altoCaja - 1
            Dim borde As Boolean = (y - cajaY < 2) OrElse (cajaY + altoCaja - 1 - y < 2)
            Dim r As Integer = y * stride + cx0 * 4
            For x As Integer = cx0 To cx1 - 1
                ' Tests against cajaX, not cx0, so a side clipped by the image edge shows no
                ' border.
                If borde OrElse (x - cajaX < 2) OrElse (cajaX + anchoCaja - 1 - x < 2) Then
                    bgra(r) = 32
                    bgra(r + 1) = 32
                    bgra(r + 2) = 32
                Else
                    ' Naranja RGB.
                    bgra(r) = 0
                    bgra(r + 1) = 140
                    bgra(r + 2) = 255
                End If
                bgra(r + 3) = 255
                r += 4
            Next
        Next

        ' Ajedrez de píxeles 1x1 en el último cuarto, alterna en cada cuadro.
        Dim inicioAjedrez As Integer = alto * 3 \ 4
        ' Below 12 rows altoAjedrez is 0 and no checkerboard is drawn. For example, alto=480 covers
        ' rows 360..399.
        Dim altoAjedrez As Integer = alto \ 12
        Dim finAjedrez As Integer = inicioAjedrez + altoAjedrez
        If finAjedrez > alto Then finAjedrez = alto
        For y As Integer = inicioAjedrez To finAjedrez - 1
            Dim r As Integer = y * stride
            ' The phase flips per row and per frame, so each pixel alternates between frames.
            Dim fase As Integer = (y + t) And 1
            For x As Integer = 0 To ancho - 1
                Dim b As Byte = If(((x And 1) Xor fase) = 0, CByte(255), CByte(0))
                bgra(r) = b
                bgra(r + 1) = b
                bgra(r + 2) = b
                bgra(r + 3) = 255
                r += 4
            Next
        Next

        ' 16 cuadros con los bits de t (blanco = 1, gris = 0).
        If ancho >= 144 AndAlso alto >= 10 Then
            For bit As Integer = 0 To 15
                Dim g As Byte = If(CBool((t >> (15 - bit)) And 1), CByte(255), CByte(80))
                Dim x0 As Integer = 1 + bit * 9
                For y As Integer = 1 To 8
                    Dim r As Integer = y * stride + x0 * 4
                    For x As Integer = 0 To 7
                        bgra(r) = g
                        bgra(r + 1) = g
                        bgra(r + 2) = g
                        bgra(r + 3) = 255
                        r += 4
                    Next
                Next
            Next
        End If

    End Sub

    ' PSNR entre dos buferes completos de igual tamaño.
    Public Shared Function Psnr(a() As Byte, b() As Byte) As Double
        If a Is Nothing Then Throw New ArgumentNullException(NameOf(a))
        If b Is Nothing Then Throw New ArgumentNullException(NameOf(b))
        If a.Length <> b.Length Then Throw New ArgumentException("Los buferes miden distinto: " & a.Length & " y " & b.Length)
        Return Psnr(a, b, 0, a.Length)
    End Function

    ' PSNR de un tramo de dos buferes; infinito si son idénticos.
    Public Shared Function Psnr(a() As Byte, b() As Byte, desde As Integer, longitud As Integer) As Double
        If a Is Nothing Then Throw New ArgumentNullException(NameOf(a))
        If b Is Nothing Then Throw New ArgumentNullException(NameOf(b))
        If desde < 0 OrElse longitud <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(desde) & "/" & NameOf(longitud))
        If a.Length < desde + longitud OrElse b.Length < desde + longitud Then
            Throw New ArgumentException("El tramo se sale de los buferes")
        End If

        Dim suma As Long = 0
        For i As Integer = desde To desde + longitud - 1
            ' d is in -255..255, so d*d fits in Integer. The running sum is Long because many
            ' samples would overflow Integer.
            Dim d As Integer = CInt(a(i)) - b(i)
            suma += d * d
        Next

        ' This avoids dividing by a zero mean squared error.
        If suma = 0 Then Return Double.PositiveInfinity
        ' 65025 is 255 squared, the peak. An MSE of 1 gives about 48.13 dB.
        Return 10 * Math.Log10(65025 / (CDbl(suma) / longitud))
    End Function

End Class

' Tests Nv12: the BGRA-to-NV12 conversion with its size and buffer checks, the test pattern and
' PSNR. The layout assumed throughout is a full Y plane of width by height bytes. It is followed
' by interleaved U,V pairs at half resolution, rounded up, so TamanoNv12(5,3) = 15 + 3 pairs*2*2
' rows = 27.
Imports Xunit

Public Class Nv12Tests

    <Fact>
    Public Sub ConvertirDaLosValoresBT601DeRangoLimitado()
        ' 6x2: un bloque blanco, uno negro y uno rojo.
        Dim bgra(6 * 2 * 4 - 1) As Byte
        For p = 0 To bgra.Length - 1 Step 4
            Dim x = (p \ 4) Mod 6
            Dim v As Byte = If(x < 2, CByte(255), CByte(0))
            ' Columns 0-1 white, 2-3 black, 4-5 red; bytes go B, G, R, A with alpha left 0.
            bgra(p) = v : bgra(p + 1) = v : bgra(p + 2) = If(x >= 4, CByte(255), v)
        Next
        Dim nv(Nv12.TamanoNv12(6, 2) - 1) As Byte
        Nv12.Convertir(bgra, 24, 6, 2, nv)
        ' Y is 235/16/82 per block on both rows; the single chroma row holds U,V = 128,128 for
        ' white and black and 90,240 for red.
        Assert.Equal(New Byte() {235, 235, 16, 16, 82, 82, 235, 235, 16, 16, 82, 82, 128, 128, 128, 128, 90, 240}, nv)
    End Sub

    <Fact>
    Public Sub ImparesYStrideAnchoSeCompletanRepitiendoLaUltimaFilaYColumna()
        ' 3x3 con stride 16; la última fila no lleva relleno: 2*16+12 = 44 bytes bastan.
        Dim impar(43) As Byte, par(4 * 4 * 4 - 1) As Byte
        Call New Random(7).NextBytes(impar)
        For p = 0 To par.Length - 1 Step 4
            ' Each 4x4 pixel copies the odd image's pixel at row min(y,2) and column min(x,2),
            ' repeating its last row and column.
            Buffer.BlockCopy(impar, Math.Min(p \ 16, 2) * 16 + Math.Min((p \ 4) Mod 4, 2) * 4, par, p, 4)
        Next
        Dim nvImpar(Nv12.TamanoNv12(3, 3) - 1) As Byte, nvPar(Nv12.TamanoNv12(4, 4) - 1) As Byte
        Nv12.Convertir(impar, 16, 3, 3, nvImpar)
        Nv12.Convertir(par, 16, 4, 4, nvPar)
        For y = 0 To 2
            Assert.Equal(nvPar.Skip(y * 4).Take(3), nvImpar.Skip(y * 3).Take(3))
        Next
        ' Both chroma planes are 2x2 pairs (8 bytes), starting after 16 and 9 Y bytes.
        Assert.Equal(nvPar.Skip(16), nvImpar.Skip(9))
    End Sub

    <Fact>
    Public Sub ElCaminoParaleloDaLoMismoQueCadaParDeRenglonesPorSeparado()
        Const ANCHO = 150, ALTO = 40 ' 20 pares de renglones: varios tramos
        Dim bgra(ANCHO * ALTO * 4 - 1) As Byte
        Nv12.PatronDePrueba(bgra, ANCHO, ALTO, 12345)
        Dim todo(Nv12.TamanoNv12(ANCHO, ALTO) - 1) As Byte, dos(Nv12.TamanoNv12(ANCHO, 2) - 1) As Byte
        Nv12.Convertir(bgra, ANCHO * 4, ANCHO, ALTO, todo)
        For y = 0 To ALTO - 1 Step 2
            ' Converting each pair of rows alone gives the reference that the parallel whole-frame
            ' result must equal.
            Nv12.Convertir(bgra.Skip(y * ANCHO * 4).ToArray(), ANCHO * 4, ANCHO, 2, dos)
            Assert.Equal(dos.Take(2 * ANCHO), todo.Skip(y * ANCHO).Take(2 * ANCHO))
            ' A chroma row is 75 pairs, 150 bytes, stored after the 150*40 Y bytes.
            Assert.Equal(dos.Skip(2 * ANCHO), todo.Skip(ANCHO * ALTO + (y \ 2) * ANCHO).Take(ANCHO))
        Next
    End Sub

    <Fact>
    Public Sub RechazaBuferesCortosYTamanosMalos()
        Assert.Equal(27, Nv12.TamanoNv12(5, 3))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Nv12.TamanoNv12(0, 3))
        ' 17 bytes, exactly TamanoNv12(3,3) = 9 + 8.
        Dim destino(16) As Byte
        ' 43 bytes is one short of the 2*16+12 the source needs.
        Assert.Throws(Of ArgumentException)(Sub() Nv12.Convertir(New Byte(42) {}, 16, 3, 3, destino))
        Assert.Throws(Of ArgumentException)(Sub() Nv12.Convertir(New Byte(43) {}, 16, 3, 3, New Byte(15) {}))
        ' A stride of 11 is less than 3 pixels * 4 bytes.
        Assert.Throws(Of ArgumentException)(Sub() Nv12.Convertir(New Byte(43) {}, 11, 3, 3, destino))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Nv12.Convertir(New Byte(43) {}, 16, 3, -1, destino))
    End Sub

    <Fact>
    Public Sub PatronDePruebaDependeSoloDeTSeMueveYMarcaLosBitsDeT()
        Dim a(160 * 12 * 4 - 1) As Byte, b(a.Length - 1) As Byte, c(a.Length - 1) As Byte
        Nv12.PatronDePrueba(a, 160, 12, &H8001)
        Call New Random(3).NextBytes(b)
        ' The random fill shows every byte is rewritten; the test expects this negative t to give
        ' the very same image.
        Nv12.PatronDePrueba(b, 160, 12, &H8001 - 1000000) ' t negativo: el mismo cuadro
        Assert.Equal(a, b)
        Nv12.PatronDePrueba(c, 160, 12, &H8002)
        Assert.NotEqual(a.Take(160 * 4), c.Take(160 * 4)) ' la fila 0: las barras se desplazan
        ' 16 cuadros de 8x8 desde (1, 1), cada 9 px: blancos los bits 15 y 0 de t, grises los demás.
        For bit = 0 To 15
            ' Reads the blue byte at row 4, column 5+9*bit, inside square number bit; &H8001 sets
            ' only bits 15 and 0.
            Assert.Equal(If(bit = 0 OrElse bit = 15, 255, 80), CInt(a((4 * 160 + 5 + bit * 9) * 4)))
        Next
    End Sub

    <Fact>
    Public Sub PsnrInfinitoSiIgualesUnos48DbConMse1YElTramoSoloLeeSuTramo()
        Dim a As Byte() = {10, 20, 30, 40}, b As Byte() = {11, 19, 30, 40}
        Assert.Equal(Double.PositiveInfinity, Nv12.Psnr(a, CType(a.Clone(), Byte())))
        ' Differences of 1 and -1 give MSE 1, so PSNR = 10*log10(255²/1) ≈ 48.13 dB.
        Assert.Equal(48.13, Nv12.Psnr(a, b, 0, 2), 2)
        Assert.Equal(Double.PositiveInfinity, Nv12.Psnr(a, b, 2, 2))
        ' Offset 3 plus length 2 runs past the four bytes.
        Assert.Throws(Of ArgumentException)(Sub() Nv12.Psnr(a, b, 3, 2))
        Assert.Throws(Of ArgumentException)(Sub() Nv12.Psnr(a, New Byte(2) {}))
    End Sub

End Class

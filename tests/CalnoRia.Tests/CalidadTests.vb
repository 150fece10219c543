Imports System.Threading
Imports Xunit

''' <summary>QualityController. Los envíos se dan sin frame (0, 0): el coste por megapíxel queda en 75 KB.</summary>
Public Class CalidadTests

    <Fact>
    Public Sub LosEnviosLentosBajanComoMuchoDosEscalonesYResetVuelveAlInicial()
        Dim qc As New QualityController()
        Assert.Equal("5/8", qc.Nivel)
        ' 848 KB medibles en 10 s: no cabe ningún nivel, pero se bajan sólo dos.
        qc.RecordSend(1000000, 10000, False, False, 0, 0)
        Assert.Equal("7/8", qc.Nivel)
        Assert.Equal(1280, qc.AnchoMaximo)
        Assert.Equal(35, qc.Quality)

        qc.Reset()
        Assert.Equal("5/8", qc.Nivel)
        Assert.Equal(1920, qc.AnchoMaximo)
        Assert.Equal(45, qc.Quality)
        Assert.Equal(0, qc.KbpsParaH264())
    End Sub

    <Fact>
    Public Sub ConHolguraSubeUnSoloEscalonYSoloTrasLaEspera()
        Dim qc As New QualityController()
        qc.RecordSend(1000000, 10000, False, False, 0, 0)
        qc.RecordSend(10000000, 100, False, False, 0, 0)
        Assert.Equal("7/8", qc.Nivel)
        Thread.Sleep(2100)
        qc.RecordSend(10000000, 100, False, False, 0, 0)
        Assert.Equal("6/8", qc.Nivel)
    End Sub

    <Fact>
    Public Sub PantallaLimitaElAnchoEstimadoEIgnoraTamanosNoPositivos()
        Dim grande As New QualityController(), chica As New QualityController()
        chica.Pantalla(640, 360)
        chica.Pantalla(0, 100)
        ' 360 KB/s: un frame de 1920x1080 (155 KB) no cabe en 400 ms; uno de 640x360, con holgura.
        For Each qc In {grande, chica}
            qc.RecordSend(315392, 500, False, False, 0, 0)
        Next
        Assert.Equal("7/8", grande.Nivel)
        Assert.Equal("4/8", chica.Nivel)
    End Sub

    <Fact>
    Public Sub QRefinadoDaLaCalidadMasAltaQueCabeEn400ms()
        Dim qc As New QualityController()
        Assert.Equal(0, qc.QRefinado())
        ' 500 KB/s: a q55 el frame pesa 186,6 KB (373 ms); a q65, 211,5 KB (423 ms).
        qc.RecordSend(387072, 500, False, False, 0, 0)
        Assert.Equal("5/8", qc.Nivel)
        Assert.Equal(55, qc.QRefinado())
    End Sub

    <Fact>
    Public Sub KbpsParaH264EsCeroSinMedidaYQuedaEntre300Y6000()
        Dim lento As New QualityController(), rapido As New QualityController()
        Assert.Equal(0, lento.KbpsParaH264())
        lento.RecordSend(151552, 1000, False, False, 0, 0)
        rapido.RecordSend(10000000, 100, False, False, 0, 0)
        Assert.Equal(300, lento.KbpsParaH264())
        Assert.Equal(6000, rapido.KbpsParaH264())
    End Sub

    <Fact>
    Public Sub LaSondaSubeSinMedidaRecienteYCaeALoMedidoSiElEnlaceNoLaConfirma()
        Dim qc As New QualityController()
        ' Una ráfaga de 50 ms da caudal (250 KB/s) pero no cuenta como medida.
        qc.RecordSend(151552, 50, False, False, 0, 0)
        Assert.Equal(1920, qc.KbpsParaH264())
        Assert.True(qc.KbpsEsDeSonda)
        Assert.Equal(1920, qc.KbpsParaH264())
        ' El enlace mide 200 KB/s, menos del 90 % de los 300 de la sonda: queda en 200, no en la media.
        qc.RecordSend(102400, 500, False, False, 0, 0)
        Assert.False(qc.KbpsEsDeSonda)
        Assert.Equal(1280, qc.KbpsParaH264())
    End Sub

End Class

' Tests the MFAyuda helpers that need no Media Foundation: HRESULT naming, the success check with
' its log line, UINT64 packing and releasing plain references.
Imports Xunit

''' <summary>MFAyuda, salvo CrearMFT, que necesita Media Foundation de Windows.</summary>
Public Class MFAyudaTests

    <Fact>
    Public Sub HrTextoNombraLosCodigosConocidosYSiNoDaElHexadecimal()
        Assert.Equal("E_FAIL", MFAyuda.HrTexto(&H80004005))
        Assert.Equal("MF_E_TRANSFORM_NEED_MORE_INPUT", MFAyuda.HrTexto(&HC00D6D72))
        Assert.Equal("0x8000ABCD", MFAyuda.HrTexto(&H8000ABCD))
    End Sub

    <Fact>
    Public Sub ComprobarAceptaElExitoYRegistraYRechazaElFallo()
        Assert.True(MFAyuda.Comprobar(0, "S_OK"))
        ' S_FALSE (1) counts as success like S_OK, since both are non-negative HRESULTs.
        Assert.True(MFAyuda.Comprobar(1, "S_FALSE"))
        Dim quien = Guid.NewGuid().ToString()
        Assert.False(MFAyuda.Comprobar(&H80070057, quien))
        Assert.True(Esperar($"[H264] {quien} fallo hr=0x80070057 (E_INVALIDARG)"))
    End Sub

    <Fact>
    Public Sub EmpacarUINT64PoneElAltoYElBajoEnSuSitio()
        ' 1920 is 0x780 in the high 32 bits; 1080 is 0x438 in the low ones.
        Assert.Equal(&H78000000438L, MFAyuda.EmpacarUINT64(1920, 1080))
    End Sub

    <Fact>
    Public Sub LiberarYLiberarDelTodoSueltanUnaReferenciaQueNoEsCOM()
        Dim a As New Object(), b As New Object()
        MFAyuda.Liberar(a)
        MFAyuda.LiberarDelTodo(b)
        ' Both helpers take the variable by reference and leave it Nothing.
        Assert.Null(a)
        Assert.Null(b)
    End Sub

End Class

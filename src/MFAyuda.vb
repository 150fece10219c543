Imports System.Runtime.InteropServices

''' <summary>
''' Apoyo común del codificador H.264 por hardware: textos de error legibles,
''' liberación segura de objetos COM, y la creación de la MFT.
''' </summary>
Public Module MFAyuda

    Public Function HrTexto(hr As Integer) As String
        Select Case hr
            Case 0 : Return "S_OK"
            Case 1 : Return "S_FALSE"
            Case &H80004005 : Return "E_FAIL"
            Case &H8007000E : Return "E_OUTOFMEMORY"
            Case &H80070057 : Return "E_INVALIDARG"
            Case &H80004001 : Return "E_NOTIMPL"
            Case &H80004002 : Return "E_NOINTERFACE"
            Case &H80004003 : Return "E_POINTER"
            Case &H8000FFFF : Return "E_UNEXPECTED"
            Case &HC00D36B1 : Return "MF_E_BUFFERTOOSMALL"
            Case &HC00D36B2 : Return "MF_E_INVALIDREQUEST"
            Case &HC00D36B3 : Return "MF_E_INVALIDSTREAMNUMBER"
            Case &HC00D36B4 : Return "MF_E_INVALIDMEDIATYPE"
            Case &HC00D36B5 : Return "MF_E_NOTACCEPTING"
            Case &HC00D36B6 : Return "MF_E_NOT_INITIALIZED"
            Case &HC00D36BE : Return "MF_E_INVALIDTYPE"
            Case &HC00D6D60 : Return "MF_E_TRANSFORM_TYPE_NOT_SET"
            Case &HC00D6D61 : Return "MF_E_TRANSFORM_STREAM_CHANGE"
            Case &HC00D6D72 : Return "MF_E_TRANSFORM_NEED_MORE_INPUT"
            Case Else : Return "0x" & hr.ToString("X8")
        End Select
    End Function

    ''' <summary>Revisa un resultado: si no es éxito lo registra y devuelve falso.</summary>
    Public Function Comprobar(hr As Integer, quien As String) As Boolean
        If hr >= 0 Then Return True
        DiagLog.Write("[H264] " & quien & " fallo hr=0x" & hr.ToString("X8") & " (" & HrTexto(hr) & ")")
        Return False
    End Function

    ''' <summary>Libera un objeto COM con seguridad. Las MFT se liberan sin FinalRelease: toleran varias referencias.</summary>
    Public Sub Liberar(Of T As Class)(ByRef obj As T)
        If obj Is Nothing Then Return
        Try
            If Marshal.IsComObject(obj) Then Marshal.ReleaseComObject(obj)
        Catch
        End Try
        obj = Nothing
    End Sub

    ''' <summary>Para medios y buffers, que no toleran varias referencias: se pide la liberación directa.</summary>
    Public Sub LiberarDelTodo(Of T As Class)(ByRef obj As T)
        If obj Is Nothing Then Return
        Try
            If Marshal.IsComObject(obj) Then Marshal.FinalReleaseComObject(obj)
        Catch
        End Try
        obj = Nothing
    End Sub

    ''' <summary>Empaca un valor en los 64 bits que usa Media Foundation para medidas y velocidades (alto|bajo).</summary>
    Public Function EmpacarUINT64(alto As Integer, bajo As Integer) As Long
        Return (CLng(CUInt(alto)) << 32) Or CLng(CUInt(bajo))
    End Function

    ''' <summary>
    ''' Crea la MFT de H.264 de Microsoft y le entrega la interfaz IMFTransform.
    ''' Se crea y se pide la interfaz en dos pasos para poder confirmar cada uno.
    ''' </summary>
    Public Function CrearMFT() As IMFTransform
        Dim unknown As IntPtr = IntPtr.Zero
        Dim clsid As Guid = MFConstantes.CLSID_CMSH264EncoderMFT
        Dim iidUnknown As Guid = MFConstantes.IID_IUnknown
        If Not Comprobar(MFFunciones.CoCreateInstance(clsid, IntPtr.Zero, 1,
                                          iidUnknown, unknown), "CoCreateInstance(CLSID_CMSH264EncoderMFT)") Then
            Return Nothing
        End If
        If unknown = IntPtr.Zero Then Return Nothing

        Dim iface As IntPtr = IntPtr.Zero
        Dim iidTransform As Guid = MFConstantes.IID_IMFTransform
        Dim hr As Integer = Marshal.QueryInterface(unknown, iidTransform, iface)
        Marshal.Release(unknown)
        If Not Comprobar(hr, "QueryInterface(IMFTransform)") Then Return Nothing
        If iface = IntPtr.Zero Then Return Nothing

        Dim mft As IMFTransform = CType(Marshal.GetObjectForIUnknown(iface), IMFTransform)
        Marshal.Release(iface)
        Return mft
    End Function

End Module

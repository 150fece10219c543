Imports System.Runtime.InteropServices

''' <summary>
''' Interfaz IMFTransform de Media Foundation. MFAyuda.CrearMFT sólo la pide y la entrega;
''' quien codifica declara los métodos que use.
''' </summary>
<ComImport, Guid("BF94C121-5B05-4E6F-8000-BA598961414D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IMFTransform
End Interface

''' <summary>Identificadores COM que usa la creación de la MFT de H.264.</summary>
Public Module MFConstantes
    Public ReadOnly CLSID_CMSH264EncoderMFT As New Guid("6CA50344-051A-4DED-9779-A43305165E35")
    Public ReadOnly IID_IUnknown As New Guid("00000000-0000-0000-C000-000000000046")
    Public ReadOnly IID_IMFTransform As New Guid("BF94C121-5B05-4E6F-8000-BA598961414D")
End Module

''' <summary>Funciones nativas de ole32 que usa MFAyuda.</summary>
Public Module MFFunciones
    <DllImport("ole32.dll")>
    Public Function CoCreateInstance(ByRef clsid As Guid, outer As IntPtr, context As Integer,
                                     ByRef iid As Guid, ByRef ppv As IntPtr) As Integer
    End Function
End Module

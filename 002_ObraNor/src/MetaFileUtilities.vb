' Converts an enhanced metafile on disk to a Windows metafile file through GDI. It loads the EMF,
' sizes and fills an unmanaged buffer with the converted bits, builds a metafile handle from them
' and copies it to the target path. Each failure goes through ReleaseAll, which frees what has
' been acquired so far and returns False. Success is reported only if the final DeleteDC also
' succeeds.
Imports System.Runtime.InteropServices
Public Class MetaFileUtilities
    Inherits Object

#Region " API "

    Private Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As IntPtr) As IntPtr
    Private Declare Function GetEnhMetaFile Lib "gdi32" Alias "GetEnhMetaFileA" (ByVal lpszMetaFile As String) As IntPtr
    Private Declare Function GetWinMetaFileBits Lib "gdi32" (ByVal hemf As IntPtr, ByVal bufferSize As Integer, ByVal lpBuffer As IntPtr, ByVal mapMode As Integer, ByVal refDC As IntPtr) As Integer
    Private Declare Function DeleteEnhMetaFile Lib "gdi32" (ByVal hemf As IntPtr) As Integer
    Private Declare Function SetMetaFileBitsEx Lib "gdi32" (ByVal nSize As Integer, ByVal lpBuffer As IntPtr) As Integer
    Private Declare Function CopyMetaFile Lib "gdi32" Alias "CopyMetaFileA" (ByVal hMF As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function DeleteMetaFile Lib "gdi32" (ByVal hMF As Integer) As Integer
    Private Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Integer

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Shared Function ConvertFromEMFToWMF(ByVal fileName As String, ByVal emfPlaybackFile As String) As Boolean
        Dim hdc As IntPtr
        Dim hemf As IntPtr
        Dim hmf As Integer
        Dim hmfCopy As Integer
        Dim ret As Integer
        Dim newBufferSize As Integer
        Dim lpBuffer As IntPtr

        hdc = CreateCompatibleDC(IntPtr.Zero)
        If hdc.Equals(IntPtr.Zero) Then Return False

        hemf = GetEnhMetaFile(emfPlaybackFile)
        If hemf.Equals(IntPtr.Zero) Then Return ReleaseAll(hdc, IntPtr.Zero, 0)

        ' The first call, with no buffer, returns the byte count needed; the second call fills the
        ' buffer of that size.
        newBufferSize = GetWinMetaFileBits(hemf, 0, IntPtr.Zero, 8, hdc)

        lpBuffer = Marshal.AllocHGlobal(newBufferSize)
        newBufferSize = GetWinMetaFileBits(hemf, newBufferSize, lpBuffer, 8, hdc)

        ' The EMF handle is no longer needed once its converted bits are in the buffer.
        ret = DeleteEnhMetaFile(hemf)
        If (ret = 0) Then Return ReleaseAll(hdc, lpBuffer, 0)

        hmf = SetMetaFileBitsEx(newBufferSize, lpBuffer)
        If hmf = 0 Then Return ReleaseAll(hdc, lpBuffer, 0)

        ' CopyMetaFile writes the metafile to fileName and returns a handle to the copy. That
        ' handle is deleted at once because only the file is kept.
        hmfCopy = CopyMetaFile(hmf, fileName)
        If hmfCopy = 0 Then Return ReleaseAll(hdc, lpBuffer, hmf)

        ret = DeleteMetaFile(hmfCopy)
        If ret = 0 Then Return ReleaseAll(hdc, lpBuffer, hmf)

        ret = DeleteMetaFile(hmf)
        If ret = 0 Then Return ReleaseAll(hdc, lpBuffer, 0)

        Marshal.FreeHGlobal(lpBuffer)

        ret = DeleteDC(hdc)
        If (ret = 0) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Callers pass IntPtr.Zero and 0 for resources not yet acquired; a zero hmf is skipped.
    ''' </summary>
    Private Shared Function ReleaseAll(ByVal hdc As IntPtr, ByVal lpBuffer As IntPtr, ByVal hmf As Integer) As Boolean
        If hmf <> 0 Then DeleteMetaFile(hmf)
        Marshal.FreeHGlobal(lpBuffer)
        DeleteDC(hdc)
        Return False
    End Function

End Class

' Copies a region of a device context into a managed Bitmap using GDI. A memory DC and a
' compatible bitmap are created from the source DC, and BitBlt copies the pixels starting at the
' origin. Image.FromHbitmap then turns the GDI bitmap into a Bitmap before the GDI objects are
' freed. Once a bitmap could be created, the source DC is released against the given window, so
' callers pass a DC obtained for that window and do not use it afterwards.
Imports System.Runtime.InteropServices


Friend Class BitmapCopier

    <DllImport("user32.dll", EntryPoint:="ReleaseDC", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll", EntryPoint:="DeleteDC", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function DeleteDC(ByVal hDc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll", EntryPoint:="DeleteObject", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function DeleteObject(ByVal hDc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32", EntryPoint:="BitBlt", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function BitBlt(ByVal hdcDest As IntPtr, _
                                                      ByVal nXDest As Integer, _
                                                      ByVal nYDest As Integer, _
                                                      ByVal nWidth As Integer, _
                                                      ByVal nHeight As Integer, _
                                                      ByVal hdcSrc As IntPtr, _
                                                      ByVal nXSrc As Integer, _
                                                      ByVal nYSrc As Integer, _
                                                      ByVal dwRop As Integer) As Integer
    End Function

    <DllImport("gdi32.dll", EntryPoint:="CreateCompatibleBitmap", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreateCompatibleBitmap(ByVal hDc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll", EntryPoint:="CreateCompatibleDC", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreateCompatibleDC(ByVal hDc As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll", EntryPoint:="SelectObject", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function SelectObject(ByVal hDc As IntPtr, ByVal bmp As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Raster operation that copies source pixels straight to the destination.
    ''' </summary>
    Private Const SRCCOPY As Integer = &HCC0020

    ''' <summary>
    ''' Wraps the integer handles in IntPtr and defers to the IntPtr overload.
    ''' </summary>
    Public Shared Function GetBitmap(ByVal hDC As Integer, ByVal hWnd As Integer, ByVal size As Size) As Bitmap
        Return GetBitmap(New IntPtr(hDC), New IntPtr(hWnd), size)
    End Function

    Public Shared Function GetBitmap(ByVal hDC As IntPtr, ByVal hWnd As IntPtr, ByVal size As Size) As Bitmap
        Dim bmp As IntPtr = IntPtr.Zero
        Dim image As Bitmap = Nothing

        Dim hImageDC As IntPtr = CreateCompatibleDC(hDC)

        With size
            ' Created from the source DC rather than the memory DC, so it gets the source's color
            ' format instead of the one-bit format of a new memory DC.
            bmp = CreateCompatibleBitmap(hDC, .Width, .Height)
        End With

        ' If no bitmap could be made, only the memory DC is freed and Nothing is returned.
        If Not bmp.Equals(IntPtr.Zero) Then
            ' Selecting the bitmap makes BitBlt write into it; the previous object is kept so it
            ' can be restored afterwards.
            Dim hOld As IntPtr = SelectObject(hImageDC, bmp)
            With size
                BitBlt(hImageDC, 0, 0, .Width, .Height, hDC, 0, 0, SRCCOPY)
            End With

            ' Restoring the old object deselects the bitmap before FromHbitmap and DeleteObject
            ' use it.
            SelectObject(hImageDC, hOld)

            DeleteDC(hImageDC)
            ReleaseDC(hWnd, hDC)

            ' FromHbitmap makes a GDI+ copy, so the GDI bitmap can be deleted right after.
            image = image.FromHbitmap(bmp)

            DeleteObject(bmp)
        Else
            DeleteDC(hImageDC)
        End If

        Return image
    End Function

End Class

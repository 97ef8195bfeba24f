Imports System.Runtime.InteropServices

Namespace ZenleNor.Application
''' <summary>
''' user32/gdi32 declarations and helpers for per-pixel alpha layered windows, used by
''' DRAVOLIOLayeredWindowPresenter.
''' </summary>
Friend NotInheritable Class DRAVOLIOLayeredWindowNativeMethods

    ''' <summary>
    ''' Flag for UpdateLayeredWindow telling it to blend with the given BLENDFUNCTION, using the
    ''' bitmap's alpha.
    ''' </summary>
    Friend Const ULW_ALPHA As Integer = &H2
    ''' <summary>
    ''' Index of the extended window style for GetWindowLong and SetWindowLong; the scene host reads
    ''' and sets WS_EX_LAYERED through it.
    ''' </summary>
    Friend Const GWL_EXSTYLE As Integer = -20
    Friend Const WS_EX_LAYERED As Integer = &H80000
    Private Const AC_SRC_OVER As Byte = &H0
    Private Const AC_SRC_ALPHA As Byte = &H1
    Private Const BI_RGB As UInteger = 0UI

    ''' <summary>
    ''' The class holds only shared members; the private constructor keeps it from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sequential layout matches the Win32 POINT of two 32-bit integers. It is passed ByRef for the
    ''' destination and source origins.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure POINT
        Friend X As Integer
        Friend Y As Integer

        Friend Sub New(x As Integer, y As Integer)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure SIZE
        Friend cx As Integer
        Friend cy As Integer
    End Structure

    ''' <summary>
    ''' Pack 1 keeps the four bytes back to back with no padding, matching the native four-byte
    ''' structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Structure BLENDFUNCTION
        Friend BlendOp As Byte
        Friend BlendFlags As Byte
        Friend SourceConstantAlpha As Byte
        Friend AlphaFormat As Byte

        ''' <summary>Source-over blending that uses the bitmap's own premultiplied alpha.</summary>
        Friend Shared Function CreatePerPixel(constantAlpha As Byte) As BLENDFUNCTION
            Dim blend As New BLENDFUNCTION()
            blend.BlendOp = AC_SRC_OVER
            ' Must be zero for the native call to accept the structure.
            blend.BlendFlags = 0
            blend.SourceConstantAlpha = constantAlpha
            blend.AlphaFormat = AC_SRC_ALPHA
            Return blend
        End Function
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure BITMAPINFOHEADER
        Friend biSize As UInteger
        Friend biWidth As Integer
        Friend biHeight As Integer
        Friend biPlanes As UShort
        Friend biBitCount As UShort
        Friend biCompression As UInteger
        Friend biSizeImage As UInteger
        Friend biXPelsPerMeter As Integer
        Friend biYPelsPerMeter As Integer
        Friend biClrUsed As UInteger
        Friend biClrImportant As UInteger
    End Structure

    ''' <summary>
    ''' For a 32-bit BI_RGB bitmap the colour table is not read, so a single UInteger slot completes
    ''' the native layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure BITMAPINFO
        Friend bmiHeader As BITMAPINFOHEADER
        Friend bmiColors As UInteger
    End Structure

    ''' <summary>A negative height makes the DIB top-down, so row 0 is the top row as in Skia.</summary>
    Friend Shared Function CreateTopDown32BitBitmapInfo(width As Integer, height As Integer) As BITMAPINFO
        Dim info As New BITMAPINFO()
        ' Marshal.SizeOf gives 40 bytes here, the size Windows uses to recognise this header
        ' version.
        info.bmiHeader.biSize = CUInt(Marshal.SizeOf(GetType(BITMAPINFOHEADER)))
        info.bmiHeader.biWidth = width
        info.bmiHeader.biHeight = -height
        info.bmiHeader.biPlanes = 1US
        info.bmiHeader.biBitCount = 32US
        info.bmiHeader.biCompression = BI_RGB
        ' Four bytes per pixel; for example, 800 by 600 gives 1,920,000 bytes.
        info.bmiHeader.biSizeImage = CUInt(width * height * 4)
        Return info
    End Function

    Friend Shared Function CreateWindowSize(width As Integer, height As Integer) As SIZE
        Dim result As New SIZE()
        result.cx = width
        result.cy = height
        Return result
    End Function

    ''' <summary>GDI reports failure as NULL, and SelectObject also as HGDI_ERROR (-1).</summary>
    Friend Shared Function IsValidGdiHandle(handle As IntPtr) As Boolean
        ' Rejects both NULL and -1, so one check serves the creation calls and SelectObject alike.
        Return handle <> IntPtr.Zero AndAlso handle <> New IntPtr(-1)
    End Function

    Friend Shared Function IsNullOrInvalidGdiHandle(handle As IntPtr) As Boolean
        Return Not IsValidGdiHandle(handle)
    End Function

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a call returned False.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Friend Shared Function UpdateLayeredWindow(hwnd As IntPtr,
                                               hdcDst As IntPtr,
                                               ByRef pptDst As POINT,
                                               ByRef psize As SIZE,
                                               hdcSrc As IntPtr,
                                               ByRef pptSrc As POINT,
                                               crKey As Integer,
                                               ByRef pblend As BLENDFUNCTION,
                                               dwFlags As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Friend Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Friend Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    ''' <summary>
    ''' A DC from GetDC must go back through ReleaseDC, not DeleteDC.
    ''' </summary>
    <DllImport("user32.dll")>
    Friend Shared Function GetDC(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Friend Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The memory DC returned here is freed with DeleteDC.
    ''' </summary>
    <DllImport("gdi32.dll", SetLastError:=True)>
    Friend Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' On success ppvBits receives a pointer to the pixel memory. That memory belongs to the
    ''' returned bitmap and lives until DeleteObject frees it.
    ''' </summary>
    <DllImport("gdi32.dll", SetLastError:=True)>
    Friend Shared Function CreateDIBSection(hdc As IntPtr,
                                            ByRef pbmi As BITMAPINFO,
                                            usage As UInteger,
                                            ByRef ppvBits As IntPtr,
                                            hSection As IntPtr,
                                            offset As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' Returns the object that was selected before, or an error value that IsValidGdiHandle
    ''' rejects.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Friend Shared Function SelectObject(hdc As IntPtr, h As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Friend Shared Function DeleteObject(ho As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("gdi32.dll")>
    Friend Shared Function DeleteDC(hdc As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

End Class
End Namespace

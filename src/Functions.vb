' Helpers for the program's image handling and messages: they split a three-frame 32-bit bitmap
' into separate PNG files, turn a PNG into a BMP whose colours are pre-blended over black, copy a
' 32-bit bitmap into a new ARGB bitmap, and show success or error messages. Files are read fully
' into memory and closed before decoding, through ImageStreamer, BitmapFromFile and ImageStream.
' ConvertBMPToPNGSplit saves into TD, so that folder must exist before it is called.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Runtime.InteropServices

Module Functions

    ''' <summary>
    ''' Temp folder path with a trailing backslash, so file names are appended to it directly.
    ''' Nothing here creates the folder.
    ''' </summary>
    Public TD As String = Environ("temp") & "\W7SOC\"

#Region "P/Invoke Imports"
    '//Code from pinvoke.net - Thanks!
    <DllImport("dwmapi", CharSet:=CharSet.Auto, SetLastError:=True)> Public Function DwmExtendFrameIntoClientArea(ByVal HandleToWindow As IntPtr, ByRef Margins As Main.Margins) As Integer
    End Function
    <DllImport("dwmapi", CharSet:=CharSet.Auto, SetLastError:=True)> Public Function DwmIsCompositionEnabled(ByRef Enabled As Boolean) As Boolean
    End Function
    Public Declare Auto Function LoadLibrary Lib "kernel32" (ByVal FileName As String) As IntPtr
    <DllImport("kernel32", CharSet:=CharSet.Auto, SetLastError:=True)> Public Function FreeLibrary(ByVal Instance As IntPtr) As IntPtr
    End Function
    <DllImport("user32", CharSet:=CharSet.Auto, SetLastError:=True)> Public Function LoadBitmap(ByVal Instance As IntPtr, ByVal BitmapName As Integer) As IntPtr
    End Function
    '//Task Dialog alternative :D
    Public Declare Auto Function TaskDialog Lib "comctl32" (ByVal HandleToWindow As IntPtr, ByVal Instance As IntPtr, ByVal WindowTitle As String, ByVal Heading As String, ByVal Content As String, ByVal Buttons As Integer, ByVal DialogIcon As Integer, ByRef PushedButton As Integer) As Integer

#End Region

#Region "Functions"

    ''' <summary>
    ''' Type True shows a success heading and icon, False an error one.
    ''' </summary>
    Sub Msg(ByVal Content As String, ByVal Type As Boolean)
        Try
            '//Will only work on Windows Vista+
            TaskDialog(Main.WindowHandle, IntPtr.Zero, "Windows 7 Start Orb Changer", If(Type = True, "Success", "Error"), Content, 0, If(Type = True, DialogIcons.Success, DialogIcons.Error), Nothing)
        Catch ex As EntryPointNotFoundException
            ' Fallback when comctl32 does not export TaskDialog, so a message still appears on
            ' older systems.
            MessageBox.Show(Content, If(Type = True, "Success", "Error"), MessageBoxButton.OK, If(Type = True, MessageBoxImage.Information, MessageBoxImage.Error))
        End Try
    End Sub

    ''' <summary>
    ''' Expects a file of three 54x54 frames at 4 bytes per pixel, stored one after another.
    ''' </summary>
    Sub ConvertBMPToPNGSplit(ByVal BMP As String)
        Dim fsIn As New System.IO.FileStream(BMP, FileMode.Open)
        Dim FrameSize As Integer = 54
        Dim bm(2) As System.Drawing.Bitmap
        bm(0) = New System.Drawing.Bitmap(FrameSize, FrameSize)
        bm(1) = New System.Drawing.Bitmap(FrameSize, FrameSize)
        bm(2) = New System.Drawing.Bitmap(FrameSize, FrameSize)
        Dim Pixels() As Byte
        ' Skips the 54-byte BMP file and info headers so that reading starts at the pixel data.
        fsIn.Seek(54, SeekOrigin.Begin)
        Dim i As Integer = 0
        Do
            ' 54*54*4 = 11664 bytes, one whole frame per pass.
            ReDim Pixels(FrameSize * FrameSize * 4 - 1)
            fsIn.Read(Pixels, 0, Pixels.Length)
            For X As Integer = 0 To FrameSize - 1
                For Y As Integer = 0 To FrameSize * 4 - 1 Step 4
                    ' BMP rows are stored bottom-up, so file row X becomes image row FrameSize-X-1. Bytes
                    ' run B,G,R,A and are reordered for FromArgb(A,R,G,B). The first frame in the
                    ' file fills bm(2), so the file's frame order is reversed.
                    bm(bm.Length - i - 1).SetPixel(Y \ 4, FrameSize - X - 1, System.Drawing.Color.FromArgb(Pixels(X * FrameSize * 4 + Y + 3), Pixels(X * FrameSize * 4 + Y + 2), Pixels(X * FrameSize * 4 + Y + 1), Pixels(X * FrameSize * 4 + Y)))
                Next Y
            Next X
            i += 1
        Loop While i <= 2
        ' Because the order is reversed, the last frame in the file goes to cd.png and the first
        ' goes to cp.png.
        bm(0).Save(TD & "cd.png")
        bm(1).Save(TD & "ch.png")
        bm(2).Save(TD & "cp.png")
        fsIn.Close()
        For Each b As System.Drawing.Bitmap In bm
            b.Dispose()
        Next
    End Sub

#Region "Convert PNG to BMP"
    ''' <summary>
    ''' Writes BMPFile with the PNG's original alpha, but with colour channels already blended over
    ''' black.
    ''' </summary>
    Sub ConvertPNGToBMP(ByVal PNG As String, ByVal BMPFile As String)
        Dim src As New BitmapImage()
        src.BeginInit()
        src.StreamSource = ImageStreamer(PNG)
        ' OnLoad decodes the whole image during EndInit, so the stream is not needed afterwards.
        src.CacheOption = BitmapCacheOption.OnLoad
        src.EndInit()
        Dim Height As Integer = src.PixelHeight
        Dim Width As Integer = src.PixelWidth
        ' Drawing into a rect of the pixel size keeps the source DPI from scaling the image.
        Dim rtb As New RenderTargetBitmap(Width, Height, 96, 96, PixelFormats.Pbgra32)
        Dim msImg As New MemoryStream()
        Dim dv As New DrawingVisual()
        Using dc As DrawingContext = dv.RenderOpen()
            ' The black fill under the image blends each pixel's colour by its alpha. For example,
            ' pure red at alpha 128 renders as about (128,0,0).
            dc.DrawRectangle(Brushes.Black, Nothing, New Rect(0, 0, Width, Height))
            dc.DrawImage(src, New Rect(0, 0, Width, Height))
        End Using
        ' The rendered result is fully opaque because of the black fill underneath.
        rtb.Render(dv)
        Dim pngEncoder As BitmapEncoder = New PngBitmapEncoder()
        pngEncoder.Frames.Add(BitmapFrame.Create(rtb))
        pngEncoder.Save(msImg)
        ' The encoder leaves the position at the end of the stream. Without this reset,
        ' ImageStream would read no bytes.
        msImg.Position = 0
        Dim bmp As System.Drawing.Bitmap = ImageStream(msImg)
        ' The unrendered PNG is decoded again so its per-pixel alpha can be put back. It has the
        ' same pixel size, so the coordinates match.
        Dim oldBmp As System.Drawing.Bitmap = BitmapFromFile(PNG)
        For X As Integer = 0 To bmp.Width - 1
            For Y As Integer = 0 To bmp.Height - 1
                Dim color As System.Drawing.Color = bmp.GetPixel(X, Y)
                Dim oldColor As System.Drawing.Color = oldBmp.GetPixel(X, Y)
                ' Keeps the blended RGB and puts back the source alpha. The red example becomes
                ' A=128 with RGB (128,0,0).
                Dim newColor As System.Drawing.Color = System.Drawing.Color.FromArgb(oldColor.A, color.R, color.G, color.B)
                bmp.SetPixel(X, Y, newColor)
            Next Y
        Next X
        bmp.Save(BMPFile, ImageFormat.Bmp)
        msImg.Close()
        msImg.Dispose()
        bmp.Dispose()
        oldBmp.Dispose()
        rtb = Nothing
        pngEncoder = Nothing
    End Sub
#End Region

#Region "Convert BMP to PNG"

    ''' <summary>
    ''' Reads the source as one 32-bit value per pixel, Width*Height values in a row, so the source
    ''' is expected to be a 32-bit format. The caller owns the returned bitmap.
    ''' </summary>
    Function ConvertBMPToPNG(ByVal BMP As String) As System.Drawing.Image
        Dim cBitmap As New System.Drawing.Bitmap(ImageStreamer(BMP))
        Dim bl() As System.Drawing.Imaging.BitmapData = New System.Drawing.Imaging.BitmapData(1) {}
        Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(0, 0, cBitmap.Width, cBitmap.Height)
        Dim bo() As Integer = New Integer(cBitmap.Width * cBitmap.Height) {}
        Dim bh() As Integer = New Integer(cBitmap.Width * cBitmap.Height) {}
        Dim nBitmap As New System.Drawing.Bitmap(cBitmap.Width, cBitmap.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        ' Both bitmaps are locked with the same rectangle, so the same index addresses the same
        ' pixel in both buffers.
        bl(0) = cBitmap.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, cBitmap.PixelFormat)
        bl(1) = nBitmap.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, nBitmap.PixelFormat)
        System.Runtime.InteropServices.Marshal.Copy(bl(0).Scan0, bo, 0, cBitmap.Width * cBitmap.Height)
        System.Runtime.InteropServices.Marshal.Copy(bl(1).Scan0, bh, 0, cBitmap.Width * cBitmap.Height)
        For y As Integer = 0 To cBitmap.Height - 1
            For x As Integer = 0 To cBitmap.Width - 1
                ' Pixels are addressed row-major, y*Width+x.
                Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(bo(y * cBitmap.Width + x))
                Dim cn As System.Drawing.Color
                If c.A > 255 Then
                    cn = System.Drawing.Color.FromArgb(255, c.R, c.G, c.B)
                Else
                    cn = c
                End If
                bh(y * cBitmap.Width + x) = cn.ToArgb
            Next
        Next
        System.Runtime.InteropServices.Marshal.Copy(bo, 0, bl(0).Scan0, cBitmap.Width * cBitmap.Height)
        System.Runtime.InteropServices.Marshal.Copy(bh, 0, bl(1).Scan0, cBitmap.Width * cBitmap.Height)
        cBitmap.UnlockBits(bl(0))
        nBitmap.UnlockBits(bl(1))
        ' Only the source is released. Its backing MemoryStream is not closed here.
        cBitmap.Dispose()
        Return nBitmap
    End Function
#End Region

#Region "Get Image from File into Memory"
    ''' <summary>
    ''' Copies the whole file into memory and closes it, so the returned stream does not keep the
    ''' file open or locked.
    ''' </summary>
    Function ImageStreamer(ByVal [File] As String) As MemoryStream
        Dim sRead As New FileStream([File], FileMode.Open, FileAccess.Read)
        Dim bRead As New BinaryReader(sRead)
        Dim bBuffer() As Byte = bRead.ReadBytes(CInt(sRead.Length))
        bRead.Close()
        sRead.Close()
        Return New MemoryStream(bBuffer)
    End Function
    ''' <summary>
    ''' Reads from ms's current position, so callers must rewind it first. ms is closed, and the
    ''' bitmap gets a fresh stream that stays open for the bitmap's lifetime.
    ''' </summary>
    Function ImageStream(ByVal ms As MemoryStream) As System.Drawing.Bitmap
        Dim bRead As New BinaryReader(ms)
        Dim bBuffer() As Byte = bRead.ReadBytes(CInt(ms.Length))
        bRead.Close()
        ms.Close()
        Return System.Drawing.Image.FromStream(New MemoryStream(bBuffer))
    End Function
    Function BitmapFromFile(ByVal [File] As String) As System.Drawing.Bitmap
        ' With no FileAccess argument, FileStream opens for read and write, so the file must be
        ' writable. ImageStreamer asks only for read access.
        Dim sRead As New FileStream([File], FileMode.Open)
        Dim bRead As New BinaryReader(sRead)
        Dim bBuffer() As Byte = bRead.ReadBytes(CInt(sRead.Length))
        bRead.Close()
        sRead.Close()
        Return System.Drawing.Image.FromStream(New MemoryStream(bBuffer))
    End Function
#End Region

#End Region

End Module

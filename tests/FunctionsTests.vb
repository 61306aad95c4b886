Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Xunit

Public Class FunctionsTests

    ''' <summary>
    ''' A different colour for every pixel of the orb's three 54x54 frames, stacked top to bottom.
    ''' </summary>
    Private Shared Function OrbPixel(ByVal X As Integer, ByVal Y As Integer) As Color
        ' Y = 100 is frame 1, row 46, so alpha 195, green 184, blue 100; each channel stays within
        ' 0 to 255.
        Dim Frame As Integer = Y \ 54
        Return Color.FromArgb(255 - Frame * 60, X * 4, (Y Mod 54) * 4, Frame * 100)
    End Function

    ''' <summary>
    ''' Writes the orb as a 32-bit BMP: a 54-byte header, then bottom-up rows of B,G,R,A bytes.
    ''' </summary>
    Private Shared Function WriteOrb() As String
        ' Each call gets its own GUID folder, ending in a separator because names are appended to
        ' TD directly.
        TD = Path.Combine(Path.GetTempPath(), "W7SOC.Tests", Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(TD)
        Dim BMP As String = TD & "orb.bmp"
        Using w As New BinaryWriter(File.Create(BMP))
            w.Write(New Byte() {66, 77})
            ' File size 54 + 54 * 162 * 4 = 35046, reserved, pixel offset 54, info header size 40,
            ' width 54 and a positive height 162, which means rows run bottom-up.
            For Each Value As Integer In {54 + 54 * 162 * 4, 0, 54, 40, 54, 162}
                w.Write(Value)
            Next
            w.Write(CShort(1))
            w.Write(CShort(32))
            ' No compression, pixel data size 34992, resolution, and zero palette counts.
            For Each Value As Integer In {0, 54 * 162 * 4, 2835, 2835, 0, 0}
                w.Write(Value)
            Next
            ' Rows go out last to first to match the bottom-up layout; each is 216 bytes, a
            ' multiple of 4, so none needs padding.
            For Y As Integer = 161 To 0 Step -1
                For X As Integer = 0 To 53
                    Dim c As Color = OrbPixel(X, Y)
                    w.Write(New Byte() {c.B, c.G, c.R, c.A})
                Next
            Next
        End Using
        Return BMP
    End Function

    <Fact>
    Public Sub SplitWritesEachFrameUprightWithItsAlpha()
        ConvertBMPToPNGSplit(WriteOrb())
        Dim Names() As String = {"cd.png", "ch.png", "cp.png"}
        For Frame As Integer = 0 To 2
            Using State As New Bitmap(TD & Names(Frame))
                For Y As Integer = 0 To 53
                    For X As Integer = 0 To 53
                        ' ToArgb compares alpha as well, so the split must keep each pixel's
                        ' alpha; ch.png's (0, 0) must equal OrbPixel(0, 54).
                        Assert.Equal(OrbPixel(X, Frame * 54 + Y).ToArgb(), State.GetPixel(X, Y).ToArgb())
                    Next
                Next
            End Using
        Next
    End Sub

    <Fact>
    Public Sub BMPToPNGKeepsSizeAndColours()
        Using Image As Bitmap = ConvertBMPToPNG(WriteOrb())
            Assert.Equal(New Size(54, 162), Image.Size)
            Assert.Equal(PixelFormat.Format32bppArgb, Image.PixelFormat)
            For Y As Integer = 0 To 161
                For X As Integer = 0 To 53
                    ' libgdiplus drops a 32-bit BMP's alpha bytes when it loads one.
                    Assert.Equal(OrbPixel(X, Y).ToArgb() Or &HFF000000, Image.GetPixel(X, Y).ToArgb())
                Next
            Next
        End Using
    End Sub

End Class

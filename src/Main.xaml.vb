Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

Class Main

    ''' <summary>
    ''' The margins that DwmExtendFrameIntoClientArea takes; -1 on every side covers the whole window.
    ''' </summary>
    Public Structure Margins
        Public LeftWidth As Integer
        Public RightWidth As Integer
        Public TopHeight As Integer
        Public BottomHeight As Integer
    End Structure

    ''' <summary>
    ''' Stays IntPtr.Zero until SourceInitialized runs.
    ''' </summary>
    Public Shared WindowHandle As IntPtr

    ''' <summary>
    ''' The 32-bit BMP of the orb that Save writes out.
    ''' </summary>
    Dim Orb As String = TD & "orb.bmp"

    Private Sub Main_SourceInitialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SourceInitialized
        ' The HWND exists only from SourceInitialized on, so reading Handle any earlier would give
        ' IntPtr.Zero.
        WindowHandle = New WindowInteropHelper(Me).Handle
        ' Must exist before the orb is saved into it.
        Directory.CreateDirectory(TD)
        Dim Enabled As Boolean
        DwmIsCompositionEnabled(Enabled)
        If Enabled = True Then
            Dim Margins As New Margins With {.LeftWidth = -1, .RightWidth = -1, .TopHeight = -1, .BottomHeight = -1}
            DwmExtendFrameIntoClientArea(WindowHandle, Margins)
            ' Both the WPF background and the HwndSource's composition colour must be transparent,
            ' or WPF paints over the extended glass.
            Background = Brushes.Transparent
            HwndSource.FromHwnd(WindowHandle).CompositionTarget.BackgroundColor = Colors.Transparent
        End If
        Try
            '//The orb Windows shows now is bitmap 6801 in explorer.exe
            Dim Instance As IntPtr = LoadLibrary(Environment.GetFolderPath(Environment.SpecialFolder.Windows) & "\explorer.exe")
            Dim Bitmap As IntPtr = LoadBitmap(Instance, 6801)
            ' The module can be released here because LoadBitmap returns a separate GDI bitmap
            ' rather than a pointer into the module's resources.
            FreeLibrary(Instance)
            ' FromHbitmap copies the GDI bitmap into a GDI+ image, which replaces orb.bmp on each
            ' start.
            System.Drawing.Image.FromHbitmap(Bitmap).Save(Orb, ImageFormat.Bmp)
            Preview(Orb)
        Catch ex As Exception
            ' If any step throws, only the message is shown and the previews stay empty.
            Msg(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the BMP into TD and shows its normal, hover and pressed states.
    ''' </summary>
    Sub Preview(ByVal BMP As String)
        ' The split must finish first, since the three loads read the PNG files it leaves in TD.
        ConvertBMPToPNGSplit(BMP)
        NormalImage.Source = LoadImage(TD & "cd.png")
        HoverImage.Source = LoadImage(TD & "ch.png")
        PressedImage.Source = LoadImage(TD & "cp.png")
    End Sub

    Function LoadImage(ByVal [File] As String) As BitmapImage
        Dim src As New BitmapImage()
        src.BeginInit()
        src.StreamSource = ImageStreamer([File])
        ' OnLoad decodes everything at EndInit, so the image no longer needs the stream once
        ' EndInit returns.
        src.CacheOption = BitmapCacheOption.OnLoad
        src.EndInit()
        Return src
    End Function

    Private Sub OpenButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OpenButton.Click
        Dim Dialog As New OpenFileDialog With {.Filter = "Orb pictures (*.bmp;*.png)|*.bmp;*.png"}
        If Dialog.ShowDialog(Me) = True Then
            Try
                Dim BMP As String = Dialog.FileName
                ' A PNG becomes TD's png.bmp so Preview and Save always get a BMP; ToLower lets
                ' .PNG match too.
                If Path.GetExtension(BMP).ToLower = ".png" Then
                    BMP = TD & "png.bmp"
                    ConvertPNGToBMP(Dialog.FileName, BMP)
                End If
                Preview(BMP)
                ' Orb changes only after Preview succeeds, so a file that fails to load leaves the
                ' previous orb as what Save writes.
                Orb = BMP
            Catch ex As Exception
                Msg(ex.Message, False)
            End Try
        End If
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SaveButton.Click
        Dim Dialog As New SaveFileDialog With {.Filter = "Bitmap (*.bmp)|*.bmp|PNG (*.png)|*.png"}
        If Dialog.ShowDialog(Me) = True Then
            Try
                ' FilterIndex counts from 1, so 2 is the PNG entry; choosing 1 copies the BMP as
                ' it is.
                If Dialog.FilterIndex = 2 Then
                    Using Png As System.Drawing.Image = ConvertBMPToPNG(Orb)
                        Png.Save(Dialog.FileName, ImageFormat.Png)
                    End Using
                Else
                    File.Copy(Orb, Dialog.FileName, True)
                End If
                Msg("The orb was saved to " & Dialog.FileName, True)
            Catch ex As Exception
                Msg(ex.Message, False)
            End Try
        End If
    End Sub

End Class

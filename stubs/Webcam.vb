' Stand-in for a webcam and its driver: no device is read. It draws its own frames, a moving bar
' and a frame counter on a plain background, so that each frame differs from the one before.
Public Class Webcam

    Public Property Background As Color = Color.SteelBlue
    Public Property BarColor As Color = Color.Orange

    Private FrameSize As Size
    Private Frames As Integer

    Public Sub Open(ByVal Size As Size)
        FrameSize = Size
        Frames = 0
    End Sub

    Public Function GetFrame() As Image
        Frames += 1
        Dim Frame As New Bitmap(FrameSize.Width, FrameSize.Height)
        Using Painter As Graphics = Graphics.FromImage(Frame), Bar As New SolidBrush(BarColor)
            Painter.Clear(Background)
            Painter.FillRectangle(Bar, Frames * 8 Mod FrameSize.Width, 0, 8, FrameSize.Height)
            Painter.DrawString("Frame " & Frames, SystemFonts.DefaultFont, Brushes.White, 4, 4)
        End Using
        Return Frame
    End Function

    Public Sub Close()
        FrameSize = Size.Empty
    End Sub

    Public Sub ShowSettings()
        Using Dialog As New Form With {.Text = "Webcam settings"}
            Dialog.Controls.Add(New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = Me})
            Dialog.ShowDialog()
        End Using
    End Sub

End Class

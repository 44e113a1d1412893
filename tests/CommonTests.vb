Imports System.Drawing
Imports Xunit

Public Class CommonTests
    ' 200x100 at 64 is drawn 64x32, 16 pixels down; 100x200 is drawn 32x64, 16 pixels across.
    ' The rest of the 64x64 square stays transparent.
    <Fact>
    Public Sub ResizeFitsTheLongerSideAndCentresItOnATransparentSquare()
        For Each Picture As Bitmap In {New Bitmap(200, 100), New Bitmap(100, 200)}
            Using g As Graphics = Graphics.FromImage(Picture)
                g.Clear(Color.Red)
            End Using
            Dim Resized As Bitmap = W81CBC.Common.Resize(Picture, 64)
            ' Along runs on the longer side of the picture, Across on the shorter one.
            Dim PixelAt = Function(Along As Integer, Across As Integer) If(Picture.Width > Picture.Height, Resized.GetPixel(Along, Across), Resized.GetPixel(Across, Along)).ToArgb
            Assert.Equal(New Size(64, 64), Resized.Size)
            Assert.Equal({Color.Red.ToArgb, Color.Red.ToArgb, Color.Red.ToArgb}, {PixelAt(1, 32), PixelAt(62, 32), PixelAt(32, 32)})
            Assert.Equal({Color.Red.ToArgb, Color.Red.ToArgb}, {PixelAt(32, 17), PixelAt(32, 46)})
            Assert.Equal({0, 0}, {PixelAt(32, 14), PixelAt(32, 49)})
        Next
    End Sub
End Class

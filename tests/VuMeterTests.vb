Imports System.Drawing.Drawing2D

Public Class VuMeterTests
    <Fact> Sub LouderFillsMoreFromTheLoudEndAndSilenceNone()
        Dim vu As New VuMeter()
        Using box As New PictureBox With {.Width = 200, .Height = 100}
            For Each direction As LinearGradientMode In {LinearGradientMode.Vertical, LinearGradientMode.Horizontal}
                ' The pixels filled along the left edge of a vertical bar or the top edge of a horizontal one.
                Dim filled As Func(Of Single, Integer) =
                    Function(level)
                        vu.DrawLevel(box, level, direction, 0)
                        Dim bmp As Bitmap = box.Image
                        Dim n As Integer = If(direction = LinearGradientMode.Vertical, bmp.Height, bmp.Width)
                        Return Enumerable.Range(0, n).Count(Function(i) _
                            If(direction = LinearGradientMode.Vertical, bmp.GetPixel(0, n - 1 - i), bmp.GetPixel(i, 0)).ToArgb() <> Color.Black.ToArgb())
                    End Function
                Assert.Equal(0, filled(0))
                Assert.InRange(filled(0.01), 1, filled(0.5) - 1)
                Dim bar As Bitmap = box.Image
                ' 0.5 is about -6 dB, nine tenths of the scale, filled from the bottom or from the left.
                Assert.NotEqual(Color.Black.ToArgb(), If(direction = LinearGradientMode.Vertical, bar.GetPixel(0, 99), bar.GetPixel(0, 0)).ToArgb())
                Assert.Equal(Color.Black.ToArgb(), If(direction = LinearGradientMode.Vertical, bar.GetPixel(0, 0), bar.GetPixel(199, 0)).ToArgb())
            Next
        End Using
    End Sub
End Class

Class VuMeter
    Private f As Font
    Private rec As Rectangle
    Private stringFormat As New StringFormat
    Private w As Integer
    Private h As Integer
    Private FillBrush As Drawing2D.LinearGradientBrush
    Private BackBrush As Brush
    Private db As Double
    Private g As Graphics

    Private Color1 As Color = Color.FromArgb(255, 0, 0)
    Private Color2 As Color = Color.FromArgb(255, 200, 0)
    Private Color3 As Color = Color.FromArgb(100, 255, 0)

    Private Function CreateFillBrush(ByVal pbox As PictureBox, _
                                     ByVal direction As Drawing2D.LinearGradientMode, _
                                     ByVal ColorType As Integer _
                                     ) As Drawing2D.LinearGradientBrush

        ' The two black colors are placeholders that the InterpolationColors set below replace.
        Dim lgBrush As New _
            Drawing2D.LinearGradientBrush( _
                    pbox.ClientRectangle, _
                    Color.Black, Color.Black, _
                    direction)

        ' the color blend model
        Dim blend As New Drawing2D.ColorBlend()

        Select Case ColorType
            Case 0
                ' The vertical gradient runs top to bottom, so red sits at the top. The horizontal
                ' gradient is reversed so that red sits at the right end.
                If direction = Drawing2D.LinearGradientMode.Vertical Then
                    blend.Colors = New Color() {Color1, Color2, Color3}
                Else
                    blend.Colors = New Color() {Color3, Color2, Color1}
                End If
                ' GDI+ requires one position per color, starting at 0 and ending at 1.
                blend.Positions = New Single() {0.0F, 0.5F, 1.0F}
            Case 1
                ' Three identical stops give a solid green fill with the same blend shape.
                blend.Colors = New Color() {Color3, Color3, Color3}
                blend.Positions = New Single() {0.0F, 0.5F, 1.0F}
        End Select


        ' an array of colors and an array of values 
        ' which determine percentage of color #1, #2, and #3
        ' 0% of color #1, etc. until color #3 at 100%
        ' apply this to the previously created brush
        lgBrush.InterpolationColors = blend

        ' return the brush
        Return lgBrush
    End Function

    ''' <summary>
    ''' 20 x log10 of an amplitude ratio. For example, 1 gives 0 dB, 0.5 gives about -6.02 dB, and 0
    ''' gives negative infinity.
    ''' </summary>
    Private Function VoltToDecibel(ByRef v As Double) As Double
        Return 20 * Math.Log(v, 10)
    End Function

    ''' <summary>
    ''' Shows a level from 0 to 1 in the box. The bar's length follows the level in decibels on a scale
    ''' from -60 to 0 dB, so silence draws an empty bar. A vertical bar fills from the bottom and a
    ''' horizontal one from the left, so that red sits at the loud end.
    ''' </summary>
    Friend Sub DrawLevel(ByVal pbox As PictureBox, ByVal level As Single, _
                         ByVal direction As Drawing2D.LinearGradientMode, ByVal ColorType As Integer)
        w = pbox.ClientSize.Width
        h = pbox.ClientSize.Height
        ' A box of no size, such as in a minimized form, has nothing to draw on.
        If w = 0 Or h = 0 Then Exit Sub
        f = pbox.Font
        FillBrush = CreateFillBrush(pbox, direction, ColorType)
        BackBrush = Brushes.Black
        db = VoltToDecibel(level)
        Dim fill As Double = Math.Min(Math.Max((db + 60) / 60, 0), 1)
        If direction = Drawing2D.LinearGradientMode.Vertical Then
            rec = New Rectangle(0, h - CInt(h * fill), w, CInt(h * fill))
        Else
            rec = New Rectangle(0, 0, CInt(w * fill), h)
        End If

        Dim bmp As New Bitmap(w, h)
        g = Graphics.FromImage(bmp)
        g.FillRectangle(BackBrush, 0, 0, w, h)
        g.FillRectangle(FillBrush, rec)
        stringFormat.Alignment = StringAlignment.Center
        stringFormat.LineAlignment = StringAlignment.Center
        g.DrawString(Math.Max(db, -60).ToString("0") & " dB", f, Brushes.White, New RectangleF(0, 0, w, h), stringFormat)
        g.Dispose()
        FillBrush.Dispose()
        If pbox.Image IsNot Nothing Then pbox.Image.Dispose()
        pbox.Image = bmp
    End Sub

End Class

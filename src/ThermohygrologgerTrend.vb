''' <summary>
''' Trend graph of the readings Form1 holds, index 0 to logdat_num - 1, oldest on the left: the
''' temperature in red on the left scale and the humidity in blue on the right scale (0 to 100 %).
''' It is drawn with GDI+, since the Chart control does not run under Mono.
''' </summary>
Public Class ThermohygrologgerTrend
    Friend Const MarginLeft As Integer = 50
    Friend Const MarginRight As Integer = 50
    Friend Const MarginTop As Integer = 25
    Friend Const MarginBottom As Integer = 30

    Private Sub PictureBox1_Resize(sender As System.Object, e As System.EventArgs) Handles PictureBox1.Resize
        PictureBox1.Invalidate()
    End Sub

    Private Sub PictureBox1_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        Dim g As Graphics = e.Graphics
        Dim n As Integer = Form1.logdat_num
        Dim plot As New Rectangle(MarginLeft, MarginTop, PictureBox1.ClientSize.Width - MarginLeft - MarginRight, _
                                  PictureBox1.ClientSize.Height - MarginTop - MarginBottom)
        Dim tMin As Single
        Dim tMax As Single
        Dim tempPoints() As PointF
        Dim hrPoints() As PointF
        Dim x As Single
        Dim i As Integer
        Dim v As Integer

        ' With no readings the graph stays empty.
        If n = 0 Or plot.Width <= 0 Or plot.Height <= 0 Then Exit Sub

        ' The temperature scale runs between the tens below and above the readings.
        tMin = Single.MaxValue
        tMax = Single.MinValue
        For i = 0 To n - 1
            tMin = Math.Min(tMin, Form1.temp_dat(i))
            tMax = Math.Max(tMax, Form1.temp_dat(i))
        Next i
        tMin = CSng(Math.Floor(tMin / 10) * 10)
        tMax = CSng(Math.Ceiling(tMax / 10) * 10)
        If tMax = tMin Then tMax = tMin + 10

        ' DrawLines needs two points, so a single reading is drawn as a point twice.
        ReDim tempPoints(Math.Max(n, 2) - 1)
        ReDim hrPoints(Math.Max(n, 2) - 1)
        For i = 0 To tempPoints.Length - 1
            Dim j As Integer = Math.Min(i, n - 1)
            If n > 1 Then x = plot.Left + CSng(j) * plot.Width / (n - 1) Else x = plot.Left
            tempPoints(i) = New PointF(x, ScaleY(plot, Form1.temp_dat(j), tMin, tMax))
            hrPoints(i) = New PointF(x, ScaleY(plot, Form1.hr_dat(j), 0, 100))
        Next i

        Using font As New Font(Me.Font.FontFamily, 8), gridPen As New Pen(Color.LightGray)
            For v = CInt(tMin) To CInt(tMax) Step 10
                Dim y As Single = ScaleY(plot, v, tMin, tMax)
                g.DrawLine(gridPen, plot.Left, y, plot.Right, y)
                g.DrawString(v.ToString, font, Brushes.Red, 2, y - 6)
            Next v
            g.DrawRectangle(Pens.Black, plot)
            For v = 0 To 100 Step 20
                g.DrawString(v.ToString, font, Brushes.Blue, plot.Right + 4, ScaleY(plot, v, 0, 100) - 6)
            Next v
            g.DrawString("温度(℃)", font, Brushes.Red, 2, 4)
            g.DrawString("湿度(％)", font, Brushes.Blue, plot.Right - 40, 4)
            g.DrawString(TimeText(0), font, Brushes.Black, plot.Left, plot.Bottom + 4)
            g.DrawString(TimeText(n - 1), font, Brushes.Black, plot.Right - 90, plot.Bottom + 4)
        End Using

        Using tempPen As New Pen(Color.Red, 2), hrPen As New Pen(Color.Blue, 2)
            g.DrawLines(tempPen, tempPoints)
            g.DrawLines(hrPen, hrPoints)
        End Using
    End Sub

    Private Shared Function ScaleY(plot As Rectangle, value As Single, low As Single, high As Single) As Single
        Return plot.Bottom - (value - low) * plot.Height / (high - low)
    End Function

    Private Shared Function TimeText(i As Integer) As String
        Return String.Format("{0}/{1:00}/{2:00} {3:00}:{4:00}", Form1.year_dat(i), Form1.month_dat(i), Form1.day_dat(i), _
                             Form1.hour_dat(i), Form1.min_dat(i))
    End Function

End Class

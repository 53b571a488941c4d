Imports System.IO
Imports THERMOHYGROLOGGER_VB

''' <summary>
''' Tools > 設定 and 温湿度トレンドグラフ, Help > バージョン情報 and 目次.
''' </summary>
Public Class ToolHelpTests

    <Fact>
    Public Sub ChosenPortSurvivesRestartAndCancelChangesNothing()
        Dim main = Start("", "")
        Dim shown As New List(Of Integer)
        ' pick makes a dialog step that records the combo box's index on showing, sets a new one
        ' and presses the named button.
        Dim pick = Function(index As Integer, button As String) As Action(Of Form)
                       Return Sub(dialog)
                                  Dim combo = dialog.Controls.OfType(Of ComboBox)().Single()
                                  shown.Add(combo.SelectedIndex)
                                  combo.SelectedIndex = index
                                  Press(button)(dialog)
                              End Sub
                   End Function

        Answer(pick(4, "OK"))
        main.mnuToolSet.PerformClick()
        ' OK writes the index as the .dat file's first line.
        Assert.Equal("4", File.ReadAllLines(DatFile)(0))
        main.Close()

        ' Start with no arguments keeps that .dat, so the new window reads port 4.
        main = Start()
        Assert.Equal(4, main.ComPort)
        Answer(pick(7, "キャンセル"))
        main.mnuToolSet.PerformClick()
        ' Each showing takes the current port: 0 from the empty .dat at first, then 4.
        Assert.Equal({0, 4}, shown)
        Assert.Equal(4, main.ComPort)
        ' Cancel leaves both the port and the file as they were.
        Assert.Equal("4", File.ReadAllLines(DatFile)(0))
        main.Close()
    End Sub

    <Fact>
    Public Sub TrendDrawsTheReadingsFormHolds()
        ' Temperatures 12, 18 and 15 give a scale from Floor(1.2)*10 = 10 to Ceiling(1.8)*10 = 20.
        Dim main = Start("2026,12,1,10,0,12,40" & vbCrLf & "2026,12,1,10,10,18,70" & vbCrLf & "2026,12,1,10,20,15,55" & vbCrLf, "")
        Dim graph As Bitmap = Nothing
        Answer(Sub(dialog)
                   Dim box = dialog.Controls.OfType(Of PictureBox)().Single()
                   ' The box is copied while its dialog is showing, before the dialog is closed.
                   graph = New Bitmap(box.Width, box.Height)
                   box.DrawToBitmap(graph, New Rectangle(Point.Empty, box.Size))
                   dialog.Close()
               End Sub)
        main.mnuToolThermoHygroTrend.PerformClick()

        ' The temperature scale runs from 10 to 20, the humidity's from 0 to 100.
        Dim plot As New Rectangle(ThermohygrologgerTrend.MarginLeft, ThermohygrologgerTrend.MarginTop,
                                  graph.Width - ThermohygrologgerTrend.MarginLeft - ThermohygrologgerTrend.MarginRight,
                                  graph.Height - ThermohygrologgerTrend.MarginTop - ThermohygrologgerTrend.MarginBottom)
        Dim temps() As Single = {12, 18, 15}
        Dim hrs() As Single = {40, 70, 55}
        For i As Integer = 0 To 2
            ' With three readings the points sit at 0, at half and at the whole of the plot's
            ' width.
            Dim x As Single = plot.Left + i * plot.Width / 2.0F
            ' Reading 0 at 12 ℃ lies two tenths of the height above the bottom; its humidity of 40
            ' % lies 40 hundredths up.
            Assert.True(Near(graph, x, plot.Bottom - (temps(i) - 10) * plot.Height / 10, Color.Red), "temperature " & i)
            Assert.True(Near(graph, x, plot.Bottom - hrs(i) * plot.Height / 100, Color.Blue), "humidity " & i)
        Next i
        main.Close()
    End Sub

    ''' <summary>
    ''' The lines are two pixels wide and positions are rounded, so any pixel in the 3 by 3 block
    ''' around the point whose summed RGB difference from the colour is under 60 counts as a hit.
    ''' </summary>
    Private Shared Function Near(graph As Bitmap, x As Single, y As Single, expected As Color) As Boolean
        For dx As Integer = -1 To 1
            For dy As Integer = -1 To 1
                Dim c As Color = graph.GetPixel(CInt(x) + dx, CInt(y) + dy)
                If Math.Abs(CInt(c.R) - expected.R) + Math.Abs(CInt(c.G) - expected.G) + Math.Abs(CInt(c.B) - expected.B) < 60 Then Return True
            Next dy
        Next dx
        Return False
    End Function

    <Fact>
    Public Sub AboutShowsTitleAndVersion()
        Dim main = Start("", "")
        Dim labels As New List(Of String)
        Answer(Sub(dialog)
                   labels.AddRange(dialog.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                   Press("OK")(dialog)
               End Sub)
        main.mnuHelpAbout.PerformClick()

        ' The second label is the version, after About_Load's prefix.
        Assert.Equal({"データログ温湿度計用連携ツール", "バージョン 1.0.0.0"}, labels)
        main.Close()
    End Sub

    <Fact>
    Public Sub HelpHandsThePageToTheViewer()
        Dim viewer As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sh")
        Dim handed As String = viewer & ".html"
        ' The viewer script copies the page it is given to a known path, so the test can read what
        ' was handed over.
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "cp ""$1"" """ & handed & """" & vbLf)
        Process.Start("chmod", "+x " & viewer).WaitForExit()
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer)
        Dim main = Start("", "")

        main.mnuHelpIndex.PerformClick()
        ' The viewer runs as its own process, so the test polls for the copy.
        WaitFor(Function() File.Exists(handed))
        Assert.Contains("<h1>データログ温湿度計用連携ツール</h1>", File.ReadAllText(handed))
        main.Close()
    End Sub
End Class

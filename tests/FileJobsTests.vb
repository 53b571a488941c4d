Imports System.IO

''' <summary>
''' The start, the File menu's new, open, save and exit jobs, and the Edit menu.
''' </summary>
Public Class FileJobsTests
    ''' <summary>
    ''' Two readings, each ending in CRLF, the second below zero and with a whole humidity, so
    ''' TextBox1 can be compared with this text exactly.
    ''' </summary>
    Const Readings As String = "2026,12,1,10,0,21.5,45.3" & vbCrLf & "2026,12,1,10,10,-3.2,50" & vbCrLf
    Const Other As String = "2025,1,2,3,4,10.1,20.2" & vbCrLf

    Private Shared Function TempFile(Optional text As String = Nothing) As String
        ' Each call gives a fresh name in the temp folder; without text the file is not created,
        ' so a save test can see the program write it.
        Dim name As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        If text IsNot Nothing Then File.WriteAllText(name, text)
        Return name
    End Function

    <Fact>
    Public Sub StartTakesPortAndLoadsLog()
        Dim main = Start(Readings, "")

        ' With an empty .dat the port index is expected to be 0, and the log's two lines are
        ' expected both as text and as two table rows.
        Assert.Equal(0, main.ComPort)
        Assert.Equal(Readings, main.TextBox1.Text)
        Assert.Equal(2, main.logdat_num)
        Assert.Equal(2, main.DataLogSet.DataTable1.Rows.Count)
        ' The column holds Single values, so the expected value is a Single literal too.
        Assert.Equal(-3.2F, main.DataLogSet.DataTable1.Rows(1)("TempData"))
        main.Close()
    End Sub

    <Fact>
    Public Sub NewClearsOnlyAfterYes()
        Dim main = Start(Readings, "")

        ' The answer is armed before the click because the click blocks in a modal box; the
        ' watcher's timer still ticks inside that box's message loop.
        Dim asked = Answer(Press("No"))
        main.mnuFileNew.PerformClick()
        Assert.Equal({"新規"}, asked)
        Assert.Equal(Readings, main.TextBox1.Text)
        Assert.Equal(2, main.DataLogSet.DataTable1.Rows.Count)

        Answer(Press("Yes"))
        main.mnuFileNew.PerformClick()
        ' After Yes, the text, the count and the table are all emptied, and the title names new
        ' log data.
        Assert.Equal("", main.TextBox1.Text)
        Assert.Equal(0, main.logdat_num)
        Assert.Equal(0, main.DataLogSet.DataTable1.Rows.Count)
        Assert.Equal("データログ温湿度計用連携ツール : 新規ログデータ", main.Text)
        main.Close()
    End Sub

    <Fact>
    Public Sub OpenFillsGridTextAndTitle()
        Dim csv As String = TempFile(Readings)
        Dim main = Start(Other, "")

        ' A file with a header line is refused before the readings held now are cleared.
        Dim asked = Answer(Press("Yes"), Choose(TempFile("年,月,日,時,分,温度,湿度" & vbCrLf & Readings), "Open"), Press("OK"))
        ' The three steps answer the question before opening, give the file name and acknowledge
        ' the warning, whose caption is the third one captured.
        main.mnuFileOpen.PerformClick()
        Assert.Equal("注意", asked(2))
        Assert.Equal(Other, main.TextBox1.Text)
        Assert.Equal(1, main.DataLogSet.DataTable1.Rows.Count)

        Answer(Press("Yes"), Choose(csv, "Open"))
        main.mnuFileOpen.PerformClick()

        Assert.Equal(Readings, main.TextBox1.Text)
        Assert.Equal(2, main.DataLogSet.DataTable1.Rows.Count)
        Assert.Equal(2026, main.DataLogSet.DataTable1.Rows(0)("YearData"))
        Assert.Equal("データログ温湿度計用連携ツール : " & Path.GetFileName(csv), main.Text)
        main.Close()
    End Sub

    <Fact>
    Public Sub SaveRunsSaveAsFirstThenWritesThatFile()
        Dim csv As String = TempFile()
        Dim main = Start(Readings, "")

        Dim asked = Answer(Choose(csv, "Save"))
        main.mnuFileSave.PerformClick()
        ' Only the save dialog opens: the chosen file does not exist yet, so nothing asks about
        ' overwriting.
        Assert.Single(asked)
        Assert.Equal(Readings, File.ReadAllText(csv))

        File.Delete(csv)
        ' No answer is armed here, so a dialog would block the test; Save must write to the
        ' remembered name again without asking.
        main.mnuFileSave.PerformClick()
        Assert.Equal(Readings, File.ReadAllText(csv))

        ' After New the data has no file again, so Save asks for a name.
        Answer(Press("Yes"))
        main.mnuFileNew.PerformClick()
        asked = Answer(Press("Cancel"))
        ' Cancel writes nothing; the one captured dialog shows that Save asked for a name again.
        main.mnuFileSave.PerformClick()
        Assert.Single(asked)
        main.Close()
    End Sub

    <Fact>
    Public Sub SaveAsAsksBeforeOverwriting()
        Dim csv As String = TempFile(Other)
        Dim main = Start(Readings, "")

        ' The file already exists, so the save dialog is followed by an overwrite question, the
        ' second caption; No leaves its content.
        Dim asked = Answer(Choose(csv, "Save"), Press("No"))
        main.mnuFileSaveAs.PerformClick()
        Assert.Equal("ファイルの新規作成", asked(1))
        Assert.Equal(Other, File.ReadAllText(csv))

        Answer(Choose(csv, "Save"), Press("Yes"))
        main.mnuFileSaveAs.PerformClick()
        Assert.Equal(Readings, File.ReadAllText(csv))
        Assert.Equal("データログ温湿度計用連携ツール : " & Path.GetFileName(csv), main.Text)
        main.Close()
    End Sub

    <Fact>
    Public Sub ExitAndClosingRewriteTheLog()
        Dim main = Start(Readings, "")
        Answer(Press("Yes"), Choose(TempFile(Other), "Open"))
        main.mnuFileOpen.PerformClick()

        ' Exit disposes the window and writes the data it shows back to the log: Other, from the
        ' opened file, not the log's first content.
        main.mnuFileExit.PerformClick()
        Assert.True(main.IsDisposed)
        Assert.Equal(Other, File.ReadAllText(LogFile))

        ' With no arguments Start leaves the files as the last window wrote them, so the reload
        ' shows Other.
        main = Start()
        Assert.Equal(Other, main.TextBox1.Text)
        Assert.Equal(1, main.DataLogSet.DataTable1.Rows.Count)

        Answer(Press("Yes"))
        main.mnuFileNew.PerformClick()
        main.Close()
        Assert.Equal("", File.ReadAllText(LogFile))

        ' A window closed before its delayed load has run leaves the log as it was.
        main = Start(Readings, waitForLoad:=False)
        main.Close()
        Assert.Equal(Readings, File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub SelectAllAndCopyPutEveryCellOnTheClipboard()
        Dim main = Start(Readings, "")

        main.mnuEditSelectAll.PerformClick()
        ' Two rows of seven columns make 14 selected cells.
        Assert.Equal(2 * 7, main.DataGridView1.SelectedCells.Count)

        main.mnuEditCopy.PerformClick()
        Dim copied As String = Clipboard.GetText()
        ' Copied cells are tab-separated; the second row ends with the negative temperature and
        ' the whole humidity.
        Assert.Contains("2026" & vbTab & "12" & vbTab & "1" & vbTab & "10" & vbTab & "0" & vbTab & "21.5" & vbTab & "45.3", copied)
        Assert.Contains("-3.2" & vbTab & "50", copied)
        main.Close()
    End Sub
End Class

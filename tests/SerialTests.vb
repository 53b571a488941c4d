Imports System.IO

''' <summary>
''' The serial jobs, run against the logger that stubs/SerialPort.vb stands in for: it sits at
''' COM1, and its memory is a CSV file of readings.
''' </summary>
Public Class SerialTests
    ''' <summary>
    ''' One reading is already in the log, so each read is checked as appended after it.
    ''' </summary>
    Const Held As String = "2025,1,1,0,0,1.5,2.5" & vbCrLf

    ''' <summary>
    ''' Fills the logger's memory with the given number of readings ten minutes apart, the
    ''' temperatures from -20.5 up, and returns them.
    ''' </summary>
    Private Shared Function Logger(count As Integer) As String()
        Dim memory As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        Dim readings = Enumerable.Range(0, count).Select(
            Function(k)
                ' Reading k is taken 10k minutes after midnight on 1 January 2026, so k = 0 gives
                ' 2026,1,1,0,0.
                Dim taken As Date = #1/1/2026#.AddMinutes(10 * k)
                ' Temperatures cycle from -20.5 to 19.5 every 41 readings; the invariant culture
                ' keeps the decimal point a period, as the port parses it.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6}",
                                     taken.Year, taken.Month, taken.Day, taken.Hour, taken.Minute, k Mod 41 - 20.5, k Mod 60 + 30.3)
            End Function).ToArray()
        File.WriteAllLines(memory, readings)
        ' The port opens only when its name equals this variable and the memory file exists.
        Environment.SetEnvironmentVariable("THERMOHYGROLOGGER_PORT", "COM1")
        Environment.SetEnvironmentVariable("THERMOHYGROLOGGER_EEPROM", memory)
        Return readings
    End Function

    Private Shared Function ReadItemsEnabled(main As THERMOHYGROLOGGER_VB.Form1) As Boolean()
        Return {main.mnuToolLogRead1.Enabled, main.mnuToolLogRead2.Enabled, main.mnuToolLogRead3.Enabled, main.mnuToolEEPROMErase.Enabled}
    End Function

    <Fact>
    Public Sub ConnectOpensTheChosenPortOrSaysWhy()
        Logger(3)

        ' Index -1 leaves no port chosen, so joining only shows a message captioned 接続.
        Dim main = Start("", "-1")
        Dim asked = Answer(Press("OK"))
        main.mnuFileJoin.PerformClick()
        Assert.Equal({"接続"}, asked)
        main.Close()

        ' Index 2 names COM3, not COM1, so Open throws; the caution message appears and all four
        ' items stay disabled.
        main = Start("", "2")
        asked = Answer(Press("OK"))
        main.mnuFileJoin.PerformClick()
        Assert.Equal({"注意"}, asked)
        Assert.Equal({False, False, False, False}, ReadItemsEnabled(main))
        main.Close()

        ' Index 0 names COM1, which matches: no dialog opens and all four items are enabled.
        main = Start("", "0")
        main.mnuFileJoin.PerformClick()
        Assert.Equal("接続中", main.ToolStripStatusLabel1.Text)
        Assert.Equal({True, True, True, True}, ReadItemsEnabled(main))
        main.Close()
    End Sub

    <Fact>
    Public Sub DisconnectClosesThePort()
        Logger(3)
        Dim main = Start("", "0")
        main.mnuFileJoin.PerformClick()

        main.mnuFileDisJoin.PerformClick()
        Assert.Equal({False, False, False, False}, ReadItemsEnabled(main))
        Assert.Equal("", main.ToolStripStatusLabel1.Text)

        ' The port opens again only once it was closed.
        main.mnuFileJoin.PerformClick()
        ' This succeeds only because Close cleared the open flag; a second Open on an open port
        ' throws.
        Assert.Equal("接続中", main.ToolStripStatusLabel1.Text)
        main.Close()
    End Sub

    <Fact>
    Public Sub ReadsAppendTheNewestReadings()
        ' 1009 readings is one more than the second read's 1008, so the third read, which has no
        ' limit, returns all of them.
        Dim memory = Logger(1009)
        Dim main = Start(Held, "0")
        main.mnuFileJoin.PerformClick()
        Dim expected As String = Held
        Dim rows As Integer = 1

        For Each read In {Tuple.Create(main.mnuToolLogRead1, 144), Tuple.Create(main.mnuToolLogRead2, 1008), Tuple.Create(main.mnuToolLogRead3, 1009)}
            read.Item1.PerformClick()
            ' Each read appends the newest n readings, oldest first, each ended by CRLF.
            expected &= String.Concat(memory.Skip(memory.Length - read.Item2).Select(Function(line) line & vbCrLf))
            ' Records arrive on a worker thread one at a time, 80000 \ BaudRate ms apart (8 ms at
            ' 9600 baud), so the text grows while the test waits.
            WaitFor(Function() main.TextBox1.Text.Length >= expected.Length)
            Assert.Equal(expected, main.TextBox1.Text)
            Assert.Equal("読み込み件数：" & read.Item2, main.ToolStripStatusLabel2.Text)

            WaitFor(Function() read.Item1.Enabled)
            ' The batch's first reading lies below zero in each of the three reads.
            Dim first As String = memory(memory.Length - read.Item2)
            ' rows counts the rows before this batch, so it indexes the batch's first; for the
            ' first read that is k = 865, 865 Mod 41 = 4, temperature -16.5.
            Assert.Equal(Single.Parse(first.Split(","c)(5), Globalization.CultureInfo.InvariantCulture), main.DataLogSet.DataTable1.Rows(rows)("TempData"))
            rows += read.Item2
            Assert.Equal(rows, main.DataLogSet.DataTable1.Rows.Count)
        Next read

        File.WriteAllText(Environment.GetEnvironmentVariable("THERMOHYGROLOGGER_EEPROM"), "")
        Dim asked = Answer(Press("OK"))
        ' With an empty memory the logger sends nothing, so the program shows a message captioned
        ' データ読み込み(過去1日) and adds no row.
        main.mnuToolLogRead1.PerformClick()
        WaitFor(Function() main.mnuToolLogRead1.Enabled)
        Assert.Equal({"データ読み込み(過去1日)"}, asked)
        Assert.Equal(rows, main.DataLogSet.DataTable1.Rows.Count)
        main.Close()
    End Sub

    <Fact>
    Public Sub EraseEmptiesTheLoggerOnlyAfterYes()
        Dim memory = Logger(3)
        Dim eeprom As String = Environment.GetEnvironmentVariable("THERMOHYGROLOGGER_EEPROM")
        Dim main = Start(Held, "0")
        main.mnuFileJoin.PerformClick()

        Answer(Press("No"))
        main.mnuToolEEPROMErase.PerformClick()
        Threading.Thread.Sleep(500)
        Assert.Equal(memory, File.ReadAllLines(eeprom))
        Assert.Equal(Held, main.TextBox1.Text)

        Dim asked = Answer(Press("Yes"))
        main.mnuToolEEPROMErase.PerformClick()
        ' Yes sends the erase command, which empties the memory file on a worker thread; the
        ' window's text is emptied too.
        WaitFor(Function() File.ReadAllText(eeprom) = "")
        Assert.Equal({"EEPROM データ完全消去"}, asked)
        Assert.Equal("", main.TextBox1.Text)
        main.Close()
    End Sub
End Class

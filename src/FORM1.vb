' Runs a Windows Forms front end for a temperature and humidity data logger reached over a serial
' port. Each reading is kept in seven parallel arrays, as a text line in TextBox1 and as a row in
' DataLogSet.DataTable1. On start, the COM port index comes from the .dat file beside the program
' and the saved log is parsed from the .log file; on exit, TextBox1 is written back to that log. A
' read command sends SAR1, SAR2 or SAR3, and SerialPort1_DataReceived then decodes 8-byte records
' on the port's thread, stores them in the arrays and appends text through BeginInvoke.
' DispRenew_Timer1_Tick adds the new table rows once the record count stops growing, while
' ReceiveItemDisable and ReceiveItemEnable block New, Open and further commands for the length of
' a read.
Imports System.IO
Imports System.IO.Ports
Imports System.Text

Public Class Form1
    ''' <summary>
    ''' Index of the COM port; FileJoin maps 0 to 19 onto COM1 to COM20 and refuses to connect on
    ''' -1. Form1_Load sets it from the first line of the .dat file.
    ''' </summary>
    Public ComPort As Integer
    Public nlReceive As String
    ''' <summary>
    ''' Line end appended to every command sent; FileJoin sets it and nlReceive to CR.
    ''' </summary>
    Public nlTransmit As String
    ''' <summary>
    ''' Set True just before a read command is sent and cleared by each received record, so the
    ''' read's timeout tick can tell whether anything arrived.
    ''' </summary>
    Public TerminalError As Boolean

    ''' <summary>
    ''' Record count computed in the CtrRead branch of SerialPort1_DataReceived as d(3)*256+d(2).
    ''' </summary>
    Public DataKensuu As Integer
    ''' <summary>
    ''' Holds DataReceiveKonkai as it stood at the previous DispRenew tick; when the two are equal,
    ''' the transfer is taken as finished.
    ''' </summary>
    Public DataReceiveZenkai As Integer
    ''' <summary>
    ''' Number of records stored during the current read.
    ''' </summary>
    Public DataReceiveKonkai As Integer
    ''' <summary>
    ''' When True, the next DataReceived event consumes its records only to compute DataKensuu and
    ''' then clears the flag.
    ''' </summary>
    Public CtrRead As Boolean

    Dim fileFilter As String = "データログ温湿度計用連携ツールログデータ|*.csv|すべてのファイル|*.*"
    ''' <summary>
    ''' Full path that FileSave writes to; FileOpen and FileSaveAs set it.
    ''' </summary>
    Dim currentFileName As String
    Dim title As String = "データログ温湿度計用連携ツール"
    ''' <summary>
    ''' Name shown in the title bar; while it equals newFileName, FileSave goes to FileSaveAs
    ''' instead.
    ''' </summary>
    Public FileName As String = "新規ログデータ"
    Dim newFileName As String = "新規ログデータ"

    Dim datPath As String = My.Application.Info.DirectoryPath & "\THERMOHYGROLOGGER.dat"
    ''' <summary>
    ''' Settings lines; Form1_Load reads and DataFileWrite writes only dat(0) and dat(1), with
    ''' dat(0) holding the COM port index.
    ''' </summary>
    Public dat(105) As String

    Dim logPath As String = My.Application.Info.DirectoryPath & "\THERMOHYGROLOGGER.log"
    ''' <summary>
    ''' Set once Initialise_Timer1_Tick has put the whole log into TextBox1. FileExit writes the
    ''' log only after that.
    ''' </summary>
    Dim logLoaded As Boolean

    ''' <summary>
    ''' Seven parallel arrays of 100001 slots each; slot i across all of them is one reading, and
    ''' logdat_num counts the filled slots.
    ''' </summary>
    Public year_dat(100000) As Integer
    Public month_dat(100000) As Integer
    Public day_dat(100000) As Integer
    Public hour_dat(100000) As Integer
    Public min_dat(100000) As Integer
    Public temp_dat(100000) As Single
    Public hr_dat(100000) As Single
    ''' <summary>
    ''' Cap on readings, set to 100000 in Form1_Load; at the cap, further readings add no table
    ''' rows.
    ''' </summary>
    Public logbufMAXKensuu As Integer
    Public logdat_num As Integer
    ''' <summary>
    ''' Value of logdat_num when a read began; DispRenew_Timer1_Tick adds table rows from this index
    ''' up.
    ''' </summary>
    Public logdat_num_dispbak As Integer

    Dim helpFileName As String = "THERMOHYGROLOGGER.html"

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim fs As FileStream
        Dim dat_f As String
        Dim i As Integer

        ' Set before Initialise_Timer1 starts, since the log load compares against it.
        logbufMAXKensuu = 100000

        ' Default so that an empty or new .dat file yields ComPort 0, which is COM1.
        dat(0) = "0"

        Try
            ' OpenOrCreate makes an empty .dat file on first run so the reader below has a file to
            ' open.
            fs = New FileStream(datPath, FileMode.OpenOrCreate)
            fs.Close()

        Catch ex As Exception
            MessageBox.Show("DATAファイルが作成できません。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        End Try

        Using sr = New System.IO.StreamReader(datPath, System.Text.Encoding.Default)
            i = 0
            ' Reads at most two lines and stops at end of file; a blank file leaves dat(0) at its
            ' default.
            Do
                dat_f = sr.ReadLine()
                If dat_f IsNot Nothing Then
                    dat(i) = dat_f
                    i = i + 1
                End If
            Loop Until sr.Peek() = -1 Or i = 2
        End Using

        ' CInt throws if the first line is not a number.
        ComPort = CInt(dat(0))

        ' Read and erase stay off until FileJoin opens the port.
        mnuToolLogRead1.Enabled = False
        mnuToolLogRead2.Enabled = False
        mnuToolLogRead3.Enabled = False
        mnuToolEEPROMErase.Enabled = False

        ToolStripStatusLabel1.Text = "ログデータ読み込み中"
        ToolStripStatusLabel2.Text = ""

        ' The log file is loaded by the first tick of this timer rather than here in Load.
        Initialise_Timer1.Enabled = True
    End Sub

    Private Sub Initialise_Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Initialise_Timer1.Tick
        Dim fs As FileStream
        Dim strSplitCol As String = ","
        Dim cols() As Char = strSplitCol.ToCharArray()
        Dim dat_c() As String
        Dim dat_logS As String

        ' Disabled first so the tick runs only once.
        Initialise_Timer1.Enabled = False

        Try
            fs = New FileStream(logPath, FileMode.OpenOrCreate)
            fs.Close()

        Catch ex As Exception
            MessageBox.Show("ログファイルが作成できません。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        End Try

        ' Count and table are reset so rows are not doubled.
        logdat_num = 0
        DataLogSet.DataTable1.Clear()

        Using sr = New System.IO.StreamReader(logPath, System.Text.Encoding.Default)
            Do While sr.Peek() >= 0
                dat_logS = sr.ReadLine()
                ' Each line must hold seven comma-separated fields: year, month, day, hour,
                ' minute, temperature, humidity; a short line or a non-number throws below.
                dat_c = dat_logS.Split(cols)

                ' The arrays are written before the cap check, so past 100000 lines each further
                ' reading overwrites slot 100000 while the count stays.
                year_dat(logdat_num) = CInt(dat_c(0))
                month_dat(logdat_num) = CInt(dat_c(1))
                day_dat(logdat_num) = CInt(dat_c(2))
                hour_dat(logdat_num) = CInt(dat_c(3))
                min_dat(logdat_num) = CInt(dat_c(4))
                temp_dat(logdat_num) = Single.Parse(dat_c(5))
                hr_dat(logdat_num) = Single.Parse(dat_c(6))

                ' Only readings under the cap become table rows and are counted.
                If logdat_num < logbufMAXKensuu Then
                    DataLogSet.DataTable1.AddDataTable1Row(CInt(dat_c(0)), CInt(dat_c(1)), CInt(dat_c(2)), _
                                                            CInt(dat_c(3)), CInt(dat_c(4)), CSng(dat_c(5)), CSng(dat_c(6)))

                    logdat_num = logdat_num + 1
                End If
            Loop
            sr.Close()
        End Using

        Using sr = New System.IO.StreamReader(logPath, System.Text.Encoding.Default)
            ' The text box gets the whole file whatever the cap, and it is this text that FileExit
            ' writes back.
            TextBox1.Text = sr.ReadToEnd()
            sr.Close()
        End Using
        logLoaded = True

        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub mnuFileJoin_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileJoin.Click
        FileJoin()
    End Sub

    Private Sub mnuFileDisJoin_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileDisJoin.Click
        FileDisJoin()
    End Sub

    Private Sub mnuFileNew_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileNew.Click
        FileNew()
    End Sub

    Private Sub mnuFileOpen_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileOpen.Click
        FileOpen()
    End Sub

    Private Sub mnuFileSave_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileSave.Click
        FileSave()
    End Sub

    Private Sub mnuFileSaveAs_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileSaveAs.Click
        FileSaveAs()
    End Sub

    Private Sub mnuFileExit_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileExit.Click
        ' FileExit runs here and again from FormClosing when Close raises it, writing the same
        ' text twice.
        FileExit()
        Me.Close()
    End Sub

    Private Sub mnuEditCopy_Click(sender As System.Object, e As System.EventArgs) Handles mnuEditCopy.Click
        EditCopy()
    End Sub

    Private Sub mnuEditSelectAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuEditSelectAll.Click
        EditSelectAll()
    End Sub

    Private Sub mnuToolLogRead1_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolLogRead1.Click
        ToolLogRead1()
    End Sub

    Private Sub mnuToolLogRead2_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolLogRead2.Click
        ToolLogRead2()
    End Sub

    Private Sub mnuToolLogRead3_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolLogRead3.Click
        ToolLogRead3()
    End Sub

    Private Sub mnuToolEEPROMErase_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolEEPROMErase.Click
        ToolEEPROMErase()
    End Sub

    Private Sub mnuToolThermoHygroTrend_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolThermoHygroTrend.Click
        ToolThermoHygroTrend()
    End Sub

    Private Sub mnuToolSet_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolSet.Click
        ToolSet()
    End Sub

    Private Sub mnuHelpIndex_Click(sender As System.Object, e As System.EventArgs) Handles mnuHelpIndex.Click
        HelpIndex()
    End Sub

    Private Sub mnuHelpAbout_Click(sender As System.Object, e As System.EventArgs) Handles mnuHelpAbout.Click
        HelpAbout()
    End Sub

    Private Sub Form1_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Handles every close, including the window's close button, so the log is written on each
        ' exit path.
        FileExit()
    End Sub

    Private Sub FileJoin()
        ' -1 marks a port that has not been set.
        If ComPort = -1 Then
            MessageBox.Show("COMポートを設定してください。", "接続", MessageBoxButtons.OK)
            Exit Sub
        End If

        ' Index n selects COM(n+1), for example 4 gives COM5; a value outside 0 to 19 leaves
        ' PortName as it was.
        Select Case ComPort
            Case 0
                SerialPort1.PortName = "COM1"
            Case 1
                SerialPort1.PortName = "COM2"
            Case 2
                SerialPort1.PortName = "COM3"
            Case 3
                SerialPort1.PortName = "COM4"
            Case 4
                SerialPort1.PortName = "COM5"
            Case 5
                SerialPort1.PortName = "COM6"
            Case 6
                SerialPort1.PortName = "COM7"
            Case 7
                SerialPort1.PortName = "COM8"
            Case 8
                SerialPort1.PortName = "COM9"
            Case 9
                SerialPort1.PortName = "COM10"
            Case 10
                SerialPort1.PortName = "COM11"
            Case 11
                SerialPort1.PortName = "COM12"
            Case 12
                SerialPort1.PortName = "COM13"
            Case 13
                SerialPort1.PortName = "COM14"
            Case 14
                SerialPort1.PortName = "COM15"
            Case 15
                SerialPort1.PortName = "COM16"
            Case 16
                SerialPort1.PortName = "COM17"
            Case 17
                SerialPort1.PortName = "COM18"
            Case 18
                SerialPort1.PortName = "COM19"
            Case 19
                SerialPort1.PortName = "COM20"
        End Select

        nlReceive = vbCr
        nlTransmit = vbCr

        Err.Clear()

        Try
            SerialPort1.Open()

            ' Drops bytes queued before connecting so they are not decoded as records.
            SerialPort1.DiscardInBuffer()

            mnuFileJoin.Enabled = False
            mnuToolLogRead1.Enabled = True
            mnuToolLogRead2.Enabled = True
            mnuToolLogRead3.Enabled = True
            mnuToolEEPROMErase.Enabled = True
            mnuToolThermoHygroTrend.Enabled = True
            ToolStripStatusLabel1.Text = "接続中"

        Catch ex As Exception
            SerialPort1.Close()
            MessageBox.Show("COMポートがオープンできません。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Menus return to the disconnected state so Join can be tried again.
            mnuFileJoin.Enabled = True
            mnuToolLogRead1.Enabled = False
            mnuToolLogRead2.Enabled = False
            mnuToolLogRead3.Enabled = False
            mnuToolEEPROMErase.Enabled = False
            mnuToolThermoHygroTrend.Enabled = True
            ToolStripStatusLabel1.Text = ""
        End Try
    End Sub

    Private Sub FileDisJoin()
        ' Menus return to the same state as after a failed Join.
        SerialPort1.Close()

        mnuFileJoin.Enabled = True
        mnuToolLogRead1.Enabled = False
        mnuToolLogRead2.Enabled = False
        mnuToolLogRead3.Enabled = False
        mnuToolEEPROMErase.Enabled = False
        mnuToolThermoHygroTrend.Enabled = True
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub FileNew()
        Dim dr As DialogResult
        Dim i As Integer

        ' With an empty text box nothing is reset, not even the title.
        If TextBox1.Text <> "" Then
            dr = MessageBox.Show("ログを消去します。よろしいですか?", "新規", MessageBoxButtons.YesNo)

            If dr <> Windows.Forms.DialogResult.Yes Then
                Exit Sub
            End If

            ' Clears slots 0 through logdat_num inclusive, one past the last reading, and then
            ' resets the count.
            For i = 0 To logdat_num
                year_dat(i) = Nothing
                month_dat(i) = Nothing
                day_dat(i) = Nothing
                hour_dat(i) = Nothing
                min_dat(i) = Nothing
                temp_dat(i) = Nothing
                hr_dat(i) = Nothing
            Next i

            logdat_num = 0

            TextBox1.Text = ""

            DataLogSet.DataTable1.Clear()

            Me.Text = title & " : " & newFileName
            ' Restoring the placeholder name makes the next Save ask for a file name.
            FileName = newFileName
        End If
    End Sub

    Private Sub FileOpen()
        Dim dr As DialogResult
        Dim i As Integer
        Dim strSplitCol As String = ","
        Dim cols() As Char = strSplitCol.ToCharArray()
        Dim dat_c() As String
        Dim dat_logS As String
        Dim dat_chk() As Single

        If TextBox1.Text <> "" Then
            dr = MessageBox.Show("ログを保存せずに閉じますか?", "データログ温湿度計用連携ツール", MessageBoxButtons.YesNo)

            If dr <> Windows.Forms.DialogResult.Yes Then
                Exit Sub
            End If
        End If

        OpenFileDialog1.Filter = fileFilter

        ' Clears the dialog's default file name so the name field opens blank.
        If OpenFileDialog1.FileName = "OpenFileDialog1" Then
            OpenFileDialog1.FileName = ""
        End If

        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Every line is converted once before anything is cleared, so a file that is not a log
            ' leaves the readings held now as they are.
            Try
                For Each dat_logS In System.IO.File.ReadAllLines(OpenFileDialog1.FileName, System.Text.Encoding.Default)
                    dat_c = dat_logS.Split(cols)
                    dat_chk = {CInt(dat_c(0)), CInt(dat_c(1)), CInt(dat_c(2)), CInt(dat_c(3)), CInt(dat_c(4)), Single.Parse(dat_c(5)), Single.Parse(dat_c(6))}
                Next
            Catch ex As Exception
                MessageBox.Show("ログデータが読み込めません。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End Try

            ' Set only after the check above passes, so a rejected file leaves the save target
            ' unchanged.
            currentFileName = OpenFileDialog1.FileName

            For i = 0 To logdat_num
                year_dat(i) = Nothing
                month_dat(i) = Nothing
                day_dat(i) = Nothing
                hour_dat(i) = Nothing
                min_dat(i) = Nothing
                temp_dat(i) = Nothing
                hr_dat(i) = Nothing
            Next i

            logdat_num = 0
            TextBox1.Text = ""
            DataLogSet.DataTable1.Clear()

            ' Same parse and same cap as Initialise_Timer1_Tick.
            Using sr = New System.IO.StreamReader(OpenFileDialog1.FileName, System.Text.Encoding.Default)
                Do While sr.Peek() >= 0
                    dat_logS = sr.ReadLine()
                    dat_c = dat_logS.Split(cols)

                    year_dat(logdat_num) = CInt(dat_c(0))
                    month_dat(logdat_num) = CInt(dat_c(1))
                    day_dat(logdat_num) = CInt(dat_c(2))
                    hour_dat(logdat_num) = CInt(dat_c(3))
                    min_dat(logdat_num) = CInt(dat_c(4))
                    temp_dat(logdat_num) = Single.Parse(dat_c(5))
                    hr_dat(logdat_num) = Single.Parse(dat_c(6))

                    If logdat_num < logbufMAXKensuu Then
                        DataLogSet.DataTable1.AddDataTable1Row(CInt(dat_c(0)), CInt(dat_c(1)), CInt(dat_c(2)), _
                                                                CInt(dat_c(3)), CInt(dat_c(4)), CSng(dat_c(5)), CSng(dat_c(6)))

                        logdat_num = logdat_num + 1
                    End If
                Loop
                sr.Close()
            End Using

            ' The file is read a second time, whole, for the text box.
            Using sr = New System.IO.StreamReader(OpenFileDialog1.FileName, System.Text.Encoding.Default)
                TextBox1.Text = sr.ReadToEnd()
                sr.Close()
            End Using

            ' Title, FileName and both dialogs take the opened file's name and folder, so Save
            ' writes back to it.
            Me.Text = title & " : " & My.Computer.FileSystem.GetFileInfo(currentFileName).Name
            FileName = My.Computer.FileSystem.GetFileInfo(currentFileName).Name
            OpenFileDialog1.FileName = FileName
            OpenFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(currentFileName).DirectoryName
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(currentFileName).DirectoryName
        End If
    End Sub

    Private Sub FileSave()
        ' The placeholder name means no file has been chosen yet.
        If FileName = newFileName Then
            FileSaveAs()
            Exit Sub
        End If

        ' With empty text nothing is written, and the file keeps its old contents.
        If TextBox1.Text <> "" Then
            Using sw = New System.IO.StreamWriter(currentFileName, False, System.Text.Encoding.Default)
                sw.Write(TextBox1.Text)

                'ファイルへの書き込みを行う
                'StreamWriterを閉じる
                sw.Close()

                Me.Text = title & " : " & My.Computer.FileSystem.GetFileInfo(currentFileName).Name
            End Using
        End If
    End Sub

    Private Sub FileSaveAs()
        Dim dr As DialogResult

        SaveFileDialog1.FileName = FileName
        ' The dialog's own overwrite prompt is off; the Yes/No check below asks instead.
        SaveFileDialog1.OverwritePrompt = False

        SaveFileDialog1.Filter = fileFilter

        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If System.IO.File.Exists(SaveFileDialog1.FileName) Then
                dr = MessageBox.Show("同じ名前のファイルがあります。上書きしますか?", "ファイルの新規作成", MessageBoxButtons.YesNo)

                If dr <> Windows.Forms.DialogResult.Yes Then
                    Exit Sub
                End If
            End If

            ' Empty text saves nothing and keeps the current file name.
            If TextBox1.Text <> "" Then
                Using sw = New System.IO.StreamWriter(SaveFileDialog1.FileName, False, System.Text.Encoding.Default)
                    sw.Write(TextBox1.Text)

                    sw.Close()

                    ' The save target changes only after the write has gone through.
                    currentFileName = SaveFileDialog1.FileName

                    Me.Text = title & " : " & My.Computer.FileSystem.GetFileInfo(currentFileName).Name
                    FileName = My.Computer.FileSystem.GetFileInfo(currentFileName).Name
                    OpenFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(currentFileName).DirectoryName
                    SaveFileDialog1.FileName = FileName
                    SaveFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(currentFileName).DirectoryName

                End Using
            End If
        End If
    End Sub

    Private Sub FileExit()
        ' On exit the log file is replaced with the current text, and Initialise_Timer1_Tick
        ' reloads it on the next start. A log that was never loaded, or failed to load, is kept.
        If Not logLoaded Then Exit Sub

        ' False truncates the log before the text is written.
        Using sw = New System.IO.StreamWriter(logPath, False, System.Text.Encoding.Default)
            sw.Write(TextBox1.Text)

            sw.Close()
        End Using
    End Sub

    Private Sub EditCopy()

        ' Copies the grid's selected cells; EditSelectAll selects every cell first when the whole
        ' log is wanted.
        Clipboard.SetDataObject(DataGridView1.GetClipboardContent)

    End Sub

    Private Sub EditSelectAll()

        DataGridView1.SelectAll()

    End Sub

    Private Sub SerialPort1_DataReceived(sender As System.Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        Dim d(0 To 8) As Byte
        Dim year_num As Integer
        Dim month_num As Integer
        Dim day_num As Integer
        Dim hour_num As Integer
        Dim min_num As Integer
        Dim temp_int As Integer
        Dim hr_int As Integer
        Dim temp_dec As Integer
        Dim hr_dec As Integer
        Dim buff As String
        Dim time_size As Integer
        Dim i As Integer
        Dim temp_num As Single
        Dim hr_num As Single

        ' Counts whole 8-byte records only; for example, 19 waiting bytes give 2 records, and the
        ' other 3 bytes wait for the next event.
        time_size = SerialPort1.BytesToRead \ 8

        ' From here a failing statement is skipped and the next one runs, so one bad record does
        ' not end the loop.
        On Error Resume Next

        ' Count mode: records are consumed only to compute DataKensuu, for example d(2)=44 and
        ' d(3)=1 give 1*256+44 = 300, and none are stored.
        If CtrRead Then
            For i = 1 To time_size
                TerminalError = False

                SerialPort1.Read(d, 0, 8)

                year_num = d(0)
                month_num = d(1)
                day_num = d(2)
                hour_num = d(3)
                min_num = d(4)
                temp_int = d(5)
                hr_int = d(6)
                temp_dec = d(7)

                DataKensuu = hour_num * 256 + day_num
            Next i

            ' Zero skips the storing loop below for this event, and clearing the flag lets later
            ' events store records.
            time_size = 0
            CtrRead = False
        End If

        For i = 1 To time_size
            TerminalError = False

            ' d has nine slots; this read fills only 0 to 7.
            SerialPort1.Read(d, 0, 8)

            year_num = d(0)
            ' Byte 0 holds the year as an offset from 2000.
            year_num = year_num + 2000
            month_num = d(1)
            day_num = d(2)
            hour_num = d(3)
            min_num = d(4)
            temp_int = d(5)
            hr_int = d(6)
            ' Byte 7 packs both decimals, for example 37 (hex 25) gives temp_dec 2 and hr_dec 5.
            temp_dec = d(7) \ 16    '上位4ビット
            hr_dec = d(7) Mod 16     '下位4ビット

            ' Bit 7 of d(5) is the temperature sign. For example, d(5)=133 with temp_dec=2 gives
            ' -(133 Mod 128).2 = -5.2, and d(5)=25 with temp_dec=5 gives 25.5.
            If (temp_int \ 128) = &H0 Then
                temp_num = Single.Parse(CStr(temp_int) + "." + CStr(temp_dec))
            Else
                temp_num = Single.Parse(CStr(temp_int Mod 128) + "." + CStr(temp_dec)) * -1
            End If

            ' For example, d(6)=60 with hr_dec=3 gives 60.3.
            hr_num = Single.Parse(CStr(hr_int) + "." + CStr(hr_dec))

            ' The arrays are filled here on the port's thread; DispRenew_Timer1_Tick turns these
            ' slots into table rows later.
            year_dat(logdat_num) = year_num
            month_dat(logdat_num) = month_num
            day_dat(logdat_num) = day_num
            hour_dat(logdat_num) = hour_num
            min_dat(logdat_num) = min_num
            temp_dat(logdat_num) = temp_num
            hr_dat(logdat_num) = hr_num

            ' Same seven-field comma layout that the log file is parsed with, so text saved from
            ' here loads back in.
            buff = CStr(year_num) + "," + CStr(month_num) + "," + CStr(day_num) + "," + CStr(hour_num) + "," + CStr(min_num) + "," + CStr(temp_num) + "," + CStr(hr_num)

            ' DataReceived runs off the UI thread, so the text box is updated through BeginInvoke.
            BeginInvoke(New AppendLineDelegate(AddressOf AppendLine), buff + vbCrLf)

            ' DispRenew_Timer1_Tick watches this count to tell when the transfer has stopped.
            DataReceiveKonkai = DataReceiveKonkai + 1

            logdat_num = logdat_num + 1
        Next i
    End Sub

    Private Delegate Sub AppendLineDelegate(ByVal line_editbuff As String)

    Private Sub AppendLine(ByVal line_editbuff As String)

        ' Shows the running count of records received in this read.
        ToolStripStatusLabel2.Text = "読み込み件数：" + DataReceiveKonkai.ToString + ""

        ' logdat_num is read when the queued call runs, so lines stop being appended once the
        ' arrays reach the cap.
        If logdat_num < logbufMAXKensuu Then
            TextBox1.Text = TextBox1.Text + line_editbuff
        End If
    End Sub

    Private Sub DispRenew_Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles DispRenew_Timer1.Tick
        Dim i As Integer

        ' If no record arrived since the last tick, the transfer is taken as finished; a first
        ' tick that sees no record at all also ends the read.
        If DataReceiveZenkai = DataReceiveKonkai Then
            ' Adds the slots from the start index to the last filled one, for example start 120
            ' with 30 records received adds rows 120 to 149.
            For i = logdat_num_dispbak To logdat_num - 1
                ' Tests the total count rather than i, so either all the new readings are added or
                ' none are.
                If logdat_num < logbufMAXKensuu Then
                    DataLogSet.DataTable1.AddDataTable1Row(year_dat(i), month_dat(i), _
                                                           day_dat(i), hour_dat(i), _
                                                           min_dat(i), temp_dat(i), hr_dat(i))
                End If
            Next i

            ' The timer stays off until the next read command starts it again.
            DispRenew_Timer1.Enabled = False
            ToolStripStatusLabel2.Text = ""

            '読み込み完了
            ReceiveItemEnable()
        Else
            '読み込み中
            DataReceiveZenkai = DataReceiveKonkai
        End If
    End Sub

    Private Sub ToolLogRead1()
        ' Stale bytes are dropped so the reply is decoded on 8-byte record boundaries.
        SerialPort1.DiscardInBuffer()

        DataReceiveZenkai = 0
        DataReceiveKonkai = 0
        ' Remembers where the new readings will start so DispRenew_Timer1_Tick adds only those
        ' rows.
        logdat_num_dispbak = logdat_num
        DispRenew_Timer1.Enabled = True

        Try
            ReceiveItemDisable()

            ' The first received record clears this; if it is still True when the read timer
            ' ticks, an error is shown.
            TerminalError = True
            SerialPort1.Write("SAR1" + nlTransmit) 'データ読み込み(過去1日)

            ' Timeout whose single tick checks TerminalError.
            ToolLogRead1_Timer1.Enabled = True
        Catch ex As Exception
            ' If Write fails, the menus come back at once.
            ReceiveItemEnable()
        End Try
    End Sub

    Private Sub ToolLogRead1_Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles ToolLogRead1_Timer1.Tick
        Dim dr1 As DialogResult

        ' Disabled first so the timeout fires only once per read.
        ToolLogRead1_Timer1.Enabled = False

        ' No record arrived before the timeout.
        If TerminalError Then
            TerminalError = False
            ToolStripStatusLabel2.Text = ""

            dr1 = MessageBox.Show("通信エラー", "データ読み込み(過去1日)", MessageBoxButtons.OK)

            If dr1 <> Windows.Forms.DialogResult.OK Then
                ReceiveItemEnable()
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as ToolLogRead1, but sending SAR2.
    ''' </summary>
    Private Sub ToolLogRead2()
        SerialPort1.DiscardInBuffer()

        DataReceiveZenkai = 0
        DataReceiveKonkai = 0
        logdat_num_dispbak = logdat_num
        DispRenew_Timer1.Enabled = True

        Try
            ReceiveItemDisable()

            TerminalError = True
            SerialPort1.Write("SAR2" + nlTransmit) 'データ読み込み(過去7日)

            ToolLogRead2_Timer1.Enabled = True
        Catch ex As Exception
            ReceiveItemEnable()
        End Try
    End Sub

    ''' <summary>
    ''' Same timeout check as ToolLogRead1_Timer1_Tick, for the SAR2 read.
    ''' </summary>
    Private Sub ToolLogRead2_Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles ToolLogRead2_Timer1.Tick
        Dim dr2 As DialogResult

        ToolLogRead2_Timer1.Enabled = False

        If TerminalError Then
            TerminalError = False
            ToolStripStatusLabel2.Text = ""

            dr2 = MessageBox.Show("通信エラー", "データ読み込み(過去7日)", MessageBoxButtons.OK)

            If dr2 <> Windows.Forms.DialogResult.OK Then
                ReceiveItemEnable()
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as ToolLogRead1, but sending SAR3.
    ''' </summary>
    Private Sub ToolLogRead3()
        SerialPort1.DiscardInBuffer()

        DataReceiveZenkai = 0
        DataReceiveKonkai = 0
        logdat_num_dispbak = logdat_num
        DispRenew_Timer1.Enabled = True

        Try
            ReceiveItemDisable()

            TerminalError = True
            SerialPort1.Write("SAR3" + nlTransmit) 'データ読み込み(全件)

            ToolLogRead3_Timer1.Enabled = True
        Catch ex As Exception
            ReceiveItemEnable()
        End Try
    End Sub

    ''' <summary>
    ''' Same timeout check as ToolLogRead1_Timer1_Tick, for the SAR3 read.
    ''' </summary>
    Private Sub ToolLogRead3_Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles ToolLogRead3_Timer1.Tick
        Dim dr3 As DialogResult

        ToolLogRead3_Timer1.Enabled = False

        If TerminalError Then
            TerminalError = False
            ToolStripStatusLabel2.Text = ""

            dr3 = MessageBox.Show("通信エラー", "データ読み込み(全件)", MessageBoxButtons.OK)

            If dr3 <> Windows.Forms.DialogResult.OK Then
                ReceiveItemEnable()
                Exit Sub
            End If
        End If
    End Sub

    Private Sub ToolEEPROMErase()
        Dim dret As DialogResult

        dret = MessageBox.Show("EEPROM内のログデータは完全に消去されます。よろしいですか？" + vbCrLf + _
                               "※EEPROM データ消去中は、データログ温湿度計のLCDパネルに" + vbCrLf + _
                               "｢ EEPROM ERASE!! ｣のメッセージが表示されます。", _
                               "EEPROM データ完全消去", MessageBoxButtons.YesNo)

        ' Only an explicit No aborts.
        If dret = Windows.Forms.DialogResult.No Then Exit Sub

        SerialPort1.DiscardInBuffer()

        Try
            ' The text copy is cleared only once the command was sent.
            SerialPort1.Write("ERASE" + nlTransmit) 'EEPROM データ完全消去
            ' Only TextBox1 is cleared while the arrays and table rows stay; because FileExit
            ' writes TextBox1, the log file is emptied on exit.
            TextBox1.Text = ""
        Catch ex As Exception
            MessageBox.Show("通信エラー", "EEPROM データ完全消去", MessageBoxButtons.OK)
        End Try
    End Sub

    Private Sub ToolThermoHygroTrend()
        ' A new instance is shown modally each time.
        Dim lform As New ThermohygrologgerTrend
        lform.ShowDialog()
    End Sub

    Private Sub ToolSet()
        ' Shown through its default instance; on OK the settings lines are saved.
        ThermohygrologgerSet.ShowDialog()

        If ThermohygrologgerSet.DialogResult = Windows.Forms.DialogResult.OK Then
            ' Writes dat(0) and dat(1) as they stand after the dialog closes.
            DataFileWrite()
        End If
    End Sub

    Private Sub HelpIndex()
        Try
            Help.ShowHelp(Me, helpFileName)
        Catch ex As Exception
            MessageBox.Show("ヘルプファイルが見つかりません")
        End Try
    End Sub

    Private Sub HelpAbout()
        Dim lform As New About
        lform.ShowDialog()
    End Sub

    ''' <summary>
    ''' Writes exactly two lines, matching the two that Form1_Load reads back.
    ''' </summary>
    Private Sub DataFileWrite()
        Dim i As Integer

        Using sr = New System.IO.StreamWriter(datPath, False, System.Text.Encoding.Default)
            For i = 0 To 1
                sr.WriteLine(dat(i))
            Next i
        End Using
    End Sub

    ''' <summary>
    ''' Called when a read ends or its send fails; it also turns New and Open back on, which
    ''' ReceiveItemDisable had turned off.
    ''' </summary>
    Private Sub ReceiveItemEnable()
        mnuFileNew.Enabled = True
        mnuFileOpen.Enabled = True
        mnuToolLogRead1.Enabled = True
        mnuToolLogRead2.Enabled = True
        mnuToolLogRead3.Enabled = True
        mnuToolEEPROMErase.Enabled = True
        mnuToolThermoHygroTrend.Enabled = True
    End Sub

    ''' <summary>
    ''' Blocks new commands, the trend graph, erase, New and Open while a read is in progress.
    ''' </summary>
    Private Sub ReceiveItemDisable()
        mnuFileNew.Enabled = False
        mnuFileOpen.Enabled = False
        mnuToolLogRead1.Enabled = False
        mnuToolLogRead2.Enabled = False
        mnuToolLogRead3.Enabled = False
        mnuToolEEPROMErase.Enabled = False
        mnuToolThermoHygroTrend.Enabled = False
    End Sub

End Class

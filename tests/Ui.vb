Imports System.IO
Imports THERMOHYGROLOGGER_VB

''' <summary>
''' Drives the program's main window as a person would: menu items are clicked, the message loop
''' is pumped so that Form1's own timers run, and each dialog that opens is answered in turn.
''' </summary>
Module Ui
    Public ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(Form1).Assembly.Location)
    Public ReadOnly LogFile As String = Path.Combine(ProgramFolder, "THERMOHYGROLOGGER.log")
    Public ReadOnly DatFile As String = Path.Combine(ProgramFolder, "THERMOHYGROLOGGER.dat")

    ''' <summary>
    ''' Opens the main window as the program does, after writing the log and .dat files when they
    ''' are given, and waits until Initialise_Timer1 has loaded the log unless told not to.
    ''' </summary>
    Function Start(Optional log As String = Nothing, Optional dat As String = Nothing, Optional waitForLoad As Boolean = True) As Form1
        If log IsNot Nothing Then File.WriteAllText(LogFile, log)
        If dat IsNot Nothing Then File.WriteAllText(DatFile, dat)

        Global.THERMOHYGROLOGGER_VB.My.MyProject.Forms.Form1 = Nothing
        Dim main As Form1 = Global.THERMOHYGROLOGGER_VB.My.MyProject.Forms.Form1
        main.Show()
        If waitForLoad Then WaitFor(Function() main.ToolStripStatusLabel1.Text = "")
        Return main
    End Function

    Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Throw New TimeoutException("the window never reached the state the test waits for")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Answers the next dialogs that open, one step each, in order, and returns the list that
    ''' their captions are added to.
    ''' </summary>
    Function Answer(ParamArray steps() As Action(Of Form)) As List(Of String)
        Dim captions As New List(Of String)
        Dim pending As New Queue(Of Action(Of Form))(steps)
        Dim answered As Form = Nothing
        Dim watcher As New Timer With {.Interval = 100}

        AddHandler watcher.Tick,
            Sub()
                Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is Nothing OrElse dialog Is answered Then
                    answered = dialog
                    Exit Sub
                End If
                answered = dialog
                captions.Add(dialog.Text)
                pending.Dequeue()(dialog)
                If pending.Count = 0 Then watcher.Dispose()
            End Sub
        watcher.Start()
        Return captions
    End Function

    Function Press(buttonText As String) As Action(Of Form)
        Return Sub(dialog) dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = buttonText).PerformClick()
    End Function

    ''' <summary>
    ''' Types a file name into a file dialog's name box and presses its Open or Save button.
    ''' </summary>
    Function Choose(fileName As String, buttonText As String) As Action(Of Form)
        Return Sub(dialog)
                   dialog.ActiveControl.Text = fileName
                   Press(buttonText)(dialog)
               End Sub
    End Function
End Module

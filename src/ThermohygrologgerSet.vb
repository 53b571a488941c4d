''' <summary>
''' Settings dialog: picks the COM port, COM1 to COM20, by the same index as FileJoin.
''' </summary>
Public Class ThermohygrologgerSet

    Private Sub ThermohygrologgerSet_VisibleChanged(sender As System.Object, e As System.EventArgs) Handles MyBase.VisibleChanged
        ' The default instance is shown again each time, so the current port is taken on every
        ' showing. -1 leaves no port chosen.
        If Visible Then
            cmbComPort.SelectedIndex = Form1.ComPort
        End If
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        Form1.ComPort = cmbComPort.SelectedIndex
        Form1.dat(0) = CStr(cmbComPort.SelectedIndex)

        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class

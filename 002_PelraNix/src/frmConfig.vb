Public Class frmConfig

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If MsgBox("Sicuro di voler uscire?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then Me.Close()
    End Sub

    Private Sub frmConfig_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia") Is Nothing Then
            numIntervallo.Value = 5
            Exit Sub
        End If
        txtServer.Text = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia").GetValue("NomeServer", "")
        txtPWDSA.Text = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia").GetValue("PassWordDB", "")
        ' The registry holds milliseconds: 300000 / 1000 / 60 = 5 minutes. The result must lie
        ' within 5 to 1500, or setting Value throws.
        numIntervallo.Value = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia").GetValue("Intervallo", "300000") / 1000 / 60
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If MsgBox("Salvare i valori impostati?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            ' Create the key first, since OpenSubKey returns Nothing for a missing key.
            If Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia") Is Nothing Then Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\IxriLia")
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia", True).SetValue("NomeServer", txtServer.Text)
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia", True).SetValue("PassWordDB", txtPWDSA.Text)
            ' Minutes back to milliseconds, e.g. 5 * 60 * 1000 = 300000.
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia", True).SetValue("Intervallo", numIntervallo.Value * 60 * 1000)
            ' Repaint now, because the Shell calls below block the UI thread.
            Label6.Visible = True : Refresh()
            ' Waiting for each command makes the stop finish before the start, so the service
            ' restarts with the new values.
            Shell("NET STOP IxriLia", AppWinStyle.Hide, True)
            Shell("NET START IxriLia", AppWinStyle.Hide, True)
            Me.Close()
        End If
    End Sub
End Class

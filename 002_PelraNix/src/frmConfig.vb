''' <summary>
''' Edits the settings of the IxriLia Windows service kept under its key in HKLM. When shown, the
''' form loads the server name, the machine-scoped DPAPI password and the interval into its
''' controls; OK writes them back and restarts the service.
''' </summary>
Public Class frmConfig

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If MsgBox("Sicuro di voler uscire?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then Me.Close()
    End Sub

    Private Sub frmConfig_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia")
            If k Is Nothing Then
                ' Without the key, only the interval gets its five-minute default, and the text
                ' boxes stay empty.
                numIntervallo.Value = 5
                Exit Sub
            End If
            txtServer.Text = k.GetValue("NomeServer", "")
            ' The password is stored encrypted with DPAPI for the whole machine, so that the service can read it.
            Dim PassWordDB As String = k.GetValue("PassWordDB", "")
            txtPWDSA.Text = If(PassWordDB = "", "", System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(PassWordDB), Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)))
            ' The registry holds milliseconds, so 300000 / 1000 / 60 gives 5 minutes.
            numIntervallo.Value = k.GetValue("Intervallo", "300000") / 1000 / 60
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If MsgBox("Salvare i valori impostati?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            ' CreateSubKey also opens the key when it exists.
            Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\IxriLia")
                k.SetValue("NomeServer", txtServer.Text)
                k.SetValue("PassWordDB", Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(txtPWDSA.Text), Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)))
                ' Minutes go back to milliseconds, so 5 is stored as 300000.
                k.SetValue("Intervallo", numIntervallo.Value * 60 * 1000)
            End Using
            ' Refresh paints the label before the blocking Shell calls below.
            Label6.Visible = True : Refresh()
            ' Waiting for the stop to finish lets the start that follows load the new values.
            Shell("NET STOP IxriLia", AppWinStyle.Hide, True)
            Shell("NET START IxriLia", AppWinStyle.Hide, True)
            Me.Close()
        End If
    End Sub
End Class

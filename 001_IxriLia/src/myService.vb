''' <summary>
''' Runs a Gmail sync on a timer: the first run comes 5 seconds after start, and the timer is off
''' while Sincronizza works, so runs never overlap. If Sincronizza returns False, the service stops.
''' The next delay is read in milliseconds from the Intervallo registry value under the service key,
''' with a default of 300000 (five minutes).
''' </summary>
Public Class myService

    Public myTimer As New System.Timers.Timer

    Protected Overrides Sub OnStart(ByVal args() As String)
        AddHandler myTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf Me.myTimer_Fired)

        myTimer.Interval = 5000
        myTimer.Enabled = True

    End Sub

    Protected Overrides Sub OnStop()
    End Sub

    Public Sub myTimer_Fired(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Turn the timer off so we don't overlap.
        myTimer.Enabled = False

        ' Do some work.
        If Not GmailSyncModule.Sincronizza() Then
            Me.Stop()
        End If

        ' All done.  Turn the timer back on.
        Dim Intervallo As String
        Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia")
            Intervallo = CStr(k.GetValue("Intervallo", "300000"))
        End Using
        myTimer.Interval = CDbl(Intervallo)
        myTimer.Enabled = True
    End Sub

End Class

Imports Microsoft.Win32
Imports System.Security.Cryptography

' Needs an X display (DISPLAY) and the service built at 001_IxriLia/src/bin/Debug/net48/IxriLia.exe.
Public Class FrmConfigTests
    Implements IDisposable
    Const Chiave = "SYSTEM\CurrentControlSet\Services\IxriLia"
    ''' <summary>
    ''' Values the key held before the test, restored by Dispose; Nothing when there was no key.
    ''' </summary>
    ReadOnly Salvati As Dictionary(Of String, Object)

    Shared Sub New()
        ' stubs/bin goes first on PATH, so a command started by name, such as net in Dispose, is
        ' looked up there first.
        Dim stubs = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/bin"))
        Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' The lock file path gets a default only when the environment has none.
        If Environment.GetEnvironmentVariable("IXRILIA_LOCK") Is Nothing Then Environment.SetEnvironmentVariable("IXRILIA_LOCK", IO.Path.GetTempPath() & "PelraNix.Tests.lock")
    End Sub

    Sub New()
        Dim k = Registry.LocalMachine.OpenSubKey(Chiave)
        If k IsNot Nothing Then Salvati = k.GetValueNames().ToDictionary(Function(n) n, Function(n) k.GetValue(n))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Shell("net stop IxriLia", AppWinStyle.Hide, True)
        ' False means no error when the key is already gone; the saved values, if any, are then
        ' written back.
        Registry.LocalMachine.DeleteSubKeyTree(Chiave, False)
        If Salvati Is Nothing Then Return
        Using k = Registry.LocalMachine.CreateSubKey(Chiave)
            For Each v In Salvati : k.SetValue(v.Key, v.Value) : Next
        End Using
    End Sub

    Shared Sub Attendi(condizione As Func(Of Boolean), Optional secondi As Integer = 10)
        Dim fine = Now.AddSeconds(secondi)
        ' Pumps the message loop every 20 ms until the condition holds or time runs out; the final
        ' assert makes a timeout fail the test.
        Do Until condizione() OrElse Now > fine : Application.DoEvents() : Threading.Thread.Sleep(20) : Loop
        Assert.True(condizione())
    End Sub

    Shared Function Apri() As PelraNix.frmConfig
        Dim f As New PelraNix.frmConfig, mostrato = False
        AddHandler f.Shown, Sub() mostrato = True
        f.Show()
        ' Returns only once Shown has been raised.
        Attendi(Function() mostrato)
        Return f
    End Function

    ' Clicks a button and answers the confirmation box from inside its modal loop.
    Shared Sub Clicca(f As Form, bottone As String, risposta As DialogResult)
        Dim risposto = False, t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each m As Form In Application.OpenForms
                                   ' The timer ticks on the UI thread while PerformClick waits in
                                   ' the message box's modal loop; setting DialogResult on that
                                   ' box closes it and returns risposta.
                                   If m.GetType().Name = "MessageBoxForm" Then t.Stop() : risposto = True : m.DialogResult = risposta : Exit For
                               Next
                           End Sub
        t.Start()
        CType(f.Controls(bottone), Button).PerformClick()
        t.Dispose()
        ' Fails if no message box was seen before the click returned.
        Assert.True(risposto)
    End Sub

    Shared Function Minuti(f As Form) As NumericUpDown
        Return CType(f.Controls("numIntervallo"), NumericUpDown)
    End Function

    <Fact> Sub Apertura()
        Registry.LocalMachine.DeleteSubKeyTree(Chiave, False)
        ' With no key the interval starts at 5 minutes.
        Using f = Apri() : Assert.Equal(5D, Minuti(f).Value) : End Using
        Using k = Registry.LocalMachine.CreateSubKey(Chiave)
            ' 600000 shows as 10 minutes, so the registry holds milliseconds: minutes times 60000.
            k.SetValue("NomeServer", "srv1") : k.SetValue("PassWordDB", Convert.ToBase64String(ProtectedData.Protect(Text.Encoding.UTF8.GetBytes("pw1"), Nothing, DataProtectionScope.LocalMachine))) : k.SetValue("Intervallo", 600000)
        End Using
        Using f = Apri()
            Assert.Equal({"srv1", "pw1"}, {f.Controls("txtServer").Text, f.Controls("txtPWDSA").Text})
            Assert.Equal(10D, Minuti(f).Value)
        End Using
    End Sub

    <Fact> Sub OkSi()
        Registry.LocalMachine.DeleteSubKeyTree(Chiave, False)
        Dim f = Apri(), avviso = False, lock = Environment.GetEnvironmentVariable("IXRILIA_LOCK")
        f.Controls("txtServer").Text = "srv2" : f.Controls("txtPWDSA").Text = "pw2" : Minuti(f).Value = 7
        ' avviso stays True once Label6 has been shown at any point during the click.
        AddHandler f.Controls("Label6").VisibleChanged, Sub(s, e) avviso = avviso Or CType(s, Control).Visible
        Clicca(f, "btnOK", DialogResult.Yes)
        Dim k = Registry.LocalMachine.OpenSubKey(Chiave)
        ' The password is stored encrypted.
        Dim pw = Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(k.GetValue("PassWordDB")), Nothing, DataProtectionScope.LocalMachine))
        ' 7 minutes is stored as 420000, compared here as text.
        Assert.Equal({"srv2", "pw2", "420000"}, {k.GetValue("NomeServer"), pw, CStr(k.GetValue("Intervallo"))})
        Assert.True(avviso)
        Assert.True(f.IsDisposed)
        ' Waits up to 30 seconds for a lock file holding the id of a running process; prefixing
        ' "0" makes an empty file read as 0.
        Attendi(Function() IO.File.Exists(lock) AndAlso IO.Directory.Exists("/proc/" & CInt("0" & IO.File.ReadAllText(lock).Trim())), 30)
    End Sub

    <Fact> Sub OkNo()
        Registry.LocalMachine.DeleteSubKeyTree(Chiave, False)
        Using f = Apri()
            f.Controls("txtServer").Text = "srv3" : Minuti(f).Value = 9
            Clicca(f, "btnOK", DialogResult.No)
            ' Answering No writes nothing and leaves the form open.
            Assert.Null(Registry.LocalMachine.OpenSubKey(Chiave))
            Assert.True(f.Visible)
        End Using
    End Sub

    <Fact> Sub AnnullaSi()
        Registry.LocalMachine.DeleteSubKeyTree(Chiave, False)
        Dim f = Apri()
        Clicca(f, "btnCancel", DialogResult.Yes)
        ' Answering Yes to cancel closes the form and disposes it.
        Assert.True(f.IsDisposed)
    End Sub
End Class

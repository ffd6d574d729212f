Imports System.ServiceProcess
Imports Microsoft.Win32

' The service's timer, the run over the server's databases and its checks, the installer.
Public Class ServiceTests
    ''' <summary>
    ''' Each test starts from Prepara: the service's registry values, a new calendar and the office
    ''' tables cleared of sync rows and deadlines.
    ''' </summary>
    Sub New()
        Prepara()
    End Sub

    ''' <summary>
    ''' Runs a process in the test output directory with standard output redirected; env, when
    ''' given, is set only in the child's environment.
    ''' </summary>
    Shared Function Avvia(file As String, argomenti As String, Optional env As String = "", Optional valore As String = "") As Process
        Dim i As New ProcessStartInfo(file, argomenti) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        If env <> "" Then i.EnvironmentVariables(env) = valore
        Return Process.Start(i)
    End Function

    <Fact> Sub TimerSincronizzaPoiUsaIntervalloDelRegistro()
        Scadenza(4, 1, "Riunione")
        Using s As New myService
            s.myTimer_Fired(Nothing, Nothing)
            ' 420000 is the Intervallo that Prepara writes, so one tick is expected to switch the
            ' timer to the registry interval and keep it enabled; the timer is stopped before the
            ' service is disposed.
            Assert.Equal(420000.0, s.myTimer.Interval)
            Assert.True(s.myTimer.Enabled)
            s.myTimer.Enabled = False
        End Using
        Assert.Equal("Riunione", CStr(Eventi().Single()("summary")))
    End Sub

    <Fact> Sub OgniDatabaseDelServerSincronizzato()
        ' Prepara("StudioDue") replaces Calendario, so the first office's calendar is saved here
        ' and restored later to read its events.
        Dim primo = Calendario
        Scadenza(4, 1, "Nel primo studio")
        Prepara("StudioDue")
        SqlSu("StudioDue", "INSERT INTO Scadenze (CodStudio, CodPrat, Tipo, Data, Ora, OraFinita, Avv, Motivo, Eseguita, Privato) VALUES ('01', 'P1', 4, @p0, '1899-12-30 09:00', '1899-12-30 09:30', 'AB', 'Nel secondo studio', 0, 0)", Today.AddDays(2))
        Try
            Assert.True(GmailSyncModule.Sincronizza())
        Finally
            SqlSu("master", "DROP DATABASE StudioDue")
        End Try
        Assert.Equal("Nel secondo studio", CStr(Eventi().Single()("summary")))
        Calendario = primo
        Assert.Equal("Nel primo studio", CStr(Eventi().Single()("summary")))
        ' Log reads only files written since the latest Prepara, here the one for StudioDue.
        Assert.DoesNotContain("gmailsetup", Log())
    End Sub

    <Fact> Sub ServerPrecedenteAllaVersione9Rifiutato()
        ' Mod binds before +, so process id 23456 gives 14000 + 456 = 14456, a port from 14000 to
        ' 14999.
        Dim porta = 14000 + Process.GetCurrentProcess().Id Mod 1000
        Using p = Avvia("dotnet", $"{Radice}stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port {porta} --password {Password} --version 8.0.2039")
            ' Reading the server's first output line waits until it has started, before the
            ' registry points at it.
            p.StandardOutput.ReadLine()
            Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia", True).SetValue("NomeServer", "127.0.0.1," & porta)
            Scadenza(4, 1, "Riunione")
            ' The server reports version 8.0, so the run is expected to fail, log a SQL SERVER
            ' 2000 message and create no event.
            Assert.False(GmailSyncModule.Sincronizza())
            p.Kill()
        End Using
        Assert.Contains("SQL SERVER 2000", Log())
        Assert.Empty(Eventi())
    End Sub

    <Fact> Sub LoginRifiutato()
        Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia", True).SetValue("PassWordDB", Cifrata("sbagliata"))
        Assert.False(GmailSyncModule.Sincronizza())
        Assert.Contains("Login failed", Log())
    End Sub

    ' The clock sync shells out to net and w32tm unless NoTimeSync is "1".
    <Fact> Sub OraSincronizzataSalvoNoTimeSync()
        Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName, chiamate = dir & "/chiamate"
        For Each c In {"net", "w32tm"}
            ' Each script appends its own name and arguments to chiamate, so the calls are
            ' recorded in order.
            IO.File.WriteAllText($"{dir}/{c}", $"#!/bin/sh{vbLf}echo ""$(basename $0) $*"" >>{chiamate}{vbLf}")
            Avvia("chmod", $"+x {dir}/{c}").WaitForExit()
        Next
        Dim path = Environment.GetEnvironmentVariable("PATH")
        ' With dir first on PATH, net and w32tm resolve to these scripts until the Finally
        ' restores PATH.
        Environment.SetEnvironmentVariable("PATH", dir & ":" & path)
        Try
            GmailSyncModule.Sincronizza()
            Assert.False(IO.File.Exists(chiamate))
            ' The first run sees NoTimeSync "1" from Prepara and calls nothing; deleting the key
            ' drops that value, so the next run is expected to issue the five commands in this
            ' order.
            Registry.LocalMachine.DeleteSubKeyTree("Software\PriroRen\VelvirexGoogleSync")
            GmailSyncModule.Sincronizza()
            Assert.Equal({"net stop w32time", "w32tm /config /syncfromflags:manual /manualpeerlist:0.it.pool.ntp.org,1.it.pool.ntp.org,2.it.pool.ntp.org",
                "w32tm /config /reliable:yes", "net start w32time", "w32tm /resync"}, IO.File.ReadAllLines(chiamate).Take(5))
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
    End Sub

    ' Started as a user starts it, in a time zone other than UTC+1: no sync, a log entry, and the service stops.
    <Fact> Sub FusoOrarioDiversoRifiutato()
        Scadenza(4, 1, "Riunione")
        Dim lock = IO.Path.GetTempFileName()
        IO.File.Delete(lock)
        Environment.SetEnvironmentVariable("IXRILIA_LOCK", lock)
        Avvia("net", "start IxriLia", "TZ", "America/New_York").WaitForExit()
        Dim fine = Now.AddSeconds(40)
        ' AndAlso binds before OrElse, so the loop ends after 40 seconds, or once the log has the
        ' entry and the process whose id is in the lock file is gone from /proc; the lock file is
        ' read only after the entry appears.
        Do Until Log().Contains("Fuso orario non corretto") AndAlso Not IO.File.Exists("/proc/" & IO.File.ReadAllText(lock).Trim()) OrElse Now > fine
            Threading.Thread.Sleep(500)
        Loop
        Avvia("net", "stop IxriLia").WaitForExit()
        Assert.Contains("Fuso orario non corretto", Log())
        Assert.Empty(Eventi())
    End Sub

    <Fact> Sub InstallerRegistraIlServizio()
        Dim p = Avvia("mono", "/usr/lib/mono/4.5/installutil.exe IxriLia.exe")
        Dim uscita = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        ' installutil must exit with 0 and print OnCommitted; the settings are then checked on a
        ' ProjectInstaller built in process.
        Assert.Contains("OnCommitted", uscita)
        Dim i As New ProjectInstaller
        Dim s = i.Installers.OfType(Of ServiceInstaller).Single(), a = i.Installers.OfType(Of ServiceProcessInstaller).Single()
        Assert.Equal(("IxriLia", ServiceStartMode.Automatic, ServiceAccount.LocalSystem), (s.ServiceName, s.StartType, a.Account))
    End Sub

    <Fact> Sub AbilitazioniDellUtenteODefault()
        ' Without MARS a reader left open by the user with no row would make the next call fail.
        Using cn = Apri("StudioTest", False)
            ' ZZ has no Abilitazioni row and is expected to get every right off; AB reads the row
            ' that Prepara inserts.
            Dim n = Abilitazioni.myAbilitazioniAgenda(cn, "01", "ZZ"), a = Abilitazioni.myAbilitazioniAgenda(cn, "01", "AB")
            Assert.Equal((True, True, False), (a.Abilitato, a.Esporta, a.VediMotPrivati))
            Assert.Equal({Abilitazioni.SottoTipoAgenda.Si, Abilitazioni.SottoTipoAgenda.Si, Abilitazioni.SottoTipoAgenda.Si}, {a.Inserimento, a.VisualizzaVaria, a.Elimina})
            Assert.Equal((False, False, False), (n.Abilitato, n.Esporta, n.VediMotPrivati))
        End Using
    End Sub
End Class

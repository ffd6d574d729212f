Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' RunInstaller(True) lets InstallUtil find this class when it installs the assembly.
''' </summary>
<RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione componenti
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione componenti
    'Può essere modificata utilizzando Progettazione componenti.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.myServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.myServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'myServiceProcessInstaller
        '
        Me.myServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.myServiceProcessInstaller.Password = Nothing
        Me.myServiceProcessInstaller.Username = Nothing
        '
        'myServiceInstaller
        '
        Me.myServiceInstaller.DisplayName = "VelvirexLex - Servizio di sync con GMail"
        Me.myServiceInstaller.ServiceName = "IxriLia"
        Me.myServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.myServiceProcessInstaller, Me.myServiceInstaller})

    End Sub

    ''' <summary>
    ''' The service runs as LocalSystem, so no account password is stored.
    ''' </summary>
    Friend WithEvents myServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    ''' <summary>
    ''' ServiceName "IxriLia" must match myService and the registry key under Services that holds
    ''' Intervallo.
    ''' </summary>
    Friend WithEvents myServiceInstaller As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione componenti.
        InitializeComponent()

    End Sub

End Class

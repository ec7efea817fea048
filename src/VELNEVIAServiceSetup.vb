' Installs the monitor as a Windows service that runs under the LocalSystem account, starts
' automatically at boot, and is also started straight after registration. The constructor calls
' InitializeComponent, which builds both installers and adds them to Installers, and
' RunInstaller(True) lets the install tooling find this class.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)> Public Class VELNEVIAServiceSetup
    Inherits System.Configuration.Install.Installer

    'Wird vom Komponenten-Designer benötigt. 
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SrvProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents SrvInstaller As System.ServiceProcess.ServiceInstaller

    'Das Installer-Element überschreibt die Dispose-Methode zum Bereinigen der Komponentenliste. 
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SrvProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.SrvInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'SrvProcessInstaller
        '
        Me.SrvProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.SrvProcessInstaller.Password = Nothing
        Me.SrvProcessInstaller.Username = Nothing
        '
        'SrvInstaller
        '
        Me.SrvInstaller.ServiceName = "VELNEVIAService"
        Me.SrvInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'VELNEVIAServiceSetup
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.SrvProcessInstaller, Me.SrvInstaller})

    End Sub

#Region "Methods"
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Komponenten-Designer erforderlich.
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Runs once SrvInstaller has registered the service. Errors are caught so a failed start never
    ''' rolls back the installation.
    ''' </summary>
    Private Sub SrvInstaller_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles SrvInstaller.AfterInstall
        Try
            Using controller As ServiceController = New ServiceController(SrvInstaller.ServiceName)

                ' Start only sends the start request and returns without waiting, so a failure in
                ' the service's own startup appears in the event log, not here.
                controller.Start()
            End Using
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class

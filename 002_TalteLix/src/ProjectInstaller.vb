Imports System.ComponentModel
Imports System.Configuration.Install
Imports microsoft.Win32

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' FixReg only edits an existing service entry, so it runs once the service is installed
        ' (ServiceInstaller1_AfterInstall), when the entry exists.

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.ServiceName = "TalteLix"
        Me.ServiceInstaller1.ServicesDependedOn = New String() {"Remote Procedure Call (RPC)"}
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

#End Region

    Private Sub ServiceInstaller1_AfterInstall(ByVal sender As Object, ByVal e As InstallEventArgs) Handles ServiceInstaller1.AfterInstall
        FixReg()
    End Sub

    Private Sub FixReg()
        Dim key As Microsoft.Win32.RegistryKey
        ' This key path must match ServiceInstaller1.ServiceName.
        key = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\TalteLix", True)
        If key Is Nothing Then Exit Sub

        Try
        If key.GetValue("Type") = Nothing Then Exit Sub
        ' ORing in &H100 (SERVICE_INTERACTIVE_PROCESS) keeps the other type bits, e.g. 16 becomes
        ' 272.
        key.SetValue("Type", key.GetValue("Type") Or &H100)
        Finally
            key.Close()
        End Try

    End Sub

End Class

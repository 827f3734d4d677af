''' <summary>
''' InstallUtil picks this class up through RunInstaller(True). It registers the service as
''' SimpleExportService, and that registry key holds the PathInstall, Timer and JobFile values the
''' service reads.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Designer.
        InitializeComponent()

    End Sub

    'Installer overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SimpleExportServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.SimpleExportServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'SimpleExportServiceProcessInstaller
        '
        Me.SimpleExportServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.SimpleExportServiceProcessInstaller.Password = Nothing
        Me.SimpleExportServiceProcessInstaller.Username = Nothing
        '
        'SimpleExportServiceInstaller
        '
        Me.SimpleExportServiceInstaller.Description = "SimpleExport Automatic Service Process"
        Me.SimpleExportServiceInstaller.DisplayName = "SimpleExport Service"
        Me.SimpleExportServiceInstaller.ServiceName = "SimpleExportService"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.SimpleExportServiceProcessInstaller, Me.SimpleExportServiceInstaller})

    End Sub
    ''' <summary>
    ''' Runs as LocalSystem, a built-in account, so no user name or password is set.
    ''' </summary>
    Friend WithEvents SimpleExportServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents SimpleExportServiceInstaller As System.ServiceProcess.ServiceInstaller

End Class

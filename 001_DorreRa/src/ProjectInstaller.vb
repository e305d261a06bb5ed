''' <summary>
''' RunInstaller(True) lets the install tool find and run this installer.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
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

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer. Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BelroTec_Process = New System.ServiceProcess.ServiceProcessInstaller()
        Me.BelroTec = New System.ServiceProcess.ServiceInstaller()
        '
        'BelroTec_Process
        '
        Me.BelroTec_Process.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.BelroTec_Process.Password = Nothing
        Me.BelroTec_Process.Username = Nothing
        '
        'BelroTec
        '
        Me.BelroTec.DisplayName = "BelroTec"
        Me.BelroTec.ServiceName = "BelroTec"
        Me.BelroTec.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.BelroTec_Process, Me.BelroTec})

    End Sub

    ''' <summary>
    ''' The service runs under LocalSystem with no user name or password, and it starts
    ''' automatically.
    ''' </summary>
    Friend WithEvents BelroTec_Process As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents BelroTec As System.ServiceProcess.ServiceInstaller

End Class

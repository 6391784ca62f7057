<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GatewayMaintenance
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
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

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New GatewayMaintenance}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Initialise_Timer = New System.Timers.Timer()
        Me.Process_Timer = New System.Timers.Timer()
        Me.PollRetryTimer = New System.Timers.Timer()
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Process_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PollRetryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Initialise_Timer
        '
        Me.Initialise_Timer.Enabled = True
        Me.Initialise_Timer.Interval = 5000.0R
        '
        'Process_Timer
        '
        Me.Process_Timer.Interval = 300000.0R
        '
        'PollRetryTimer
        '
        Me.PollRetryTimer.Interval = 300000.0R
        '
        'GatewayMaintenance
        '
        Me.ServiceName = "Service1"
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Process_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PollRetryTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents Initialise_Timer As Timers.Timer
    Friend WithEvents Process_Timer As Timers.Timer
    Friend WithEvents PollRetryTimer As Timers.Timer
End Class

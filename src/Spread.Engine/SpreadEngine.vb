Public Class SpreadEngine
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Shared and set when the type is first used, so the first prepend send comes at least
    ''' PrependTime seconds after start.
    ''' </summary>
    Shared dLastSendPrependEmailTime As Date = Date.Now
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on pool threads, so a tick that runs past 60 seconds can
    ''' overlap the next one. This mutex makes ticks run one at a time. ReleaseMutex must run on the
    ''' thread that called WaitOne.
    ''' </summary>
    Shared mut As New System.Threading.Mutex
    Dim intError As Integer = -1
    Dim intDeleted As Integer = 0
    Dim intSent As Integer = 1
    Dim intDraft As Integer = 2
    Dim intPause As Integer = 3
    Dim intSending As Integer = 4
    Dim intWaiting As Integer = 5

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SpreadEngine}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents Timer1 As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 60000
        '
        'SpreadEngine
        '
        Me.ServiceName = "Spread Engine"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    ''' <summary>
    ''' Server data is refreshed here so it is ready before the first tick, which fires 60 seconds
    ''' after the timer is enabled.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        EventLog.WriteEntry(My.Application.Info.AssemblyName, My.Application.Info.Version.ToString & " Started.")
        Timer1.Enabled = True
        EmailM.RefreshServer()
    End Sub


    ''' <summary>
    ''' Disabling the timer stops new ticks but does not wait for a tick already running.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Timer1.Enabled = False
        EmailM.ForceBatchUpdateSent()
    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Dim objEventLog As New EventLog
        Dim sSource As String
        Dim sLog As String

        sSource = "Spread"
        sLog = "Spread"

        ' Creating an event source needs administrator rights, which the LocalSystem account set
        ' by the installer has.
        If Not EventLog.SourceExists(sSource) Then

            EventLog.CreateEventSource(sSource, sLog)

        End If

        objEventLog.Source = sSource

        mut.WaitOne()
        ' The mutex is released even when a run fails, so later ticks can still send.
        Try
        Dim strResult As String

        strResult = ""

        Dim sp As TimeSpan = Date.Now - dLastSendPrependEmailTime

        ' Checked only on the one-minute tick, so the real prepend interval is PrependTime rounded
        ' up to the next tick.
        If sp.TotalSeconds > CInt(System.Configuration.ConfigurationManager.AppSettings("PrependTime")) Then
            strResult = EmailM.SendActiveEmail(Date.Now, True)
            dLastSendPrependEmailTime = Date.Now
        End If

        strResult = EmailM.SendActiveEmail(Date.Now, False)

        ' With no LastBuildTime, the 1900 base date makes the elapsed time exceed any
        ' BuildInterval, so the refresh runs on every tick.
        Dim dBuildTime As Date = New Date(1900, 1, 1)

        If Not String.IsNullOrEmpty(EmailM.LastBuildTime) Then
            ' Converted to Date with the current culture, so the setting must be in a format that
            ' culture parses.
            dBuildTime = EmailM.LastBuildTime
        End If

        sp = Date.Now - dBuildTime

        If sp.TotalSeconds > CInt(System.Configuration.ConfigurationManager.AppSettings("BuildInterval")) Then
            EmailM.RefreshServer()
        End If

        Finally
            mut.ReleaseMutex()
        End Try
        objEventLog = Nothing
    End Sub

End Class

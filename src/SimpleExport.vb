' Runs as a Windows service that periodically launches SimpleExport.exe with the argument
' "service" and logs each launch or failure through SysLog. OnStart sets the interval and starts
' the timer; each tick stops it, launches the program, then restarts it unless OnStop has set
' Stopped, with both sides locking MyTimer.
Imports System.ServiceProcess
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SimpleExport
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    Friend WithEvents MyTimer As New Timers.Timer
    ''' <summary>
    ''' These settings are read once, when the instance is built, so registry changes take effect
    ''' only after the service process restarts; a missing value name yields the empty default.
    ''' </summary>
    Friend PathInstall As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleExportService", "PathInstall", "").ToString
    Friend TimeOut As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleExportService", "Timer", "").ToString
    Friend PathJobFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleExportService", "JobFile", "").ToString

    Friend myLog As SysLog
    ' Set by OnStop so that a tick still inside RunJob does not turn the timer back on.
    Private Stopped As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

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

    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As ServiceBase
        ServicesToRun = New ServiceBase() {New SimpleExport}
        ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "SimpleExport Service"
    End Sub

    Private Sub MyTimer_Elapsed(ByVal pSender As System.Object, ByVal pArgs As System.Timers.ElapsedEventArgs) Handles MyTimer.Elapsed
        ' Stopping first keeps the auto-resetting timer from raising another tick while this one
        ' is still launching the job.
        MyTimer.Enabled = False
        MyTimer.Stop()
        RunJob()
        SyncLock MyTimer
            If Not Stopped Then
                MyTimer.Enabled = True
                MyTimer.Start()
            End If
        End SyncLock

    End Sub

    Private Sub RunJob()
        Try
            ' Process.Start returns without waiting for the program to exit; the null-conditional
            ' Dispose releases the Process object only when one is returned.
            System.Diagnostics.Process.Start(PathInstall & "\SimpleExport.exe", "service")?.Dispose()
            myLog = New SysLog("Job started " + PathJobFile, EventLogEntryType.Information)
        Catch ex As Exception
            myLog = New SysLog("Failed to start SimpleExport service." + vbCrLf + ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' IsNumeric is checked before CDbl so a non-numeric value never reaches the conversion;
        ' e.g. 35791 minutes gives 2147460000 ms and passes, while 35792 gives 2147520000, above
        ' Integer.MaxValue.
        If TimeOut <> "" AndAlso IsNumeric(TimeOut) AndAlso CDbl(TimeOut) > 0 AndAlso CDbl(TimeOut) * 60000 <= Integer.MaxValue Then
            ' Converts minutes to milliseconds, e.g. "2" gives 120000. An empty or non-numeric
            ' value, or one the timer can't take, falls back to 300000, which is five minutes.
            MyTimer.Interval = CDbl(TimeOut) * 60000
        Else
            MyTimer.Interval = 60000 * 5
        End If
        MyTimer.AutoReset = True
        ' Cleared here so a start after an earlier stop lets ticks re-arm the timer again.
        Stopped = False
        MyTimer.Enabled = True
        MyTimer.Start()
        ' Logs the interval back in minutes, e.g. 300000 ms is written as 5.
        myLog = New SysLog("Service started: " + PathJobFile + " Timer: " + Convert.ToString(MyTimer.Interval / 60000), EventLogEntryType.Information)
    End Sub

    Protected Overrides Sub OnStop()

        SyncLock MyTimer
            Stopped = True
            MyTimer.Enabled = False
            MyTimer.Stop()
        End SyncLock
    End Sub

End Class

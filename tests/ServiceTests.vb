Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' The service's jobs through its own code. The tests share one registry key and one Application
''' log, so they stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' The last segment of this key is the service name that the install test expects, and
    ''' StartService writes the service's three settings under it.
    ''' </summary>
    Private Const Key As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleExportService"
    ''' <summary>
    ''' The tick tests pass this test output directory as PathInstall when they expect a launch to
    ''' succeed, while the failure test passes an empty temp directory instead.
    ''' </summary>
    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)

    ' Writes the values before the service is built, as it reads them then, and starts it as the
    ' service manager does.
    Private Function StartService(ByVal pathInstall As String, ByVal timer As String, ByVal jobFile As String) As SimpleExport
        Microsoft.Win32.Registry.SetValue(Key, "PathInstall", pathInstall)
        Microsoft.Win32.Registry.SetValue(Key, "Timer", timer)
        Microsoft.Win32.Registry.SetValue(Key, "JobFile", jobFile)
        Dim service As New SimpleExport
        ' OnStart is not public, so reflection reaches it and passes an empty string array as its
        ' only argument.
        GetType(SimpleExport).GetMethod("OnStart", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(service, New Object() {New String() {}})
        Return service
    End Function

    ' The entries of source that begin with message, once there are count of them or ten seconds pass.
    Private Function Entries(ByVal source As String, ByVal message As String, Optional ByVal count As Integer = 0) As List(Of EventLogEntry)
        ' The log is shared and kept between runs, so this polls for up to ten seconds rather than
        ' reading once.
        Dim until = Date.Now.AddSeconds(10)
        Do
            Entries = New EventLog("Application").Entries.Cast(Of EventLogEntry).Where(Function(e) e.Source = source AndAlso e.Message.StartsWith(message)).ToList()
            ' With count 0 the first read returns. Otherwise, say count 3 and one match, it
            ' rereads every 100 ms until three matches appear or time runs out, and callers assert
            ' on what it returns.
            If Entries.Count >= count OrElse Date.Now > until Then Return Entries
            Threading.Thread.Sleep(100)
        Loop
    End Function

    <Fact>
    Public Sub InstallRegistersLocalSystemServiceUnderTheKeyItReads()
        ' Single requires exactly one Installer subclass marked RunInstaller(True) in the service
        ' assembly.
        Dim installerType = GetType(SimpleExport).Assembly.GetTypes().Single(Function(t) t.IsSubclassOf(GetType(Installer)) AndAlso t.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute).Any(Function(a) a.RunInstaller))
        Dim installer = CType(Activator.CreateInstance(installerType), Installer)
        installer.Install(New Hashtable)
        Assert.Equal(ServiceAccount.LocalSystem, installer.Installers.OfType(Of ServiceProcessInstaller).Single().Account)
        Dim service = installer.Installers.OfType(Of ServiceInstaller).Single()
        ' The name must equal "SimpleExportService", so the installed service matches the key it
        ' reads.
        Assert.Equal(Key.Substring(Key.LastIndexOf("\") + 1), service.ServiceName)
        Assert.Equal("SimpleExport Service", service.DisplayName)
    End Sub

    ''' <summary>
    ''' The data shows that an empty or non-numeric Timer is logged as 5 minutes, while "2" is kept
    ''' as 2.
    ''' </summary>
    <Theory>
    <InlineData("2", "2")>
    <InlineData("", "5")>
    <InlineData("soon", "5")>
    Public Sub StartLogsJobFileAndTimerInMinutes(ByVal timer As String, ByVal minutes As String)
        ' A new GUID keeps entries left in the log by earlier runs from matching.
        Dim jobFile = Guid.NewGuid().ToString()
        StartService("", timer, jobFile).Stop()
        Assert.Single(Entries("SimpleExport Service", "Service started: " + jobFile + " Timer: " + minutes))
    End Sub

    <Fact>
    Public Sub TickLaunchesSimpleExportWithServiceArgument()
        Dim jobFile = Guid.NewGuid().ToString()
        ' Existing launch entries are counted first, so at least one new launch must appear; the
        ' message begins with "service" because SimpleExport logs its arguments.
        Dim launched = Entries("SimpleExport", "SimpleExport started: service").Count + 1
        ' A Timer of 0.01 minutes is 0.6 seconds, so ticks fall well inside the ten-second wait.
        Dim service = StartService(Here, "0.01", jobFile)
        Assert.NotEmpty(Entries("SimpleExport Service", "Job started " + jobFile, 1))
        Assert.True(Entries("SimpleExport", "SimpleExport started: service", launched).Count >= launched)
        service.Stop()
    End Sub

    <Fact>
    Public Sub FailedLaunchLogsErrorAndTimerGoesOn()
        Dim empty = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' Adding 2 demands at least two new failures, which shows the timer keeps ticking after a
        ' failed launch.
        Dim failed = Entries("SimpleExport Service", "Failed to start SimpleExport service.").Count + 2
        Dim service = StartService(empty, "0.01", "failed.job")
        Dim errors = Entries("SimpleExport Service", "Failed to start SimpleExport service.", failed)
        service.Stop()
        Assert.True(errors.Count >= failed)
        Assert.All(errors, Sub(e) Assert.Equal(EventLogEntryType.Error, e.EntryType))
    End Sub

    <Fact>
    Public Sub StopEndsTheTicks()
        Dim jobFile = Guid.NewGuid().ToString()
        ' Stop comes right after start, before the first 0.6-second tick.
        StartService(Here, "0.01", jobFile).Stop()
        Threading.Thread.Sleep(2000)
        ' No job entry after two seconds means Stop ended the ticks; with count 0 this is a single
        ' read.
        Assert.Empty(Entries("SimpleExport Service", "Job started " + jobFile))
    End Sub

End Class

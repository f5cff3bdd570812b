<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives svcMain the way mono-service does: OnStart with the arguments given after the program,
''' OnStop at the end. Each test has its own folder for its schedules, scripts and Mono's local
''' event log, which MONO_EVENTLOG_TYPE points at.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Host only exposes the protected OnStart and OnStop of svcMain, so a test can drive one
    ''' service instance directly without mono-service.
    ''' </summary>
    Private Class Host
        Inherits svcMain
        Public Sub Start(ByVal args() As String)
            OnStart(args)
        End Sub
        Public Sub Halt()
            OnStop()
        End Sub
    End Class

    ''' <summary>
    ''' A new GUID in the name gives each test instance its own folder, so schedules, out.txt and
    ''' the event log of one test never mix with another's.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "javaCron-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Starting with no schedule argument, or with one that does not exist, loads this file beside
    ''' the test assembly, as the log checks in StartLoadsTheNamedScheduleElseTheDefault show.
    ''' </summary>
    Private ReadOnly DefaultSchedule As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "crontab.txt")
    Private Service As Host

    Public Sub New()
        ' Creating the "with space" subfolder also creates Folder itself, and the subfolder gives
        ' DueJobsRunWithTheirArguments a program path containing a space.
        Directory.CreateDirectory(Path.Combine(Folder, "with space"))
        ' The variable is process-wide and is set before any service starts, so every event log
        ' entry lands as a file under Folder/log.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Folder, "log"))
        ' Removing any leftover default schedule keeps a later fallback from loading jobs written
        ' by another test.
        File.Delete(DefaultSchedule)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Halting the last service stops its timers before its folder and scripts are deleted.
        If Service IsNot Nothing Then Service.Halt()
        File.Delete(DefaultSchedule)
        Directory.Delete(Folder, True)
    End Sub

    Private Sub Start(ByVal ParamArray args() As String)
        ' The previous instance is halted first, so at most one service's timers fire at once, and
        ' each call runs OnStart on a new Host.
        If Service IsNot Nothing Then Service.Halt()
        Service = New Host
        Service.Start(args)
    End Sub

    Private Function Schedule(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim file As String = Path.Combine(Folder, name)
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>A script that appends its arguments to out.txt, as a line.</summary>
    Private Function Recorder(ByVal name As String) As String
        Dim file As String = Path.Combine(Folder, name)
        ' The script appends all its arguments as one line; the single quotes keep the output path
        ' one word even if it holds spaces.
        IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & "echo ""$*"" >> '" & Path.Combine(Folder, "out.txt") & "'" & vbLf)
        ' Waiting for chmod means the script is executable before any schedule names it.
        Process.Start("chmod", "+x """ & file & """").WaitForExit()
        Return file
    End Function

    Private Function Recorded() As String()
        Dim file As String = Path.Combine(Folder, "out.txt")
        If Not IO.File.Exists(file) Then Return New String() {}
        ' Sorting makes comparisons independent of the order in which scripts launched in the same
        ' tick finished.
        Return IO.File.ReadAllLines(file).OrderBy(Function(line) line).ToArray()
    End Function

    ''' <summary>The messages in Mono's local event log, oldest first.</summary>
    Private Function Entries() As String()
        ' Each entry is a separate numbered .log file, and the numeric sort keeps 10 after 9
        ' rather than after 1.
        Dim logFolder As String = Path.Combine(Folder, "log", "Application")
        If Not Directory.Exists(logFolder) Then Return New String() {}
        Return Directory.GetFiles(logFolder, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))) _
            .Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>
    ''' Polls every 100 ms for up to 15 s; the condition is tested once more after the loop, so a
    ''' change during the last sleep still returns True.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(15)
        Do Until condition() OrElse Now > deadline
            Thread.Sleep(100)
        Loop
        Return condition()
    End Function

    <Fact>
    Public Sub StartLoadsTheNamedScheduleElseTheDefault()
        ' Two identical lines here against one in the default let the "loaded N job(s)" count tell
        ' which file was loaded; "0 0 1 1 *" comes due only at midnight on January 1, so nothing
        ' runs.
        Dim named As String = Schedule("named.txt", "0 0 1 1 * /bin/true", "0 0 1 1 * /bin/true")
        IO.File.WriteAllLines(DefaultSchedule, {"0 0 1 1 * /bin/true"})

        Start(named)
        Assert.True(Service.timerMain.Enabled)
        ' Start with no argument falls back to the default file, and a missing file logs an error
        ' and then falls back, giving four entries in all.
        Start()
        Start(Path.Combine(Folder, "missing.txt"))

        Dim log As String() = Entries()
        Assert.Equal(4, log.Length)
        Assert.EndsWith("Starting up (using """ & named & """; loaded 2 job(s) )", log(0))
        Assert.EndsWith("Starting up (using """ & DefaultSchedule & """; loaded 1 job(s) )", log(1))
        Assert.EndsWith("Error: File not found: """ & Path.Combine(Folder, "missing.txt") & """" & vbCrLf & vbCrLf _
            & "Defaulting to file: """ & DefaultSchedule & """", log(2))
        Assert.EndsWith("Starting up (using """ & DefaultSchedule & """; loaded 1 job(s) )", log(3))
    End Sub

    <Fact>
    Public Sub LogSwitchesWorkInAnyPositionAndLogAllWins()
        Dim file As String = Schedule("crontab.txt", "* * * * * " & Recorder("record") & " x")

        ' /lognone turns off the report timer and the per-job log entries, but the job still runs.
        Start(file, "/lognone")
        Assert.False(Service.timerReport.Enabled)
        Assert.True(WaitFor(Function() Recorded().Length = 1))
        Assert.DoesNotContain(Entries(), Function(entry) entry.Contains("Executed Job"))

        ' /logall wins even when /lognone comes after it.
        Start(file, "/logall", "/lognone")
        Assert.True(Service.timerReport.Enabled)
        Assert.True(WaitFor(Function() Entries().Any(Function(entry) entry.Contains("Executed Job #1"))))
    End Sub

    <Fact>
    Public Sub HourlyReportCountsTheLaunchesSinceTheLastOne()
        Start(Schedule("crontab.txt", "* * * * * " & Recorder("record") & " x"))
        ' At 2.5 s, two reports arrive within WaitFor's 15 s; the minute job's single run lands in
        ' the first, and the second counting 0 shows the totals reset after each report.
        Service.timerReport.Interval = 2500

        Assert.True(WaitFor(Function() Entries().Any(Function(entry) entry.Contains("Hourly Report (#2)"))))
        Dim reports As String() = Entries().Where(Function(entry) entry.Contains("Hourly Report")).ToArray()
        Assert.EndsWith("Hourly Report (#1) :" & vbCrLf & vbCrLf & "Total Jobs Executed: 1" & vbCrLf & "Total Jobs Failed: 0", reports(0))
        Assert.EndsWith("Hourly Report (#2) :" & vbCrLf & vbCrLf & "Total Jobs Executed: 0" & vbCrLf & "Total Jobs Failed: 0", reports(1))
        Assert.DoesNotContain(Entries(), Function(entry) entry.Contains("Executed Job"))
    End Sub

    <Fact>
    Public Sub ScheduleThatCannotBeLoadedStopsTheService()
        ' Under Mono, ServiceController.Stop throws: the error leaving OnStart ends mono-service.
        Assert.ThrowsAny(Of Exception)(Sub() Start(Schedule("short.txt", "* * * * /bin/true")))
        ' The constructor deleted the default schedule, so starting with no argument has nothing
        ' to load and fails too.
        Assert.ThrowsAny(Of Exception)(Sub() Start())

        Dim log As String() = Entries()
        Assert.Equal(2, log.Length)
        Assert.Contains("Problem occurred while loading cron jobs." & vbCrLf & vbCrLf & "Error: ", log(0))
        Assert.Contains("Problem occurred while loading cron jobs." & vbCrLf & vbCrLf & "Error: ", log(1))
        Assert.Contains("crontab.txt", log(1))
        Assert.False(Service.timerMain.Enabled)
    End Sub

    <Fact>
    Public Sub StopStopsBothTimers()
        Start(Schedule("crontab.txt", "0 0 1 1 * /bin/true"))
        Service.Halt()
        Assert.False(Service.timerMain.Enabled)
        Assert.False(Service.timerReport.Enabled)
    End Sub

    <Fact>
    Public Sub DueJobsRunWithTheirArguments()
        Dim plain As String = Recorder("record")
        Dim spaced As String = Recorder(Path.Combine("with space", "record"))
        ' Of the six lines, the comment and the blank line load no job, so four scripts record and
        ' the log holds one start entry plus four "Executed Job" entries in schedule order.
        Start(Schedule("crontab.txt", "# every minute", "", "* * * * * s:0 " & plain & " styled",
            "* * * * * """ & spaced & """ quoted args", "* * * * * " & plain & " plain args",
            "* * * * * sh " & plain & " on ""the path"""), "/logall")

        Assert.True(WaitFor(Function() Recorded().Length = 4))
        Assert.Equal({"on the path", "plain args", "quoted args", "styled"}, Recorded())
        Assert.True(WaitFor(Function() Entries().Length = 5))
        Assert.Contains("Executed Job #1", Entries()(1))
        Assert.EndsWith("Job: " & plain, Entries()(1))
        Assert.EndsWith("Job: " & spaced, Entries()(2))
        Assert.EndsWith("Job: " & plain, Entries()(3))
        ' The log names only the program, here sh, not the script passed to it.
        Assert.EndsWith("Job: sh", Entries()(4))
    End Sub

    <Fact>
    Public Sub MissingProgramDoesNotStopTheService()
        ' Run by mono-service itself, where an error on a launch thread ends the process.
        Dim service As Process = Process.Start(New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(Folder, "lock") _
            & " " & GetType(svcMain).Assembly.Location & " " & Schedule("crontab.txt", "* * * * * " & Path.Combine(Folder, "missing") _
            & " x", "* * * * * " & Recorder("record") & " ran")) With {.UseShellExecute = False})
        Try
            ' Both jobs are due each minute, so seeing the recorder's line means the missing
            ' program's launch has also been tried, and the process must still be running a second
            ' later.
            Assert.True(WaitFor(Function() Recorded().Length = 1))
            Assert.False(service.WaitForExit(1000))
            Assert.Equal("ran", Recorded()(0))
        Finally
            ' SIGTERM runs the service's OnStop; the Finally kills the process even when an
            ' assertion fails.
            Process.Start("kill", "-TERM " & service.Id).WaitForExit()
        End Try
        ' SIGTERM runs OnStop and the process ends.
        Assert.True(service.WaitForExit(10000))
        Assert.Equal(0, service.ExitCode)
    End Sub

    <Fact>
    Public Sub QuestionMarkTakesTheValueAtLoad()
        ' The job must come due in the minute the service was created in.
        WaitFor(Function() Now.Second < 50)
        ' Every "?" field takes the value current at load, so the job matches only in the load
        ' minute; the wait above leaves at least ten seconds of that minute.
        Start(Schedule("crontab.txt", "? ? ? ? ? " & Recorder("record") & " now"))
        Assert.True(WaitFor(Function() Recorded().Length = 1))
    End Sub
End Class

' Runs as a Windows service that reads a crontab-style file of jobs and launches each matching
' program through ShellExecute. OnStart picks the log level and file from the start arguments, and
' LoadCronJobs parses each line with LoadCronJob into a clsCronJob holding five clsCronCriteria
' fields before the timers start. Each minute timerMain_Elapsed asks every job's ProcessCronJob
' whether the current time matches, splits the command into program and arguments, and starts an
' AppLauncher on its own thread. timerReport writes hourly counts of launches and failures, which
' the main timer accumulates through Interlocked calls. m_RunDate is fixed when the service object
' is built, and it seeds both the "?" substitution and each interval field's last-seen value.
Imports System
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.IO

Public Class svcMain
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents timerMain As System.Timers.Timer
    Friend WithEvents timerReport As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.timerMain = New System.Timers.Timer
        Me.timerReport = New System.Timers.Timer
        CType(Me.timerMain, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.timerReport, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'timerMain
        '
        Me.timerMain.Interval = 1000
        '
        'timerReport
        '
        Me.timerReport.Interval = 3.6E+006
        '
        'svcMain
        '
        Me.ServiceName = "javaCron"
        CType(Me.timerMain, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.timerReport, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region
#Region "Constant Declarations"
    Private Const LOGALL_ARG As String = "/logall"
    Private Const LOGNONE_ARG As String = "/lognone"
    Private Const DEFAULT_CRONFILE As String = "crontab.txt"
    ''' <summary>
    ''' Minute interval in milliseconds that timerMain_Elapsed switches to after the first 1000 ms
    ''' tick, so from then on jobs are checked about once a minute.
    ''' </summary>
    Private Const TIMER_INTERVAL As Integer = 60000
    ''' <summary>
    ''' Number of schedule fields per line, in the order minute, hour, day of month, month and day
    ''' of week; it is also the index of the token that may hold the s: window style.
    ''' </summary>
    Public Const CRITERIA_COUNT As Integer = 5
    ''' <summary>
    ''' Ordered so checks can use &gt;= and &gt;: NONE turns off counting and the hourly report,
    ''' SOME counts runs and failures, and ALL also logs every launch and launch error.
    ''' </summary>
    Private Enum LOGLEVEL_CONSTS
        LOGLEVEL_NONE = 0
        LOGLEVEL_SOME = 1
        LOGLEVEL_ALL = 99
    End Enum
#End Region

#Region "Variable Declarations"
    ''' <summary>
    ''' Captured when the service object is constructed; LoadCronJob uses it to replace "?" in
    ''' fields and to seed each field's cronLast, so intervals count from this moment.
    ''' </summary>
    Private m_RunDate As Date = Now
    Private m_cronJobs As New Collection
    Private m_iHourRunCount As Integer = 0
    Private m_iHourFailCount As Integer = 0
    Private m_iHourReportCount As Integer = 0
    ''' <summary>
    ''' Text that SearchArray compares against; OnStart sets it before each Array.Exists call
    ''' because the predicate receives only the element.
    ''' </summary>
    Private sFindText As String = ""
    Private m_iLogLevel As LOGLEVEL_CONSTS = LOGLEVEL_CONSTS.LOGLEVEL_SOME
#End Region

#Region "Entry Point"
    ''' <summary>
    ''' Hands the single service object to the Service Control Manager through ServiceBase.Run.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New svcMain}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub
#End Region

#Region "Classes"
    Public Class clsCronJob
#Region "Class Declarations"
        ''' <summary>
        ''' Command text that follows the schedule fields and the optional s: token, rejoined with
        ''' single spaces.
        ''' </summary>
        Public cronJob As String = ""
        Public cronShow As AppLauncher.SHOWWINDOW_STYLES
        ''' <summary>
        ''' One entry per schedule field, indexed like the GetCurrentConstraint levels 0 to 4;
        ''' LoadCronJob fills all five.
        ''' </summary>
        Public cronCriteria(CRITERIA_COUNT - 1) As clsCronCriteria
        Private sFindText As String = ""
        ''' <summary>
        ''' A name's index in this list equals the number GetCurrentConstraint gives for the day of
        ''' week (sun = 0); month names map to index + 1.
        ''' </summary>
        Private m_DayList() As String = {"sun", "mon", "tue", "wed", "thu", "fri", "sat"}
        Private m_MonthList() As String = {"jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec"}
#End Region
#Region "Child Classes"
        ''' <summary>
        ''' cronData is the field text. For an interval field, cronValue counts changes of the time
        ''' value, cronLast is the value last seen and cronStep records whether the latest change
        ''' was a due step.
        ''' </summary>
        Public Class clsCronCriteria
            Public cronData As String = ""
            Public cronValue As Integer = 0
            Public cronLast As String = ""
            Public cronStep As Boolean = False
        End Class
#End Region

#Region "Public Methods"
        Public Function ProcessCronJob(ByVal thisDate As Date) As Boolean
            Dim sCompare As String = ""
            Dim strCheck As String = ""
            Dim bIntervalCheck As Boolean = False
            Dim bPass As Boolean = True
            Dim iCtr As Integer
            For iCtr = 0 To cronCriteria.GetUpperBound(0)
                With cronCriteria(iCtr)
                    sCompare = GetCurrentConstraint(iCtr, thisDate)
                    If .cronData.IndexOf("/") > 0 AndAlso .cronLast <> sCompare Then
                        Dim strArray() As String = .cronData.Split("/"c)
                        strCheck = strArray(0)
                        .cronValue += 1
                        .cronLast = sCompare
                        ' Val reads the digits after the slash; a step of 0 or 1 never skips,
                        ' because cronValue is then never below it.
                        If .cronValue < Val(strArray(1)) Then
                            bIntervalCheck = True
                        Else
                            .cronValue = 0
                        End If
                        .cronStep = Not bIntervalCheck
                    ElseIf .cronData.IndexOf("/") > 0 Then
                        ' Until its value changes again, an interval field keeps its last step's result.
                        strCheck = .cronData.Split("/"c)(0)
                        bIntervalCheck = Not .cronStep
                    Else
                        strCheck = .cronData
                    End If
                    ' An empty field, such as one produced by two adjacent spaces in the crontab
                    ' line, fails the whole job on every call.
                    If Not bIntervalCheck And strCheck <> "" Then
                        bPass = bPass And ProcessCriteria(strCheck, sCompare)
                    Else
                        bPass = False
                        Exit For
                    End If
                End With
            Next
            Return bPass
        End Function
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Tests one field against the current value, checking for a range first, then a list, then
        ''' a single value or "*". Values are compared with Val after EvalCriteria maps names, so
        ''' "mon-fri" becomes 1 to 5 and matches a Wednesday (3). A field holding both "-" and ","
        ''' is read as a range: in "1-5,10" the upper end "5,10" becomes "5,1", which Val reads as
        ''' 5.
        ''' </summary>
        Private Function ProcessCriteria(ByVal sCriteria As String, ByVal sCompare As String) As Boolean
            Dim strArray() As String = sCriteria.Split(","c)
            Dim iCtr As Integer
            If sCriteria.IndexOf("-") > 0 Then
                Dim rangeArray() As String = sCriteria.Split("-"c)
                If Val(sCompare) >= Val(EvalCriteria(rangeArray(0))) And Val(sCompare) <= Val(EvalCriteria(rangeArray(1))) Then Return True
            ElseIf sCriteria.IndexOf(",") > 0 Then
                For iCtr = 0 To strArray.GetUpperBound(0)
                    If Val(sCompare) = Val(EvalCriteria(strArray(iCtr))) Then Return True
                Next
            Else
                ' Text that Val cannot read as a number counts as 0, so a field like "abc" matches
                ' only a value of 0.
                If sCriteria = "*" Or Val(sCompare) = Val(EvalCriteria(sCriteria)) Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Maps a day or month name to its number by matching the first three letters without
        ''' regard to case, so "Sunday" gives "0" and "Dec" gives "12". Any other text comes back
        ''' cut to three characters with its case kept.
        ''' </summary>
        Private Function EvalCriteria(ByVal sCriteria As String) As String
            Dim iLoc As Integer = 0
            If sCriteria.Length > 3 Then sCriteria = sCriteria.Substring(0, 3)
            sFindText = sCriteria.ToLower
            iLoc = Array.FindIndex(m_DayList, AddressOf SearchArray)
            If iLoc >= 0 Then Return CStr(iLoc)
            iLoc = Array.FindIndex(m_MonthList, AddressOf SearchArray)
            If iLoc >= 0 Then Return CStr(iLoc + 1)
            Return sCriteria
        End Function

        ''' <summary>
        ''' Predicate for Array.FindIndex; it makes an exact, case-sensitive comparison with
        ''' sFindText, which EvalCriteria has already lowercased.
        ''' </summary>
        Private Function SearchArray(ByVal strText As String) As Boolean
            If strText = sFindText Then
                Return True
            Else
                Return False
            End If
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Holds one launch request so that runApp can run on its own thread with no parameters.
    ''' </summary>
    Public Class AppLauncher
        Private appPath As String = ""
        Private appArgs As String = ""
        Private appShow As Integer = 0
#Region "Enumerations"
        ''' <summary>
        ''' Values are passed unchanged as ShellExecute's nShowCmd; LoadCronJob replaces s: values
        ''' outside 0 to 3 with SW_SHOWNORMAL.
        ''' </summary>
        Public Enum SHOWWINDOW_STYLES
            SW_SHOWHIDDEN = 0
            SW_SHOWNORMAL = 1
            SW_SHOWMINIMIZED = 2
            SW_SHOWMAXIMIZED = 3
        End Enum
#End Region
#Region "Class Methods"
        Public Sub New(ByVal sPath As String, ByVal sArgs As String, ByVal iShow As SHOWWINDOW_STYLES)
            appPath = sPath
            appArgs = sArgs
            appShow = iShow
        End Sub
#End Region
#Region "Public Methods"
        Public Sub runApp()
            ' An empty operation makes ShellExecute use the file's default verb. The result code is
            ' not checked.
            Call ShellExecute(0, "", appPath, appArgs, getPath, appShow)
        End Sub
#End Region
#Region "Private Methods"
        Private Function getPath() As String
            ' The working directory is the program's folder. A path with no backslash gets an empty
            ' directory, so the program is found on the search path and runs in the current folder.
            If appPath.IndexOf("\") >= 0 Then
                Return appPath.Substring(0, appPath.LastIndexOf("\"))
            Else
                Return ""
            End If
        End Function
#End Region
        ''' <summary>
        ''' Uses the ANSI entry point, so the path, arguments and directory are sent as ANSI
        ''' strings.
        ''' </summary>
        Private Declare Function ShellExecute Lib "shell32" Alias "ShellExecuteA" ( _
            ByVal hWnd As Integer, _
            ByVal lpOperation As String, _
            ByVal lpFile As String, _
            ByVal lpParameters As String, _
            ByVal lpDirectory As String, _
            ByVal nShowCmd As Integer) As Integer
    End Class
#End Region

    ''' <summary>
    ''' Returns the date part a field is matched against, as text: level 0 is the minute, 1 the
    ''' hour, 2 the day of month, 3 the month from 1 to 12 and 4 the day of week. Any other level
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function GetCurrentConstraint(ByVal iLevel As Integer, ByVal objDate As Date) As String
        Select Case iLevel
            Case 0 'minute
                Return objDate.Minute.ToString
            Case 1 'hour
                Return objDate.Hour.ToString
            Case 2 'month day
                Return objDate.Day.ToString
            Case 3 'month 
                Return objDate.Month.ToString
            Case 4 'week day
                ' Converting the DayOfWeek value to String yields its number, so Sunday is "0",
                ' the same index EvalCriteria gives "sun".
                Return objDate.DayOfWeek
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Adds one job to m_cronJobs for each line that is not empty, does not start with "#" and has
    ''' a space after its first character. Any error, including one from LoadCronJob on a short
    ''' line, stops reading, puts the message in strErrOut and returns False. Jobs added before the
    ''' error stay in the collection.
    ''' </summary>
    Private Function LoadCronJobs(ByVal strCronFile As String, Optional ByRef strErrOut As String = "") As Boolean
        Dim fsCrontab As System.IO.FileStream = Nothing
        Try
            fsCrontab = New System.IO.FileStream(strCronFile, IO.FileMode.Open, IO.FileAccess.Read)
            Dim stmrStrmReader As New System.IO.StreamReader(fsCrontab)
            Dim strRead As String = ""
            Dim iCtr As Integer = 0
            stmrStrmReader.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            While stmrStrmReader.Peek() > -1
                strRead = stmrStrmReader.ReadLine.Trim
                If strRead.Length > 0 AndAlso (Not strRead.StartsWith("#") And strRead.IndexOf(" ") > 0) Then
                    If strRead.IndexOf(ControlChars.Lf) > 0 Then
                        Dim strArray() As String = strRead.Split(ControlChars.Lf)
                        For iCtr = 0 To strArray.GetUpperBound(0)
                            If strArray(iCtr).Length > 0 AndAlso (Not strArray(iCtr).StartsWith("#") And strArray(iCtr).IndexOf(" ") > 0) Then
                                LoadCronJob(strArray(iCtr))
                            End If
                        Next
                    ElseIf strRead.IndexOf(" ") > 0 Then
                        LoadCronJob(strRead)
                    End If
                End If
            End While
            stmrStrmReader.Close()
            fsCrontab.Close()
            Return True
        Catch e As Exception
            strErrOut = e.Message
            If fsCrontab IsNot Nothing Then fsCrontab.Close()
            Return False
        End Try
    End Function

    Private Sub LoadCronJob(ByVal thisLine As String)
        Dim thisArray() As String
        Dim iCtr As Integer = 0
        Dim iLoc As Integer = 0

        thisArray = thisLine.Split(" "c)
        Dim thisCron As New clsCronJob

        With thisCron
            For iCtr = 0 To CRITERIA_COUNT - 1
                .cronCriteria(iCtr) = New clsCronJob.clsCronCriteria
                .cronCriteria(iCtr).cronData = InitCriteria(thisArray(iCtr), iCtr).Trim
                .cronCriteria(iCtr).cronValue = 0
                .cronCriteria(iCtr).cronLast = GetCurrentConstraint(iCtr, m_RunDate)
            Next
            ' An s: token with a value sets the window style and moves the command start to the
            ' seventh token; a bare "s:" becomes the first word of the command.
            If thisArray(CRITERIA_COUNT).ToLower.StartsWith("s:") And thisArray(CRITERIA_COUNT).Length > 2 Then
                iLoc = CRITERIA_COUNT + 1
                .cronShow = CType(Val(thisArray(CRITERIA_COUNT).Substring(2)), AppLauncher.SHOWWINDOW_STYLES)
                If .cronShow < AppLauncher.SHOWWINDOW_STYLES.SW_SHOWHIDDEN Or .cronShow > AppLauncher.SHOWWINDOW_STYLES.SW_SHOWMAXIMIZED Then
                    .cronShow = AppLauncher.SHOWWINDOW_STYLES.SW_SHOWNORMAL
                End If
            Else
                .cronShow = AppLauncher.SHOWWINDOW_STYLES.SW_SHOWNORMAL
                iLoc = CRITERIA_COUNT
            End If
            For iCtr = iLoc To thisArray.GetUpperBound(0)
                .cronJob += thisArray(iCtr) & " "
            Next
            .cronJob = .cronJob.TrimEnd()
        End With

        m_cronJobs.Add(thisCron)
    End Sub

    ''' <summary>
    ''' "?" stands for the value at service start, so a "?" in the hour field of a service started
    ''' at 14:05 becomes "14".
    ''' </summary>
    Private Function InitCriteria(ByVal sCriteria As String, ByVal iLevel As Integer) As String
        Return sCriteria.Replace("?", GetCurrentConstraint(iLevel, m_RunDate))
    End Function

    ''' <summary>
    ''' Predicate for Array.Exists in OnStart; the match is exact and case-sensitive, so "/LOGALL"
    ''' is not recognised.
    ''' </summary>
    Private Function SearchArray(ByVal strText As String) As Boolean
        If strText = sFindText Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Any argument may be /lognone or /logall; /logall is checked second, so it wins when both are
    ''' given. Only the first argument, when it is neither flag, is taken as the crontab path, and a
    ''' missing file falls back to crontab.txt beside the executable. If loading fails, the error is
    ''' logged and the service stops itself through a ServiceController.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Dim strFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DEFAULT_CRONFILE)
        Dim strLoadStatus As String = ""
        Dim thisService As New ServiceProcess.ServiceController(Me.ServiceName)
        Try
            If (args.GetUpperBound(0) >= 0) Then
                sFindText = LOGNONE_ARG
                m_iLogLevel = CType(IIf(Array.Exists(args, AddressOf SearchArray), _
                    (LOGLEVEL_CONSTS.LOGLEVEL_NONE), m_iLogLevel), LOGLEVEL_CONSTS)
                sFindText = LOGALL_ARG
                m_iLogLevel = CType(IIf(Array.Exists(args, AddressOf SearchArray), _
                    (LOGLEVEL_CONSTS.LOGLEVEL_ALL), m_iLogLevel), LOGLEVEL_CONSTS)

                If args(0) <> LOGNONE_ARG And args(0) <> LOGALL_ARG Then
                    If System.IO.File.Exists(args(0)) Then
                        strFile = args(0)
                    Else
                        System.Diagnostics.EventLog.WriteEntry(Me.ServiceName, "Error: File not found: """ _
                            & args(0) & """" & vbCrLf & vbCrLf & "Defaulting to file: """ _
                            & strFile & """", EventLogEntryType.Error)
                    End If
                End If
            End If
            If LoadCronJobs(strFile, strLoadStatus) Then
                System.Diagnostics.EventLog.WriteEntry(Me.ServiceName, "Starting up (using """ & strFile & """; loaded " _
                    & m_cronJobs.Count.ToString & " job(s) )", EventLogEntryType.Information)
                ' timerMain's first tick comes after 1000 ms, and the handler then raises the
                ' interval to a minute.
                timerMain.Start()
                ' The hourly report runs only when counting is on.
                If m_iLogLevel > LOGLEVEL_CONSTS.LOGLEVEL_NONE Then
                    timerReport.Start()
                End If
            Else
                Throw New Exception(strLoadStatus)
            End If
        Catch e As Exception
            System.Diagnostics.EventLog.WriteEntry(Me.ServiceName, "Problem occurred while loading cron jobs." _
                & vbCrLf & vbCrLf & "Error: " & e.Message, EventLogEntryType.Error)
            thisService.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the timers ends scheduling; programs already started through ShellExecute are not
    ''' touched.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        timerReport.Stop()
        timerMain.Stop()
    End Sub

    ''' <summary>
    ''' Checks every job in file order against one captured time, so all jobs in a tick see the same
    ''' minute, and launches each match. iCtr is the job's 1-based position and is used only in the
    ''' log.
    ''' </summary>
    Private Sub timerMain_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timerMain.Elapsed
        Dim iCtr As Integer = 0
        Dim dtExecutionTime As DateTime = DateAndTime.Now
        Dim tmpArgs() As String
        Dim sThisArgs As String = ""
        Dim sThisJob As String = ""
        Dim iPos As Integer = 0

        ' Only the first tick, 1000 ms after start, finds the short interval; every later tick
        ' comes a minute apart.
        If timerMain.Interval < TIMER_INTERVAL Then timerMain.Interval = TIMER_INTERVAL
        For Each cronJob As clsCronJob In m_cronJobs
            iCtr += 1
            If cronJob.ProcessCronJob(dtExecutionTime) Then
                sThisJob = cronJob.cronJob
                sThisArgs = ""
                ' When the command starts with a quote and holds another, the text between the two is
                ' the program and everything after the second quote is the argument string. For
                ' example, "C:\My App\a.exe" -x gives program C:\My App\a.exe and arguments " -x".
                If sThisJob.IndexOf("""") = 0 AndAlso sThisJob.IndexOf("""") <> sThisJob.LastIndexOf("""") Then
                    sThisArgs = sThisJob.Substring(sThisJob.IndexOf("""", sThisJob.IndexOf("""") + 1) + 1)
                    sThisJob = sThisJob.Substring(1, sThisJob.IndexOf("""", sThisJob.IndexOf("""") + 1) - 1)
                ElseIf sThisJob.IndexOf(" ") > 0 Then
                    tmpArgs = sThisJob.Split(" "c)
                    sThisJob = tmpArgs(0)
                    For iPos = 1 To tmpArgs.GetUpperBound(0)
                        sThisArgs += tmpArgs(iPos) & " "
                    Next
                    sThisArgs = sThisArgs.TrimEnd
                End If
                Try
                    Dim launcher As New AppLauncher(sThisJob, sThisArgs, cronJob.cronShow)
                    ' ShellExecute runs on the new thread, so this loop does not wait for it and
                    ' errors raised there fall outside this Try; the run count below counts thread
                    ' starts.
                    Dim appThread As New System.Threading.Thread(AddressOf launcher.runApp)
                    appThread.Start()
                    appThread = Nothing
                    launcher = Nothing
                    If m_iLogLevel >= LOGLEVEL_CONSTS.LOGLEVEL_ALL Then
                        System.Diagnostics.EventLog.WriteEntry(Me.ServiceName, "Executed Job #" & CStr(iCtr) & vbCrLf & vbCrLf _
                            & "Details:" & vbCrLf & vbCrLf _
                            & "Minute: " & cronJob.cronCriteria(0).cronData & " (" & GetCurrentConstraint(0, dtExecutionTime) & ")" & vbCrLf _
                            & "Hour: " & cronJob.cronCriteria(1).cronData & " (" & GetCurrentConstraint(1, dtExecutionTime) & ")" & vbCrLf _
                            & "Day: " & cronJob.cronCriteria(2).cronData & " (" & GetCurrentConstraint(2, dtExecutionTime) & ")" & vbCrLf _
                            & "Month: " & cronJob.cronCriteria(3).cronData & " (" & GetCurrentConstraint(3, dtExecutionTime) & ")" & vbCrLf _
                            & "DayOfWeek: " & cronJob.cronCriteria(4).cronData & " (" & GetCurrentConstraint(4, dtExecutionTime) & ")" & vbCrLf _
                            & "Job: " & sThisJob, EventLogEntryType.Information)
                    End If
                    ' Interlocked is used because timerReport_Elapsed reads and resets these
                    ' counts from its own timer callback.
                    If m_iLogLevel >= LOGLEVEL_CONSTS.LOGLEVEL_SOME Then Threading.Interlocked.Increment(m_iHourRunCount)
                Catch ex As Exception
                    If m_iLogLevel >= LOGLEVEL_CONSTS.LOGLEVEL_ALL Then
                        System.Diagnostics.EventLog.WriteEntry(Me.ServiceName, "Could not execute file (" & sThisJob & ")" & vbCrLf _
                        & vbCrLf & "Error: " & ex.Message, EventLogEntryType.Error)
                    End If
                    If m_iLogLevel >= LOGLEVEL_CONSTS.LOGLEVEL_SOME Then Threading.Interlocked.Increment(m_iHourFailCount)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' The interval of 3.6E+006 ms is one hour. Counts are reset as each report reads them, so every report
    ''' covers only the past hour.
    ''' </summary>
    Private Sub timerReport_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timerReport.Elapsed
        ' Unlike the job counts, the report number is never reset while the service runs.
        m_iHourReportCount += 1
        System.Diagnostics.EventLog.WriteEntry(Me.ServiceName, "Hourly Report (#" & CStr(m_iHourReportCount) & ") :" & vbCrLf & vbCrLf _
            & "Total Jobs Executed: " & Threading.Interlocked.Exchange(m_iHourRunCount, 0).ToString & vbCrLf _
            & "Total Jobs Failed: " & Threading.Interlocked.Exchange(m_iHourFailCount, 0).ToString, EventLogEntryType.Information)
    End Sub
End Class

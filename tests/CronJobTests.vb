''' <summary>
''' The matching rules of clsCronJob.ProcessCronJob, on jobs built as LoadCronJob builds them: each
''' field's text, with its last value set to the value current at load.
''' </summary>
Public Class CronJobTests
    Private Shared ReadOnly Loaded As New Date(2026, 1, 5, 10, 10, 0) ' a Monday

    Private Shared Function Job(ByVal fields As String) As svcMain.clsCronJob
        Dim thisJob As New svcMain.clsCronJob
        Dim values() As String = fields.Split(" "c)
        For iCtr As Integer = 0 To svcMain.CRITERIA_COUNT - 1
            thisJob.cronCriteria(iCtr) = New svcMain.clsCronJob.clsCronCriteria With {
                .cronData = values(iCtr), .cronLast = svcMain.GetCurrentConstraint(iCtr, Loaded)}
        Next
        Return thisJob
    End Function

    Private Shared Function Matches(ByVal fields As String, ByVal minute As Integer) As Boolean
        Return Job(fields).ProcessCronJob(Loaded.AddMinutes(minute - Loaded.Minute))
    End Function

    ''' <summary>One job's results on successive ticks, given in minutes after load.</summary>
    Private Shared Function Ticks(ByVal fields As String, ByVal ParamArray minutesAfterLoad() As Integer) As Boolean()
        Dim thisJob As svcMain.clsCronJob = Job(fields)
        Return minutesAfterLoad.Select(Function(minutes) thisJob.ProcessCronJob(Loaded.AddMinutes(minutes))).ToArray()
    End Function

    <Fact>
    Public Sub StarsValuesListsAndRanges()
        Assert.True(Matches("* * * * *", 0))
        Assert.True(Matches("5 10 5 1 1", 5))
        Assert.False(Matches("5 10 5 1 1", 6))
        Assert.False(Matches("5 11 * * *", 5))
        Assert.True(Matches("1,5,9 * * * *", 9))
        Assert.False(Matches("1,5,9 * * * *", 8))
        Assert.True(Matches("3-7 * * * *", 7))
        Assert.False(Matches("3-7 * * * *", 8))
        ' A dash is read before a comma: "1-3,9" is the range 1 to 3.
        Assert.True(Matches("1-3,9 * * * *", 2))
        Assert.False(Matches("1-3,9 * * * *", 9))
    End Sub

    <Fact>
    Public Sub DayAndMonthNamesTakeTheirFirstThreeLetters()
        Assert.True(Matches("* * * JANUARY Monday", 0))
        Assert.True(Matches("* * * dec,Jan sun-TUE", 0))
        Assert.False(Matches("* * * feb *", 0))
        Assert.False(Matches("* * * * tue,wed", 0))
    End Sub

    <Fact>
    Public Sub IntervalsCountStepsFromLoadAndABlockedStepFailsTheJob()
        Assert.Equal({False, False, True, False, False, True}, Ticks("*/3 * * * *", 1, 2, 3, 4, 5, 6))
        ' Between changes of the hour, "*/2" keeps the result of its last step.
        Assert.Equal({False, False, False, True, True}, Ticks("* */2 * * *", 1, 50, 51, 110, 111))
    End Sub

    <Fact>
    Public Sub EmptyFieldNeverMatches()
        Assert.False(Matches("* *  * *", 0))
    End Sub
End Class

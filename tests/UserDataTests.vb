''' <summary>
''' Checks the day-list helpers, the round trip of saving and loading the data file, and the choice
''' of the next scheduled run. Settings and Schedule are shared state that SaveData writes and
''' LoadData refills, so each test sets them up before saving. DeviceTest restores the data file
''' afterwards.
''' </summary>
Public Class UserDataTests
    Inherits DeviceTest

    <Fact>
    Public Sub DayListsMatchWholeDays()
        Dim Days As String = "1,11"
        ' Days is a comma-separated list: SwapDay appends a day that is missing and removes one
        ' that is present.
        UserData.SwapDay(Days, 3)
        Assert.Equal("1,11,3", Days)
        UserData.SwapDay(Days, 3)
        Assert.Equal("1,11", Days)
        ' Days are matched whole, so 1 is not found inside 11.
        Assert.False(UserData.DayExists("11", 1))
        UserData.RemoveDay(Days, 1)
        Assert.Equal("11", Days)
    End Sub

    <Fact>
    Public Sub LoadDataReadsWhatSaveDataWrote()
        UserData.Settings = New UserData.SettingsType With {.Enabled = True, .SavePIN = True, .SIMPIN = "1234", .NextAction = "1"}
        For X = 0 To 8
            UserData.Schedule(X) = New UserData.ScheduleType With {.ScheduleID = X, .Active = True, .Days = "1," & X,
                .Time = TimeSerial(7, X, 30), .Action = UserData.Action.Off}
        Next
        Dim Saved As UserData.ScheduleType() = UserData.Schedule.Clone()
        UserData.SaveData()
        ' The SIM PIN must not appear in the file as plain text.
        Assert.DoesNotContain("1234", File.ReadAllText(DataFile))

        UserData.Settings = Nothing
        Array.Clear(UserData.Schedule, 0, 9)
        UserData.LoadData()
        Assert.Equal(New UserData.SettingsType With {.Enabled = True, .SavePIN = True, .SIMPIN = "1234", .NextAction = "1"}, UserData.Settings)
        Assert.Equal(Saved, UserData.Schedule)

        ' A PIN with a non-digit reads back as 0.
        UserData.Settings.SIMPIN = "12a4"
        UserData.SaveData()
        UserData.LoadData()
        Assert.Equal("0", UserData.Settings.SIMPIN)
    End Sub

    <Fact>
    Public Sub SaveDataOfSettingsOnlyLeavesTheSchedules()
        UserData.LoadData()
        UserData.Schedule(0).Days = "1"
        UserData.SaveData()
        UserData.Schedule(0).Days = "2"
        UserData.Settings.NextAction = "1"
        ' SaveData(True) writes the settings only, so the schedule keeps the Days value of 1 saved
        ' earlier.
        UserData.SaveData(True)

        UserData.LoadData()
        Assert.Equal("1", UserData.Schedule(0).Days)
        Assert.Equal("1", UserData.Settings.NextAction)
    End Sub

    <Fact>
    Public Sub LoadDataShowsAFieldThatDoesNotParse()
        File.WriteAllText(DataFile, "<PS_Data><Settings><Enabled>maybe</Enabled></Settings></PS_Data>")
        Assert.Equal("Error Loading Data", BoxTitle(Sub() UserData.LoadData()))
    End Sub

    <Fact>
    Public Sub SetNextRunSchedulesTheEarliestActionAhead()
        ' Schedule 2 runs at midnight today, which has already passed, so it moves a week on.
        ' Schedule 1, tomorrow at 07:30, beats schedule 0 on the day after. The run is set one
        ' second past 07:30.
        Dim Tomorrow As Date = Now.Date.AddDays(1)
        UserData.LoadData()
        Array.Clear(UserData.Schedule, 0, 9)
        UserData.Schedule(0) = New UserData.ScheduleType With {.Active = True, .Days = CStr(Tomorrow.AddDays(1).DayOfWeek),
            .Time = TimeSerial(6, 0, 0), .Action = UserData.Action.On}
        UserData.Schedule(1) = New UserData.ScheduleType With {.Active = True, .Days = CStr(Tomorrow.DayOfWeek),
            .Time = TimeSerial(7, 30, 0), .Action = UserData.Action.Off}
        UserData.Schedule(2) = New UserData.ScheduleType With {.Active = True, .Days = CStr(Now.DayOfWeek),
            .Time = TimeSerial(0, 0, 0), .Action = UserData.Action.On}
        UserData.Settings.Enabled = True

        UserData.SetNextRun()
        Assert.Equal(UserData.PS_AppPath & vbTab & Tomorrow.ToString("yyyy-MM-dd") & " 07:30:01" & vbLf, ScheduledRuns())
        Assert.Equal("1", UserData.Settings.NextAction)

        ' Disabling clears any scheduled run.
        UserData.Settings.Enabled = False
        UserData.SetNextRun()
        Assert.Equal("", ScheduledRuns())
    End Sub

    <Fact>
    Public Sub LineInitAnswers()
        Assert.Equal(0, UserData.LineInit(0))
    End Sub
End Class

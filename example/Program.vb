' What the phone app does with PSCommon: behind the trial and registration check, toggle the days
' given as arguments in schedule 0, make it active, schedule the next run of PSRun.exe and save.
Module Program
    Sub Main(ByVal Args() As String)
        If Not Security.IsRegOk() Then Exit Sub
        Console.WriteLine(Security.CheckReg().ErrorMessage)

        UserData.LoadData()
        For Each D As String In Args
            UserData.SwapDay(UserData.Schedule(0).Days, CInt(D))
        Next
        UserData.Schedule(0).Active = True
        UserData.Settings.Enabled = True
        UserData.SetNextRun()
        UserData.SaveData()

        Console.WriteLine("Schedule 0 days: " & UserData.Schedule(0).Days)
        Console.WriteLine("Next action: " & UserData.Settings.NextAction)
    End Sub
End Module

''' <summary>
''' Checks that RunAppAtTime records a run as one tab-separated app and time line, and that
''' RunAppCancel removes that line again.
''' </summary>
Public Class RunAppAtTests
    Inherits DeviceTest

    <Fact>
    Public Sub RunAppCancelTakesBackRunAppAtTime()
        Assert.True(RunAppAt.RunAppAtTime("\Windows\App.exe", #2027-01-02 03:04:05#))
        Assert.Equal("\Windows\App.exe" & vbTab & "2027-01-02 03:04:05" & vbLf, ScheduledRuns())
        Assert.True(RunAppAt.RunAppCancel("\Windows\App.exe"))
        Assert.Equal("", ScheduledRuns())
    End Sub
End Class

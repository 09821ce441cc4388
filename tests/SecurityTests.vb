''' <summary>
''' Checks encryption and the trial and registration checks. These keep their state in encrypted
''' values under a subkey of ControlPanel\Notifications, which the tests reach through RegKey and
''' overwrite to steer CheckReg.
''' </summary>
Public Class SecurityTests
    Inherits DeviceTest

    Private Shared Function RegKey() As String
        ' Each test starts with an empty registry, so the first subkey is the one CheckReg
        ' created.
        Return "ControlPanel\Notifications\" & New Registry().EnumKey(HKCU, "ControlPanel\Notifications", 0)
    End Function

    <Fact>
    Public Sub DeCryptGivesBackWhatEnCryptHid()
        Dim Hidden As String = Security.EnCrypt("1234", "Key")
        ' Four characters become eight hex digits, two for each character.
        Assert.Matches("^([0-9A-F]{2}){4}$", Hidden)
        Assert.Equal("1234", Security.DeCrypt(Hidden, "Key"))
    End Sub

    <Fact>
    Public Sub FirstCheckStartsAFourteenDayTrial()
        Dim Status As Security.RegStatusType = Security.CheckReg()
        Assert.True(Status.Ok)
        Assert.Equal(Security.RegStatusType.Type.Trial, Status.RegType)
        Assert.EndsWith("will expire on " & Now.Date.AddDays(14).ToLongDateString, Status.ErrorMessage)
        Assert.True(Security.IsRegOk())
    End Sub

    <Theory>
    <InlineData(-15)>
    <InlineData(1)>
    Public Sub TrialExpiresOutsideItsFourteenDays(ByVal DaysFromToday As Integer)
        Security.CheckReg()
        Dim FirstRun As String = Now.Date.AddDays(DaysFromToday).ToLongDateString
        ' A first-run date 15 days back and one a day ahead both fall outside the trial, so
        ' CheckReg reports it as expired.
        Registry.SetString(HKCU, RegKey(), "BDA", Security.EnCrypt(FirstRun, "YOUR_APP_KEY"))

        Dim Status As Security.RegStatusType = Security.CheckReg()
        Assert.False(Status.Ok)
        Assert.StartsWith("The trial period has expired.", Status.ErrorMessage)
        Dim Ok As Boolean = True
        ' IsRegOk shows a box titled Trial Expired and returns False.
        Assert.Equal("Trial Expired", BoxTitle(Sub() Ok = Security.IsRegOk()))
        Assert.False(Ok)
    End Sub

    <Fact>
    Public Sub AStoredCodeThatDoesNotCheckIsRefused()
        Security.CheckReg()
        SetOwner("Jane Doe")
        ' A stored code that fails the check makes CheckReg fail even when an owner is set.
        Registry.SetString(HKCU, RegKey(), "SAROUTE", Security.EnCrypt("NOTACODE", "YOUR_APP_KEY"))

        Dim Status As Security.RegStatusType = Security.CheckReg()
        Assert.False(Status.Ok)
        Assert.Equal("Invalid Registration Code", Status.ErrorMessage)
    End Sub

    <Fact>
    Public Sub SetRegCodeNeedsAnOwnerAndAValidCode()
        ' Done starts as True, so a False afterwards proves SetRegCode returned False. The owner
        ' check comes before the code is judged.
        Dim Done As Boolean = True
        Assert.Equal("Owner Name Missing", BoxTitle(Sub() Done = Security.SetRegCode("1234-5678")))
        Assert.False(Done)

        SetOwner("Jane Doe")
        Done = True
        Assert.Equal("Invalid Entry", BoxTitle(Sub() Done = Security.SetRegCode("1234-5678")))
        Assert.False(Done)
    End Sub
End Class

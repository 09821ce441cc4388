''' <summary>
''' Checks the registry wrapper against a registry that each test starts empty. Shared methods take
''' a root and path and open the keys themselves. Instance methods such as SetValueInteger work on a
''' handle from CreateKey, which the caller closes with CloseKey.
''' </summary>
Public Class RegistryTests
    Inherits DeviceTest

    <Fact>
    Public Sub NewKeyMakesAKeyThatCreateKeyThenOpens()
        Dim Disposition As Registry.KeyDisposition
        ' The key is absent at first because the DeviceTest constructor deletes the registry file
        ' before each test.
        Assert.False(Registry.KeyExists(HKCU, "Software\PS"))
        Assert.True(Registry.NewKey(HKCU, "Software\PS"))
        Assert.True(Registry.KeyExists(HKCU, "Software\PS"))

        Registry.CloseKey(Registry.CreateKey(HKCU, "Software\PS\New", "", Disposition))
        Assert.Equal(Registry.KeyDisposition.REG_CREATED_NEW_KEY, Disposition)
        ' A path in different letter case still reports the existing key, so key paths are matched
        ' without regard to case.
        Registry.CloseKey(Registry.CreateKey(HKCU, "software\ps\NEW", "", Disposition))
        Assert.Equal(Registry.KeyDisposition.REG_OPENED_EXISTING_KEY, Disposition)
    End Sub

    <Fact>
    Public Sub SetStringWritesOnlyToAKeyThatExists()
        Registry.NewKey(HKCU, "Software\PS")
        Assert.True(Registry.SetString(HKCU, "Software\PS", "Name", "Value"))
        Assert.Equal("Value", Registry.GetString(HKCU, "Software\PS", "Name"))
        ' A missing value in an existing key reads as an empty string, but a missing key, as
        ' below, reads as Nothing.
        Assert.Equal("", Registry.GetString(HKCU, "Software\PS", "Missing"))
        Assert.True(Registry.SetString(HKCU, "Software\PS", "Empty", ""))
        Registry.SetString(HKCU, "Software\PS", "Town", "Łódź")
        Assert.Equal("Łódź", Registry.GetString(HKCU, "Software\PS", "Town"))

        Assert.False(Registry.SetString(HKCU, "Software\Missing", "Name", "Value"))
        Assert.Null(Registry.GetString(HKCU, "Software\Missing", "Name"))
    End Sub

    <Fact>
    Public Sub IntegersAndBinariesReadBackAsWritten()
        Dim Reg As New Registry
        Dim Disposition As Registry.KeyDisposition
        Dim hKey As Integer = Registry.CreateKey(HKCU, "Software\PS", "", Disposition)
        Reg.SetValueInteger(hKey, "Count", -42)
        Reg.SetValueBinary(hKey, "Bytes", {1, 2, 3})

        Assert.Equal(-42, Reg.QueryValueInteger(hKey, "Count"))
        Registry.CloseKey(hKey)
        ' The shared GetBinary reads the value again after the handle is closed, so the value must
        ' have reached the key itself.
        Assert.Equal(New Byte() {1, 2, 3}, Registry.GetBinary(HKCU, "Software\PS", "Bytes"))
    End Sub

    <Fact>
    Public Sub GetOwnerNameReadsTheOwnersUnicodeName()
        ' There is no owner name, and Nothing comes back, until SetOwner writes the Unicode bytes
        ' under ControlPanel\Owner.
        Assert.Null(Registry.GetOwnerName())
        SetOwner("Jane Doe")
        Assert.Equal("Jane Doe", Registry.GetOwnerName())
    End Sub

    <Fact>
    Public Sub EnumKeyListsSubkeysByIndex()
        Registry.NewKey(HKCU, "Software\PS\One")
        Registry.NewKey(HKCU, "Software\PS\Two\Deeper")
        Dim Reg As New Registry

        ' Only direct children are listed, so Deeper is not. NewKey made Two on the way to Deeper,
        ' which puts index 2 past the end and gives Nothing.
        Assert.Equal("One", Reg.EnumKey(HKCU, "Software\PS", 0))
        Assert.Equal("Two", Reg.EnumKey(HKCU, "Software\PS", 1))
        Assert.Null(Reg.EnumKey(HKCU, "Software\PS", 2))
    End Sub

    <Fact>
    Public Sub DeleteValueRemovesTheValue()
        Registry.NewKey(HKCU, "Software\PS")
        Registry.SetString(HKCU, "Software\PS", "Name", "Value")

        Assert.True(New Registry().DeleteValue(HKCU, "Software\PS", "Name"))
        Assert.Equal("", Registry.GetString(HKCU, "Software\PS", "Name"))
        Assert.False(New Registry().DeleteValue(HKCU, "Software\Missing", "Name"))
    End Sub

    <Fact>
    Public Sub RootNameToValueKnowsOnlyRootKeys()
        Assert.Equal(Registry.RootKey.HKEY_USERS, New Registry().RootNameToValue("HKEY_USERS"))
        ' A name that is not a root key maps to 0.
        Assert.Equal(0, New Registry().RootNameToValue("HKEY_NOWHERE"))
    End Sub
End Class

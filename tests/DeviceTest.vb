''' <summary>
''' Each test starts with an empty stand-in registry and run record of its own, and ends with the
''' data file as it was.
''' </summary>
Public MustInherit Class DeviceTest
    Implements IDisposable

    Protected Const HKCU = Registry.RootKey.HKEY_CURRENT_USER
    Protected ReadOnly RunFile As String = Path.Combine(UserData.AppPath, "runappat.txt")
    Protected ReadOnly DataFile As String = Path.Combine(UserData.AppPath, "PS_Data.xml")
    Private ReadOnly SavedData As String = File.ReadAllText(DataFile)

    Public Sub New()
        Dim RegistryFile As String = Path.Combine(UserData.AppPath, "registry.txt")
        File.Delete(RegistryFile)
        File.Delete(RunFile)
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", RegistryFile)
        Environment.SetEnvironmentVariable("COREDLL_RUNAPPAT", RunFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(DataFile, SavedData)
    End Sub

    ''' <summary>
    ''' Runs Action, closes the message box it opens and returns the box's title.
    ''' </summary>
    Protected Shared Function BoxTitle(ByVal Action As Action) As String
        Dim Title As String = Nothing
        Dim Closer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                                        Title = Box.Text
                                        Box.Close()
                                        Exit For
                                    Next
                                End Sub
        Closer.Start()
        Action()
        Closer.Dispose()
        Return Title
    End Function

    Protected Shared Sub SetOwner(ByVal Name As String)
        Dim Disposition As Registry.KeyDisposition
        Dim hKey As Integer = Registry.CreateKey(HKCU, "ControlPanel\Owner", "", Disposition)
        Call New Registry().SetValueBinary(hKey, "Owner", Text.Encoding.Unicode.GetBytes(Name))
        Registry.CloseKey(hKey)
    End Sub

    ''' <summary>
    ''' What the coredll stand-in records as scheduled: one "app, tab, time" line an app.
    ''' </summary>
    Protected Function ScheduledRuns() As String
        Return If(File.Exists(RunFile), File.ReadAllText(RunFile), "")
    End Function
End Class

' Keeps the app's settings and schedule slots in shared fields, read from and written back to
' PS_Data.xml beside the executable. Each schedule's days are a comma-separated list of day
' numbers, edited through RemoveDay, AddDay and SwapDay. SetNextRun expands every active slot into
' candidate run times and registers the earliest with RunAppAt for PSRun.exe. LoadData fills the
' shared state that SetNextRun and SaveData read. SaveData edits the loaded file in place, so the
' file must already hold the Settings and Schedule elements.
Imports System.Xml
Imports System.Security.Cryptography
Imports System.IO


Partial Public Class UserData
    Const DataFileName As String = "PS_Data.xml"
    Public Shared TimePicked As DateTime
    Public Shared Settings As SettingsType
    Public Enum Action
        [On] = 0
        [Off] = 1
    End Enum

    <Runtime.InteropServices.DllImport("PS.dll")> _
    Public Shared Function LineInit(ByVal hWnd As Integer) As Integer

    End Function

    ''' <summary>
    ''' CodeBase is a URI, so it is turned into a local path before its folder is taken.
    ''' </summary>
    Public Shared AppPath As String = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase).LocalPath)
    Public Shared PS_AppPath As String = AppPath & "\PSRun.exe"
    Public Structure SettingsType
        Dim Enabled As Boolean
        Dim SavePIN As Boolean
        Dim SIMPIN As String
        Dim NextAction As String
    End Structure

    Public Structure ScheduleType
        Dim ScheduleID As Integer
        Dim Active As Boolean
        Dim Days As String
        Dim Time As Date
        Dim Action As Action
    End Structure

    Public Shared Schedule(9) As ScheduleType

    ''' <summary>
    ''' Padding with commas lets a single Replace remove an entry anywhere in the list. For example,
    ''' "1,3,5" with 3 becomes ",1,3,5,", then ",1,5,", then "1,5". Removing the only entry, "3",
    ''' leaves "".
    ''' </summary>
    Public Shared Function RemoveDay(ByRef AllDays As String, ByVal Day As Integer)
        Dim D As String = "," & AllDays & ","
        D = Replace(D, "," & Day & ",", ",")
        If Left(D, 1) = "," Then D = Mid(D, 2)
        If Right(D, 1) = "," Then D = Left(D, Len(D) - 1)
        AllDays = D
    End Function

    ''' <summary>
    ''' Appends without checking for duplicates; the leading comma is dropped when the list was
    ''' empty, so "" plus 2 gives "2".
    ''' </summary>
    Public Shared Function AddDay(ByRef AllDays As String, ByVal Day As Integer)
        Dim D As String = AllDays & "," & Day
        If Left(D, 1) = "," Then D = Mid(D, 2)
        AllDays = D
    End Function

    ''' <summary>
    ''' Wrapping both sides in commas matches whole entries only, so 1 is not found inside "11".
    ''' </summary>
    Public Shared Function DayExists(ByVal AllDays As String, ByVal Day As Integer) As Boolean
        Dim Found As Boolean = False
        If InStr("," & AllDays & ",", "," & Day & ",") > 0 Then
            Found = True
        End If

        Return Found
    End Function

    Public Shared Function SwapDay(ByRef AllDays As String, ByVal Day As Integer)
        If DayExists(AllDays, Day) Then
            RemoveDay(AllDays, Day)
        Else
            AddDay(AllDays, Day)
        End If
    End Function

    ''' <summary>
    ''' When disabled, any pending launch is cancelled. Otherwise, each active slot from 0 to 8 adds
    ''' one date per listed weekday 0 to 6. The filled part of the array is sorted and the earliest
    ''' date is scheduled.
    ''' </summary>
    Public Shared Function SetNextRun()
        Dim dow As Integer
        Dim Schedules(70) As Date
        Dim Max As Integer = 0
        Dim idx As Integer

        If Settings.Enabled = False Then
            RunAppAt.RunAppCancel(PS_AppPath)
        Else
            For idx = 0 To 8
                If Schedule(idx).Active Then
                    Dim Days As String = "," & Schedule(idx).Days & ","
                    For dow = 0 To 6
                        If InStr(Days, "," & dow & ",") > 0 Then
                            ' The Action value is added as seconds, 0 for On and 1 for Off. This
                            ' makes the action part of the candidate time itself.
                            Schedules(Max) = DateAdd(DateInterval.Second, Schedule(idx).Action, GetNextTime(dow, Schedule(idx).Time))
                            Max += 1
                        End If
                    Next
                End If
            Next

            If Max > 0 Then
                ReDim Preserve Schedules(Max - 1)
                Array.Sort(Schedules)
            End If

            If Max > 0 Then
                RunAppAt.RunAppAtTime(PS_AppPath, Schedules(0).ToShortDateString & " " & Schedules(0).ToLongTimeString)
            Else
                RunAppAt.RunAppCancel(PS_AppPath)
            End If

            ' Stores the Second component of the earliest time, which carries the added Action
            ' value.
            Settings.NextAction = Schedules(0).Second
        End If
    End Function
    ''' <summary>
    ''' Checks each character against the range "0" to "9"; an empty string gives True.
    ''' </summary>
    Public Shared Function IsAllDigits(ByVal Str As String) As Boolean
        Dim idx As Integer
        IsAllDigits = True
        For idx = 1 To Len(Str)
            If Not ((AscW(Mid(Str, idx, 1)) >= AscW("0")) And (AscW(Mid(Str, idx, 1)) <= AscW("9"))) Then IsAllDigits = False
        Next
    End Function

    Public Shared Function LoadData()
        Dim sMsg As String
        Dim xElm As XmlElement
        Dim xDoc As New XmlDocument
        Dim X As Integer

        ' Any failure jumps to the handler, where sMsg names the step reached. Fields loaded
        ' before the failure keep their new values.
        On Error GoTo Error_Handler

        sMsg = "Loading User Data"
        xDoc.Load(AppPath & "\" & DataFileName)
        sMsg = "Get Settings Element"
        xElm = xDoc.DocumentElement.GetElementsByTagName("Settings").Item(0)

        sMsg = "Settings -> Enabled"
        Settings.Enabled = CType(xElm("Enabled").InnerText, Boolean)
        sMsg = "Settings -> SavePIN"
        Settings.SavePIN = CType(xElm("SavePIN").InnerText, Boolean)
        sMsg = "Settings -> SIMPIN"
        Settings.SIMPIN = Security.DeCrypt(xElm("SIMPIN").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
        ' A decrypted PIN that is not all digits is replaced by "0".
        If Not IsAllDigits(Settings.SIMPIN) Then Settings.SIMPIN = "0"
        sMsg = "Settings -> NextAction"
        Settings.NextAction = xElm("NextAction").InnerText

        For X = 0 To 8
            sMsg = "Schedule->Node"
            xElm = xDoc.DocumentElement.GetElementsByTagName("Schedule").Item(X)
            sMsg = "Schedule->SID"
            Schedule(X).ScheduleID = CType(xElm("ScheduleID").InnerText, Integer)
            sMsg = "Schedule->Action"
            Schedule(X).Action = CType(xElm("Action").InnerText, Action)
            sMsg = "Schedule->Enabled"
            Schedule(X).Active = CType(xElm("Enabled").InnerText, Boolean)
            sMsg = "Schedule->Days"
            Schedule(X).Days = xElm("Days").InnerText
            sMsg = "Schedule->Time"
            Schedule(X).Time = CType(xElm("Time").InnerText, DateTime)
        Next
        xDoc = Nothing
        GC.Collect()

        Exit Function

Error_Handler:
        MsgBox(sMsg & ":" & Err.Description, MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Critical, "Error Loading Data")

    End Function

    ''' <summary>
    ''' With SettingsOnly set, only the Settings element is rewritten. The nine Schedule elements
    ''' are left as they are in the file.
    ''' </summary>
    Public Shared Function SaveData(Optional ByVal SettingsOnly As Boolean = False)
        Dim X As Integer
        Dim xElm As XmlElement
        Dim xDoc As New XmlDocument
        xDoc.Load(AppPath & "\" & DataFileName)
        xElm = xDoc.DocumentElement.GetElementsByTagName("Settings").Item(0)

        xElm("Enabled").InnerText = Settings.Enabled
        xElm("SavePIN").InnerText = Settings.SavePIN
        xElm("SIMPIN").InnerText = Security.EnCrypt(Settings.SIMPIN, "ENCRYPTION_KEY_PLACEHOLDER")
        xElm("NextAction").InnerText = Settings.NextAction

        If Not SettingsOnly Then
            For X = 0 To 8
                xElm = xDoc.DocumentElement.GetElementsByTagName("Schedule").Item(X)
                xElm("ScheduleID").InnerText = Schedule(X).ScheduleID
                xElm("Action").InnerText = Schedule(X).Action
                xElm("Enabled").InnerText = Schedule(X).Active
                xElm("Days").InnerText = Schedule(X).Days
                xElm("Time").InnerText = Schedule(X).Time
            Next
        End If

        xDoc.Save(AppPath & "\" & DataFileName)
        xDoc = Nothing
        GC.Collect()
    End Function


End Class

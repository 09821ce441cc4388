''' <summary>
''' Schedules or cancels a timed launch of an application through the Windows CE call
''' CeRunAppAtTime. A Date is first converted to a SYSTEMTIME and passed by reference. Cancelling
''' passes a null pointer instead of a time, which is why two overloads exist.
''' </summary>
Public Class RunAppAt

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function CeRunAppAtTime(ByVal AppName As String, ByRef ExecTime As SYSTEMTIME) As Boolean

    End Function

    ''' <summary>
    ''' This overload exists so that IntPtr.Zero can be passed where the other overload would pass a
    ''' structure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function CeRunAppAtTime(ByVal AppName As String, ByVal ExecTime As IntPtr) As Boolean

    End Function

    ''' <summary>
    ''' Eight 16-bit fields, declared in the order the native call reads them.
    ''' </summary>
    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    ''' <summary>
    ''' wDayOfWeek and wMilliseconds are never set, so they stay 0.
    ''' </summary>
    Private Shared Function ToSystemTime(ByVal Time As Date) As SYSTEMTIME
        Dim MyTime As SYSTEMTIME

        With MyTime
            .wDay = Day(Time)
            .wHour = Hour(Time)
            .wMinute = Minute(Time)
            .wMonth = Month(Time)
            .wSecond = Second(Time)
            .wYear = Year(Time)
        End With

        Return MyTime
    End Function

    Public Shared Function RunAppAtTime(ByVal AppPath As String, ByVal Time As Date) As Boolean
        Return CeRunAppAtTime(AppPath, ToSystemTime(Time))
    End Function

    ''' <summary>
    ''' A null time clears any launch scheduled for AppPath.
    ''' </summary>
    Public Shared Function RunAppCancel(ByVal AppPath As String)
        Return CeRunAppAtTime(AppPath, IntPtr.Zero)
    End Function
End Class

' Wraps the Windows CE coredll GetSystemTime and SetSystemTime calls so a .NET Date can be read
' from or written to the device clock. Each direction copies fields one at a time between the Date
' and a SYSTEM_TIME structure whose eight Short fields mirror the native layout; the native calls
' work in UTC.
Imports System.Runtime.InteropServices

Public Class LocalDateTime
    Public Structure SYSTEM_TIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function SetSystemTime(ByRef st As SYSTEM_TIME) As Boolean
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Sub GetSystemTime(ByRef sysTime As SYSTEM_TIME)
    End Sub

    ''' <summary>
    ''' wDayOfWeek stays 0, and the Boolean result of SetSystemTime is not read.
    ''' </summary>
    Public Shared Sub SetDateTime(ByVal [date] As Date)
        Dim st As SYSTEM_TIME
        st = New SYSTEM_TIME()
        st.wYear = CShort([date].Year)
        st.wMonth = CShort([date].Month)
        st.wDay = CShort([date].Day)
        st.wHour = CShort([date].Hour)
        st.wMinute = CShort([date].Minute)
        st.wSecond = CShort([date].Second)
        st.wMilliseconds = CShort([date].Millisecond)
        SetSystemTime(st)
    End Sub

    Public Shared Function GetDateTime() As Date
        Dim st As SYSTEM_TIME
        st = New SYSTEM_TIME()
        GetSystemTime(st)
        ' The Short fields widen to Integer for the Date constructor; wDayOfWeek is not used.
        Return New Date(st.wYear, st.wMonth, st.wDay, st.wHour, st.wMinute, st.wSecond, st.wMilliseconds)
    End Function
End Class

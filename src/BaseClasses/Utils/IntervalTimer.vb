' Measures the time between a Start call and the next Stop call. It records both DateTime.Now and
' Environment.TickCount at each end. Start and Stop must alternate, or they throw, and GetTimeSpan
' and GetStopTime throw while the timer runs. Short intervals come from the tick counts and long
' ones from the wall-clock difference.
Namespace BaseClasses.Utils
Public Class IntervalTimer
    Private _IsRunning As Boolean = False
    Private _StartTime As DateTime
    Private _StopTime As DateTime
    Private _StartTickCount As Integer
    Private _StopTickCount As Integer

    Public Sub Start()
        Dim startTime As DateTime = DateTime.Now
        Dim startTickCount As Integer = Environment.TickCount

        If _IsRunning Then

            Throw New InvalidOperationException("The timer is already running.")

        End If

        _IsRunning = True
        _StartTime = startTime
        _StartTickCount = startTickCount
    End Sub

    Public Sub [Stop]()
        Dim stopTime As DateTime = DateTime.Now
        Dim stopTickCount As Integer = Environment.TickCount

        If Not _IsRunning Then

            Throw New InvalidOperationException("The timer is not running.")

        End If
        _IsRunning = False
        _StopTickCount = stopTickCount
        _StopTime = stopTime
    End Sub

    Public Function GetStartTime() As DateTime
        Return _StartTime
    End Function

    Public Function GetStopTime() As DateTime
        Return GetStartTime().Add(GetTimeSpan())
    End Function

    Public Function GetTimeSpan() As TimeSpan

        If _IsRunning Then
            Throw New InvalidOperationException("The timer is still running.")
        End If

        Dim ts As TimeSpan = _StopTime.Subtract(_StartTime)

        ' Below about 24.9 days of wall-clock time the millisecond tick counts are used; longer
        ' spans fall back to the DateTime difference.
        If (ts.TotalDays < 24.9) Then

            Dim timerDurationMilliseconds As Long

            If _StartTickCount <= _StopTickCount Then
                timerDurationMilliseconds = _StopTickCount - _StartTickCount
            Else
                ' TickCount wrapped past Int32.MaxValue to negative values, so 2^32 is added back:
                ' start 2147483000 and stop -2147483000 give 4294967296 - 2147483000 - 2147483000
                ' = 1296 ms.
                Dim intervalToZero As Int64 = CLng(UInt32.MaxValue) + 1L
                intervalToZero += _StopTickCount
                intervalToZero -= _StartTickCount
                timerDurationMilliseconds = intervalToZero
            End If

            ' TimeSpan ticks are 100 ns, so milliseconds are multiplied by 10000.
            Dim ms As New TimeSpan(timerDurationMilliseconds * 10000)

            Return ms

        Else
            Return ts
        End If

    End Function

End Class

End Namespace

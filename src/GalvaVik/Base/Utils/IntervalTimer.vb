Namespace GalvaVik.Base.Utils

	''' <summary>
	'''	Simple interval timer. 
	''' 
	''' Uses Environment.TickCount for more precision if the timespan is less than 24.9 days,
	''' otherwise the built-in DateTime properties. 
	''' Note that Environment.TickCount rolls over to negative every 24.9 days. 
	''' 
	''' </summary>
	Public Class IntervalTimer

		Public Sub New()
			_IsRunning = False
		End Sub

		Public Sub Start()
			' The clock is read before the state check, so the check is not counted in the
			' interval.
			Dim bt As DateTime = DateTime.Now
			Dim tc As Integer = Environment.TickCount

			If _IsRunning Then
				Throw New InvalidOperationException("The timer is already running.")
			End If

			_IsRunning = True
			_StartTime = bt
			_StartTickCount = tc
		End Sub

		Public Sub [Stop]()
			' Both clocks are read first, for the same reason as in Start.
			Dim ebt As DateTime = DateTime.Now
			Dim tc As Integer = Environment.TickCount

			If Not _IsRunning Then
				Throw New InvalidOperationException("The timer is not running.")
			End If

			_IsRunning = False
			_StopTickCount = tc
			_StopTime = ebt
		End Sub

		Public Function GetStartTime() As DateTime
			Return _StartTime
		End Function

		Public Function GetStopTime() As DateTime
			' Derived from start plus span, so it follows the tick-based span when that is used.
			Return GetStartTime().Add(GetTimeSpan())
		End Function

		Public Function GetTimeSpan() As TimeSpan
			If _IsRunning Then
				Throw New InvalidOperationException("The timer is still running.")
			End If

			Dim ts As TimeSpan = _StopTime.Subtract(_StartTime)

			' Spans under 24.9 days, about 2^31 ms, use TickCount for finer resolution. Longer
			' spans fall back to the DateTime difference.
			If ts.TotalDays < 24.9 Then
				Dim lms As Long

				If _StartTickCount <= _StopTickCount Then
					lms = _StopTickCount - _StartTickCount
				
				' TickCount wrapped to negative value	
				Else
					' Long avoids overflow here. Example: start 2147483000 and stop -2147483000
					' give 4294967296 - 2147483000 - 2147483000 = 1296 ms.
					lms = 4294967296L
					lms += _StopTickCount
					lms -= _StartTickCount
				End If

				' Milliseconds times 10000 gives TimeSpan ticks of 100 ns.
				Dim tspn As New TimeSpan(lms * 10000)
				Return tspn
			End If
			Return ts
		End Function

		Private _IsRunning As Boolean
		Private _StartTime, _StopTime As DateTime
		Private _StartTickCount, _StopTickCount As Integer

	End Class

End Namespace 'GalvaVik.Base.Utils

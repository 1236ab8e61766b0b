Imports System.Threading

Imports BlackLightning.PluginLib

Namespace BlackLightning
	''' <summary>Provides means for tracking current running time</summary>
	Friend Class Timekeeper
		Implements IDisposable
		''' <summary>
		''' This is Shared, so it is captured once per process and every instance reports the same
		''' overall start; _StartTime is per instance.
		''' </summary>
		Private Shared _OverallStartTime As Date = Date.Now
		Private _StartTime As Date = Date.Now
		Private _Timers As TelroVik.Collections.Generic.SortedList(Of Timer) = New TelroVik.Collections.Generic.SortedList(Of Timer)
		Private _UpdateThread As Thread
		Private _UpdateRunning As Boolean
		Private _TimerResolution As Integer

		''' <summary>Gets the date BL was started</summary>
		Public ReadOnly Property OverallStartTime() As Date
			Get
				Return _OverallStartTime
			End Get
		End Property

		''' <summary>Gets how long BL has been running</summary>
		Public ReadOnly Property OverallRunningTime() As TimeSpan
			Get
				Return Date.Now - _OverallStartTime
			End Get
		End Property

		''' <summary>Gets the number of ms since BL was started</summary>
		Public ReadOnly Property OverallTickCount() As Integer
			Get
				' The millisecond count is clamped before CInt so it cannot overflow; it stops
				' rising at Integer.MaxValue, roughly 24.8 days of uptime.
				Return CInt(Math.Min(OverallRunningTime.TotalMilliseconds, Integer.MaxValue))
			End Get
		End Property

		''' <summary>Initializes this instance to a 100ms timer resolution</summary>
		Public Sub New()
			Me.New(100)
		End Sub

		'''<summary>Initializes this instance to a timer resolution of the given duration</summary>
		'''<param name="TimerResolution">The resoultion (in ms) to which to process timers</param>
		Public Sub New(ByVal TimerResolution As Integer)
			' The update thread starts at once, so every instance must be disposed; the thread is
			' a foreground thread and keeps the process alive until Dispose.
			_TimerResolution = TimerResolution
			_UpdateRunning = True
			_UpdateThread = New Thread(AddressOf UpdateMain)
			_UpdateThread.Start()
		End Sub

		''' <summary>Shuts down processing of timers</summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			' The loop sees the cleared flag only between sleeps, so Join can wait for up to one
			' Update plus one TimerResolution.
			_UpdateRunning = False
			_UpdateThread.Join()
		End Sub


		''' <summary>Gets the date the this instance was started</summary>
		Public ReadOnly Property StartTime() As Date
			Get
				Return _StartTime
			End Get
		End Property

		''' <summary>Gets the how long this instance has been running</summary>
		Public ReadOnly Property RunningTime() As TimeSpan
			Get
				Return Date.Now - _StartTime
			End Get
		End Property

		''' <summary>Gets the number of ms since this instance was started</summary>
		Public ReadOnly Property TickCount() As Integer
			Get
				' This uses the same clamp as OverallTickCount, measured from this instance's
				' start.
				Return CInt(Math.Min(RunningTime.TotalMilliseconds, Integer.MaxValue))
			End Get
		End Property

		''' <summary>Gets a list of timers ordered by their next expiration; lock it while changing it</summary>
		Public ReadOnly Property Timers() As TelroVik.Collections.Generic.SortedList(Of Timer)
			Get
				Return _Timers
			End Get
		End Property

		Private Sub UpdateMain()
			While (_UpdateRunning)
				Update()
				Thread.Sleep(_TimerResolution)
			End While
		End Sub

		''' <summary>
		''' The list is ordered by next expiration. The head is taken, updated, and re-added if
		''' still alive, until the head did not fire or the list is empty. For example, with timers
		''' due 50 ms ago and 200 ms ahead, the first fires and is re-sorted, then the second fires
		''' zero times and the pass ends. The list is locked while it is read and changed, but not
		''' while a timer's owner runs, since the owner may wait on a thread that changes the list.
		''' </summary>
		Private Sub Update()
			Dim updateDone As Boolean = False
			While Not updateDone
				Dim [next] As Timer
				SyncLock _Timers
					If (_Timers.Count = 0) Then Return
					[next] = _Timers(0)
				End SyncLock

				Dim count As Integer = [next].Update()
				SyncLock _Timers
					' The head stays listed during Update, so a timer removed meanwhile is not
					' re-added. Re-adding it places it by its new expiration time; dead timers are
					' simply not re-added.
					If _Timers.Remove([next]) AndAlso [next].IsAlive Then _Timers.Add([next])
					' Because the list is sorted, a head that did not fire means no later timer is
					' due yet.
					If count = 0 Then updateDone = True

					If _Timers.Count = 0 Then updateDone = True
				End SyncLock
			End While
		End Sub
	End Class
End Namespace

Imports BlackLightning.PluginLib

Namespace BlackLightning
	''' <summary>Provides a way for custom timer implementations to be used in BL</summary>	
	Friend Class Timer
		Implements IComparable(Of Timer)

		''' <summary>Provides a way to match timers by their owner</summary>
		Public Class OwnerMatches
			''' <summary>
			''' Owners are matched by reference identity (Is), not by Equals.
			''' </summary>
			Private _Owner As IMessageHandler

			''' <summary>Creates a comparer instance for matching timers with the given owner</summary>
			''' <param name='Owner'>The owner to match</param>
			Public Sub New(ByVal Owner As IMessageHandler)
				_Owner = Owner
			End Sub


			''' <summary>Checks whether a single timer matches</summary>
			''' <param name='T'>The timer to check</param>
			''' <returns>Whether the timer matches</returns>
			Public Overridable Function Check(ByVal T As Timer) As Boolean
				' This is reference equality, so two distinct handler objects never match even if
				' they compare equal.
				Return _Owner Is T.Owner
			End Function
		End Class

		''' <summary>Provides a way to match timers by their owner and ID</summary>
		Public Class IDMatches
			Inherits OwnerMatches
			Private _ID As Integer

			''' <summary>Creates a comparer instance for matching timers with the given owner and ID</summary>
			''' <param name='Owner'>The owner to match</param>
			''' <param name='ID'>The timer ID to match</param>
			Public Sub New(ByVal Owner As IMessageHandler, ByVal ID As Integer)
				MyBase.New(Owner)
				_ID = ID
			End Sub


			''' <summary>Checks whether a single timer matches</summary>
			''' <param name='T'>The timer to check</param>
			''' <returns>Whether the timer matches</returns>
			Public Overrides Function Check(ByVal T As Timer) As Boolean
				' The ID and the owner must both match; the same ID registered by a different
				' owner is not matched.
				Return _ID = T.ID AndAlso MyBase.Check(T)
			End Function
		End Class

		Private _Owner As IMessageHandler
		Private _ID As Integer
		Private _Time As DateTime
		''' <summary>
		''' _Count is 0 for unlimited repeats, positive for the expirations left, and -1 once the
		''' timer is dead.
		''' </summary>
		Private _Count As Integer
		Private _Interval As Integer

		''' <summary>Initializes a non-repeating timer with a parameter to indicate the current time is past the given time</summary>
		''' <param name='Owner'>The Object responsible for creating, owning, and receiving notifications from this timer</param>
		''' <param name='ID'>A unique identifier of the timer</param>
		''' <param name='Time'>The initial expiration time</param>
		Public Sub New(ByVal Owner As IMessageHandler, ByVal ID As Integer, ByVal Time As DateTime)
			' A count of 1 with interval 0 gives one expiration at Time, after which the timer
			' dies.
			Me.New(Owner, ID, Time, 1, 0)
		End Sub

		''' <summary>Initializes a repeating, infinite timer with a parameter to indicate the current time is past the given interval</summary>
		''' <param name='Owner'>The Object responsible for creating, owning, and receiving notifications from this timer</param>
		''' <param name='ID'>A unique identifier of the timer</param>
		''' <param name='Interval'>The interval between expirations</param>
		Public Sub New(ByVal Owner As IMessageHandler, ByVal ID As Integer, ByVal Interval As Integer)
			' The first expiration is the construction instant, so the timer fires on the first
			' Update after it.
			Me.New(Owner, ID, DateTime.Now, 0, Interval)
		End Sub

		''' <summary>Initializes a repeating, finite timer with a parameter to indicate the current time is past the given interval</summary>
		''' <param name='Owner'>The Object responsible for creating, owning, and receiving notifications from this timer</param>
		''' <param name='ID'>A unique identifier of the timer</param>
		''' <param name='ExpireCount'>The number of times this timer will expire and send a message</param>
		''' <param name='Interval'>The interval between expirations</param>
		Public Sub New(ByVal Owner As IMessageHandler, ByVal ID As Integer, ByVal ExpireCount As Integer, ByVal Interval As Integer)
			Me.New(Owner, ID, DateTime.Now, ExpireCount, Interval)
		End Sub

		''' <summary>Initializes a repeating, infinite timer with a parameter to indicate the current time is past the given interval</summary>
		''' <param name='Owner'>The Object responsible for creating, owning, and receiving notifications from this timer</param>
		''' <param name='ID'>A unique identifier of the timer</param>
		''' <param name='Time'>The initial expiration time</param>
		''' <param name='Interval'>The interval between expirations</param>
		Public Sub New(ByVal Owner As IMessageHandler, ByVal ID As Integer, ByVal Time As DateTime, ByVal Interval As Integer)
			Me.New(Owner, ID, Time, 0, Interval)
		End Sub

		''' <summary>Initializes a repeating, finite timer with a parameter to indicate the current time is past the given interval</summary>
		''' <param name='Owner'>The Object responsible for creating, owning, and receiving notifications from this timer</param>
		''' <param name='ID'>A unique identifier of the timer</param>
		''' <param name='Time'>The initial expiration time</param>
		''' <param name='ExpireCount'>The number of times this timer will expire and send a message</param>
		''' <param name='Interval'>The interval between expirations</param>
		Public Sub New(ByVal Owner As IMessageHandler, ByVal ID As Integer, ByVal Time As DateTime, ByVal ExpireCount As Integer, ByVal Interval As Integer)
			_Owner = Owner
			_ID = ID
			_Time = Time
			_Interval = Interval
			_Count = ExpireCount
		End Sub


		''' <summary>Gets whether the timer is alive</summary>
		Public ReadOnly Property IsAlive() As Boolean
			Get
				' Zero counts as alive because 0 means unlimited; only -1 marks a dead timer.
				Return _Count >= 0
			End Get
		End Property

		''' <summary>Gets the entity responsible for creating this timer and receiving its notifications</summary>
		Public ReadOnly Property Owner() As IMessageHandler
			Get
				Return _Owner
			End Get
		End Property

		''' <summary>Gets the unique identifier of this timer</summary>
		Public ReadOnly Property ID() As Integer
			Get
				Return _ID
			End Get
		End Property

		''' <summary>Gets the next expiration of the timer</summary>
		Public ReadOnly Property NextExpiration() As Date
			Get
				Return _Time
			End Get
		End Property

		''' <summary>Gets the interval between expirations</summary>
		Public ReadOnly Property Interval() As Integer
			Get
				Return _Interval
			End Get
		End Property

		''' <summary>Gets number of times the callback will be invoked when the timer is expired</summary>
		Public ReadOnly Property ExpireCount() As Integer
			Get
				Return _Count
			End Get
		End Property

		''' <summary>Updates the timer, expiring it if necessary</summary>
		Public Function Update() As Integer
			' A dead timer sends nothing and reports zero expirations.
			If _Count < 0 Then Return 0
			Dim count As Integer = 0

			' This catches up on missed intervals with one message each. For example, with
			' interval 100 and _Time 250 ms in the past, it fires three times and leaves _Time 50
			' ms in the future.
			While Date.Now > _Time
				_Owner.HandleMessage(New TimerExpiredMessage(_ID))
				count += 1

				' The order matters: 1 becomes -1 before the decrement check, so the last
				' expiration kills the timer. For example, ExpireCount 3 goes 3→2→1→-1 across
				' three firings, while 0 is never changed.
				If _Count = 1 Then _Count = -1
				If (_Count > 0) Then _Count -= 1

				If Me.IsAlive Then
					_Time += TimeSpan.FromMilliseconds(_Interval)
				Else
					' A dead timer's _Time is not advanced past its last expiration.
					Exit While
				End If
			End While

			' Timekeeper treats a zero return as "nothing further is due" and stops its pass.
			Return count
		End Function

		Public Function CompareTo(ByVal Other As Timer) As Integer Implements IComparable(Of Timer).CompareTo
			' Only the expiration time is compared; timers due at the same instant compare equal
			' whatever their ID or owner.
			Return _Time.CompareTo(Other._Time)
		End Function
	End Class
End Namespace

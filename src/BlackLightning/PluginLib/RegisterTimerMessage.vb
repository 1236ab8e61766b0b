Namespace BlackLightning.PluginLib
	''' <summary>Informs BlackLightning to register a timer</summary>
	<Serializable()> _
	Public Class RegisterTimerMessage
		Inherits TimerMessage

		Private _Start As Date
		Private _Count As Integer
		Private _Interval As Integer

		''' <summary>Creates a non-repeating timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Start">The initial expiration time</param>
		Public Sub New(ByVal ID As Integer, ByVal Start As Date)
			' This is a one-shot: ExpireCount 1, interval 0.
			Me.New(ID, Start, 1, 0)
		End Sub

		''' <summary>Creates a repeating, infinite timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Interval">The interval between expirations</param>
		Public Sub New(ByVal ID As Integer, ByVal Interval As Integer)
			' Start is captured when the message is constructed, not when it is registered, so any
			' delay in delivery counts against the first expiration.
			Me.New(ID, Date.Now, 0, Interval)
		End Sub

		''' <summary>Creates a repeating, finite timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="ExpireCount">The number of times the timer will expire and send a message</param>
		''' <param name="Interval">The interval between expirations</param>
		Public Sub New(ByVal ID As Integer, ByVal ExpireCount As Integer, ByVal Interval As Integer)
			' Start is the construction instant, as above.
			Me.New(ID, Date.Now, ExpireCount, Interval)
		End Sub

		''' <summary>Creates a repeating, infinite timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Start">The initial expiration time</param>
		''' <param name="Interval">The interval between expirations</param>
		Public Sub New(ByVal ID As Integer, ByVal Start As Date, ByVal Interval As Integer)
			' ExpireCount 0 means unlimited repeats.
			Me.New(ID, Start, 0, Interval)
		End Sub

		''' <summary>Creates a repeating, finite timer</summary>
		''' <param name="ID">A unique identifier of the timer</param>
		''' <param name="Start">The initial expiration time</param>
		''' <param name="ExpireCount">The number of times the timer will expire and send a message</param>
		''' <param name="Interval">The interval between expirations</param>
		Public Sub New(ByVal ID As Integer, ByVal Start As Date, ByVal ExpireCount As Integer, ByVal Interval As Integer)
			' Nothing is validated; negative or zero counts and intervals pass through as given.
			MyBase.New(ID)
			_Start = Start
			_Count = ExpireCount
			_Interval = Interval
		End Sub


		''' <summary>Gets the start time of the timer</summary>
		Public ReadOnly Property Start() As Date
			Get
				Return _Start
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
	End Class
End Namespace

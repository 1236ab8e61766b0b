Imports System.Text.RegularExpressions

Namespace BlackLightning.PluginLib.Modules
	''' <summary>Defines the filters used to determine what BLPackets will be sent to a PacketHandler on the chain</summary>
	''' <remarks>No packet handler modification may depend upon the state of a packet that has outdated states, as these values may be different between BL's internal handlers and packet handlers</remarks>
	<Serializable()> _
	Public Class BLPacketFilter
		''' <summary>
		''' Every criterion that is Nothing is ignored, so a filter built with no arguments matches
		''' every packet.
		''' </summary>
		Private _RawInputString As String = Nothing
		Private _RawInputRegex As Regex = Nothing
		
		''' <summary>
		''' These are nullable so that Nothing, meaning any program, is distinct from every real
		''' Program value.
		''' </summary>
		Private _Source As Program? = Nothing
		Private _Destination As Program? = Nothing

		Private _StartTime As DateTime? = Nothing
		Private _EndTime As DateTime? = Nothing

		''' <summary>Gets or sets the string to match exactly against the raw input</summary>
		Public Property RawInputString() As String
			Get
				Return _RawInputString
			End Get
			Set(ByVal value As String)
				_RawInputString = value
			End Set
		End Property

		''' <summary>Gets or sets the regex to match against the raw input</summary>
		Public Property RawInputRegex() As Regex
			Get
				Return _RawInputRegex
			End Get
			Set(ByVal value As Regex)
				_RawInputRegex = value
			End Set
		End Property

		''' <summary>Gets or sets the source of the packet, or Nothing to ignore this field</summary>
		Public Property Source() As Program?
			Get
				Return _Source
			End Get
			Set(ByVal value As Program?)
				_Source = value
			End Set
		End Property
		''' <summary>Gets or sets the destination of the packet, or Nothing to ignore this field</summary>
		Public Property Destination() As Program?
			Get
				Return _Destination
			End Get
			Set(ByVal value As Program?)
				_Destination = value
			End Set
		End Property

		''' <summary>Gets or sets the start time of the packet, or Nothing to ignore this field</summary>
		Public Property StartTime() As DateTime?
			Get
				Return _StartTime
			End Get
			Set(ByVal value As DateTime?)
				_StartTime = value
			End Set
		End Property
		''' <summary>Gets or sets the end time of the packet, or Nothing to ignore this field</summary>
		Public Property EndTime() As DateTime?
			Get
				Return _EndTime
			End Get
			Set(ByVal value As DateTime?)
				_EndTime = value
			End Set
		End Property

		''' <summary>Creates a new packet filter</summary>
		Public Sub New()

		End Sub

		''' <summary>Creates a new packet filter with the given input match filter</summary>
		''' <param name='Input'>The string to match exactly against the input</param>
		Public Sub New(ByVal Input As String)
			' Only the exact-string criterion is set; all others stay Nothing.
			_RawInputString = Input
		End Sub

		''' <summary>Creates a new packet filter with the given input match filter</summary>
		''' <param name='Input'>The regex to match exactly against the input</param>
		Public Sub New(ByVal Input As Regex)
			_RawInputRegex = Input
		End Sub

		''' <summary>Creates a new packet filter with the given source and destination filters</summary>
		''' <param name='Source'>The source program to match exactly against the packet</param>
		''' <param name='Destination'>The destination program to match exactly against the packet</param>
		Public Sub New(ByVal Source As Program, ByVal Destination As Program)
			' The Program constructors always set both source and destination; SetPrograms accepts
			' Nothing to leave one side open.
			_Source = Source
			_Destination = Destination
		End Sub

		''' <summary>Creates a new packet filter with the given source and destination filters</summary>
		''' <param name='Source'>The source program to match exactly against the packet</param>
		''' <param name='Destination'>The destination program to match exactly against the packet</param>
		''' <param name='Input'>The string to match exactly against the input</param>
		Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Input As String)
			_RawInputString = Input
			_Source = Source
			_Destination = Destination
		End Sub

		''' <summary>Creates a new packet filter with the given source and destination filters</summary>
		''' <param name='Source'>The source program to match exactly against the packet</param>
		''' <param name='Destination'>The destination program to match exactly against the packet</param>
		''' <param name='Input'>The regex to match exactly against the input</param>
		Public Sub New(ByVal Source As Program, ByVal Destination As Program, ByVal Input As Regex)
			_RawInputRegex = Input
			_Source = Source
			_Destination = Destination
		End Sub


		''' <summary>Specifies the source and destination filters</summary>
		''' <param name="Source">The source program to match exactly against the packet, or nothing to ignore this field</param>
		''' <param name="Destination">The destination program to match exactly against the packet, or nothing to ignore this field</param>
		Public Sub SetPrograms(ByVal Source As Program?, ByVal Destination As Program?)
			_Source = Source
			_Destination = Destination
		End Sub

		''' <summary>Specifies the start and end time filters</summary>
		''' <param name="StartTime">The start time to match exactly against the packet, or nothing to ignore this field</param>
		''' <param name="EndTime">The end time to match exactly against the packet, or nothing to ignore this field</param>
		Public Sub SetCreationTime(ByVal StartTime As DateTime?, ByVal EndTime As DateTime?)
			' Either bound may be Nothing to leave that side of the range open.
			_StartTime = StartTime
			_EndTime = EndTime
		End Sub


		''' <summary>Determines whether the given packet matches every non-null filter criteria, other than the raw input, for this filter</summary>
		''' <param name='Packet'>The packet that should be checked for matches against a filter and sent to a PacketHandler</param>
		Public Overridable Function StaticMatch(ByVal Packet As BLPacket) As Boolean
			' Only criteria that do not depend on the raw input are checked here; input matching
			' is in DynamicMatch.
			If (Source IsNot Nothing AndAlso Packet.Source <> Source) Then Return False
			If (Destination IsNot Nothing AndAlso Packet.Destination <> Destination) Then Return False
			' Both time bounds are inclusive, so a packet created exactly at StartTime or at
			' EndTime passes.
			If (_StartTime IsNot Nothing AndAlso Packet.CreationTime < _StartTime) Then Return False
			If (_EndTime IsNot Nothing AndAlso Packet.CreationTime > _EndTime) Then Return False

			Return True
		End Function

		''' <summary>Determines whether the given packet matches the raw input filter for this filter</summary>
		''' <param name='Packet'>The packet that should be checked for matches against a filter and sent to a PacketHandler</param>
		Public Overridable Function DynamicMatch(ByVal Packet As BLPacket) As Boolean
			' The exact-string check compares the raw input unchanged, including its line endings.
			If (_RawInputString IsNot Nothing AndAlso Packet.RawInput <> _RawInputString) Then Return False
			' The regex sees the input with Environment.NewLine replaced by LF, so patterns should
			' match \n; on Windows "GOOD" followed by CRLF is tested as "GOOD\n". When both string
			' and regex are set, both must match.
			If (_RawInputRegex IsNot Nothing AndAlso Not _RawInputRegex.IsMatch(Packet.RawInput.Replace(Environment.NewLine, vbLf))) Then Return False

			Return True
		End Function
	End Class
End Namespace

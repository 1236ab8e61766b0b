' Holds a character list exactly as handed to the constructor: two slot counts, the Unknown1 and
' Unknown2 flags and a string-to-string dictionary. Each value is exposed through a read-only
' property, with no validation or copying.
Namespace BlackLightning.PluginLib.LoginClients
    Public Class CharacterList
        Private _SlotsUsed As Integer
        Private _SlotsTotal As Integer
        Private _Unknown1 As Boolean
        Private _Unknown2 As Boolean
        ''' <summary>
        ''' The constructor stores the dictionary reference as given. The Characters property
        ''' therefore returns the caller's own instance, and a change made through it by either side
        ''' is seen by both.
        ''' </summary>
        Private _Characters As Dictionary(Of String, String)
        Public Sub New(ByVal SlotsUsed As Integer, ByVal SlotsTotal As Integer, ByVal Unknown1 As Boolean, ByVal Unknown2 As Boolean, ByVal Characters As Dictionary(Of String, String))
            _SlotsUsed = SlotsUsed
            _SlotsTotal = SlotsTotal
            _Unknown1 = Unknown1
            _Unknown2 = Unknown2
            _Characters = Characters
        End Sub
        Public ReadOnly Property SlotsUsed() As Integer
            Get
                Return _SlotsUsed
            End Get
        End Property
        Public ReadOnly Property SlotsTotal() As Integer
            Get
                Return _SlotsTotal
            End Get
        End Property
        Public ReadOnly Property Unknown1() As Boolean
            Get
                Return _Unknown1
            End Get
        End Property
        Public ReadOnly Property Unknown2() As Boolean
            Get
                Return _Unknown2
            End Get
        End Property
        Public ReadOnly Property Characters() As Dictionary(Of String, String)
            Get
                Return _Characters
            End Get
        End Property
    End Class
End Namespace

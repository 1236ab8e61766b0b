Imports System.Net.Sockets

Namespace TelroVik.Net
    ''' <summary>
    ''' Represents a chunk of data be shared over a network.
    ''' </summary>
    ''' <remarks>This library provides a basic raw packet
    ''' and expects that other code will implement a richer
    ''' packet protocol.</remarks>
    <Serializable()> _
    Public MustInherit Class Packet

        ' _Data : String
        ' Holds the base string data.
        Private _Data As String

        ' _CreationTime : DateTime
        ' Holds the time the packet was created.
        Private _CreationTime As DateTime

        ''' <summary>
        ''' Instantiates a new Packet.
        ''' </summary>
        ''' <param name="Data">The data to wrap.</param>
        Public Sub New(ByVal Data As String)
            ' Stamped with the local clock when the packet is created.
            Me._Data = Data
            Me._CreationTime = DateTime.Now
        End Sub

        ''' <summary>
        ''' Instantiates a new Packet by copying the contents
        ''' of the given Packet.
        ''' </summary>
        ''' <param name="P">The packet to copy.</param>
        ''' <remarks>This constructor exists for the benefit of
        ''' derived class constructors.</remarks>
        Public Sub New(ByVal P As Packet)
            ' The copy keeps the source's creation time rather than taking the current time.
            Me._Data = P._Data
            Me._CreationTime = P._CreationTime
        End Sub

        ''' <summary>
        ''' Gets the data underlying the packet.
        ''' </summary>
        Public ReadOnly Property RawInput() As String
            Get
                ' Always the data given at construction; setting RawPacket.Data does not change
                ' it.
                Return Me._Data
            End Get
        End Property

        ''' <summary>
        ''' Gets the time at which the packet was created.
        ''' </summary>
        Public ReadOnly Property CreationTime() As Date
            Get
                ' Local time, as taken by DateTime.Now.
                Return Me._CreationTime
            End Get
        End Property

        ''' <summary>
        ''' Outputs the data in the packet.
        ''' </summary>
        ''' <returns>The packet's output string.</returns>
        Public MustOverride Function CreateOutput() As String

    End Class

    ''' <summary>
    ''' Represents a simple packet that consists of a data
    ''' string.
    ''' </summary>
    ''' <remarks>This class provides a simple data string
    ''' packet that most likely provides an inadequate
    ''' packet format for most deployed networked applications.
    ''' See Packet for more information.</remarks>
    <Serializable()> _
    Public Class RawPacket
        Inherits Packet

        ' _Data : String
        ' Holds the data held in the packet.
        Private _Data As String

        ''' <summary>
        ''' Instantiates a new RawPacket with the given data.
        ''' </summary>
        ''' <param name="Data">The data to hold in the packet.</param>
        ''' <remarks>Holds raw data in a String format.</remarks>
        Public Sub New(ByVal Data As String)
            ' Call base constructor.
            MyBase.New(Data)

            ' Take our data.
            Me._Data = Me.RawInput

        End Sub

        ''' <summary>
        ''' Instantiates a new RawPacket by copying the data
        ''' from another packet.
        ''' </summary>
        ''' <param name="P">The packet to copy data from.</param>
        ''' <remarks>Used by classes that derive from RawPacket
        ''' to construct members of their type.</remarks>
        Public Sub New(ByVal P As RawPacket)
            ' Copy the parent's contents.
            MyBase.New(P)

            ' Copy our contents.
            Me._Data = P._Data

        End Sub

        ''' <summary>
        ''' Gets or sets the packet's data.
        ''' </summary>
        Public Property Data() As String
            Get
                ' RawPacket keeps its own _Data, separate from the base's private field, and
                ' CreateOutput returns this copy.
                Return Me._Data
            End Get
            Set(ByVal Value As String)
                ' Changes CreateOutput but not RawInput, which keeps the constructor value.
                Me._Data = Value
            End Set
        End Property

        ''' <summary>
        ''' Outputs the data in the RawPacket.
        ''' </summary>
        ''' <returns>The data passed into the RawPacket constructor.</returns>
        Public Overrides Function CreateOutput() As String
            ' Just return the data.
            Return Me._Data

        End Function

    End Class
End Namespace

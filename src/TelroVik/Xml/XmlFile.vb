' Reads an XML file into a tree of XmlTag objects and writes such a tree back out. XmlFile holds
' only the root. Each XmlTag keeps its name, attributes, text and children. Parsing recurses
' through the reader-based constructor, and saving recurses through Save, both sharing one reader
' or writer. Only elements, attributes, text and CDATA are kept; comments and other node kinds are
' dropped.
Imports System.Xml

Namespace TelroVik.Xml

Public Class XmlFile
#Region " Constructors "
    Public Sub New(RootTag As XmlTag)
        _RootTag = RootTag
    End Sub
    Public Sub New(Filename As String)
        ' The reader, and the file with it, is closed even when parsing throws.
        Using xml As New XmlTextReader(New System.IO.StreamReader(Filename))
            ' With no resolver, external resources named in the document, such as DTDs, are not
            ' fetched.
            xml.XmlResolver = Nothing
            ' The first element's XmlTag consumes its whole subtree, so this loop meets only
            ' elements outside it. For a single-root document, RootTag ends up holding that root.
            While xml.Read
                If xml.NodeType <> XmlNodeType.Element Then Continue While
                _RootTag = New XmlTag(xml)
            End While
        End Using
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property RootTag As XmlTag
        Get
            Return _RootTag
        End Get
    End Property
#End Region

#Region " Methods "
    Public Sub Save(Filename As String)
        Using xml As New XmlTextWriter(New System.IO.StreamWriter(Filename))
            xml.Formatting = System.Xml.Formatting.Indented
            xml.IndentChar = ControlChars.Tab
            ' Output is indented one tab per nesting level. WriteStartDocument writes the XML
            ' declaration first, and disposing the writer closes the file.
            xml.Indentation = 1
            xml.WriteStartDocument()
            _RootTag.Save(xml)
        End Using
    End Sub
#End Region

#Region " Private Fields "
    Private _RootTag As XmlTag = Nothing
#End Region
End Class

Public Class XmlTag
#Region " Constructors "
    Public Sub New(Name As String)
        MyClass.New(Name, String.Empty)
    End Sub
    Public Sub New(Name As String, Text As String)
        MyClass.New(Name, New Dictionary(Of String, String), Text)
    End Sub
    Public Sub New(Name As String, Attributes As Dictionary(Of String, String))
        MyClass.New(Name, Attributes, String.Empty)
    End Sub
    Public Sub New(Name As String, Children As List(Of XmlTag))
        MyClass.New(Name, New Dictionary(Of String, String), Children)
    End Sub
    Public Sub New(Name As String, Attributes As Dictionary(Of String, String), Text As String)
        _Name = Name
        _Attributes = Attributes
        _Text = Text
        _Children = New List(Of XmlTag)
    End Sub
    Public Sub New(Name As String, Attributes As Dictionary(Of String, String), Children As List(Of XmlTag))
        _Name = Name
        _Attributes = Attributes
        _Text = String.Empty
        _Children = Children
    End Sub
    Friend Sub New(XmlStream As XmlReader)
        ' Reading attributes moves the reader off the element. MoveToElement is therefore called
        ' again before IsEmptyElement, which answers only on the element node.
        XmlStream.MoveToElement()
        _Name = XmlStream.Name
        _Attributes = ParseAttributes(XmlStream)
        _Children = New List(Of XmlTag)
        XmlStream.MoveToElement()
        ' A self-closing tag has no end element to wait for, so the loop is skipped.
        Dim EmptyTag As Boolean = XmlStream.IsEmptyElement
        While Not EmptyTag
            XmlStream.Read()
            Select Case XmlStream.NodeType
                ' When several text nodes fall between children, only the last one is kept.
                Case XmlNodeType.Text, XmlNodeType.CDATA : _Text = XmlStream.Value
                Case XmlNodeType.Element : _Children.Add(New XmlTag(XmlStream))
                ' End tags of nested elements are consumed by the child constructors. The first
                ' end tag that reaches this loop is therefore this element's own.
                Case XmlNodeType.EndElement : If XmlStream.Name = _Name Then EmptyTag = True
            End Select
        End While
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public ReadOnly Property Attributes As Dictionary(Of String, String)
        Get
            Return _Attributes
        End Get
    End Property
    Public ReadOnly Property Text As String
        Get
            Return _Text
        End Get
    End Property
    Public ReadOnly Property Children As List(Of XmlTag)
        Get
            Return _Children
        End Get
    End Property
#End Region

#Region " Methods "
    Friend Sub Save(XmlStream As XmlWriter)
        XmlStream.WriteStartElement(Name)
        For Each kvp As KeyValuePair(Of String, String) In Attributes
            XmlStream.WriteAttributeString(kvp.Key, kvp.Value)
        Next
        ' Text is written before any children, so mixed content where text followed a child comes
        ' back in a different order.
        If _Text IsNot Nothing Then XmlStream.WriteString(Text)
        For Each child As XmlTag In Children
            child.Save(XmlStream)
        Next
        XmlStream.WriteEndElement()
    End Sub
#End Region

#Region " Private Methods "
    Private Shared Function ParseAttributes(XmlStream As XmlReader) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        ' With no attributes the reader stays on the element. Continue Do jumps to the loop
        ' condition, where MoveToNextAttribute returns False, so an empty dictionary comes back.
        XmlStream.MoveToFirstAttribute()
        Do
            If XmlStream.NodeType <> XmlNodeType.Attribute Then Continue Do
            result.Add(XmlStream.Name, XmlStream.Value)
        Loop While XmlStream.MoveToNextAttribute()
        Return result
    End Function
#End Region

#Region " Private Fields "
    Private _Name As String = Nothing
    Private _Attributes As Dictionary(Of String, String) = Nothing
    Private _Text As String = String.Empty
    Private _Children As List(Of XmlTag) = Nothing
#End Region
End Class
End Namespace

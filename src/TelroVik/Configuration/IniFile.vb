' Turns INI-style text into a dictionary of sections, each holding name-to-value strings, and
' writes that structure back out in the same shape. The shared Parse does the reading for the
' constructor, which loads the whole file at once. The indexers read and update the in-memory map,
' returning Nothing for absent entries. Save writes whatever ToString produces, so a saved file
' can be read back with Parse.
Imports System.IO
Imports System.Text
Namespace TelroVik.Configuration
Public Class IniFile
    Private _Sections As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Splits on Environment.NewLine only, and trims each line. A line starting with "[" opens a
    ''' section. Any other line is split at its first "=", so values may contain "=". Spaces around
    ''' "=" are kept: "a = b" gives key "a " and value " b". Lines without "=" and pairs before the
    ''' first header are dropped. A repeated section or a repeated key within one section makes
    ''' Dictionary.Add throw.
    ''' </summary>
    Public Shared Function Parse(ByVal Contents As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim ret As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        Dim section As String = Nothing
        Dim sd As Dictionary(Of String, String) = Nothing
        For Each line As String In Contents.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Dim ln As String = line.Trim()
            If ln = String.Empty Then Continue For
            If ln.StartsWith("[") Then
                ' Sections are stored only when the next header arrives; the final one is stored
                ' after the loop.
                If sd IsNot Nothing Then ret.Add(section, sd)
                sd = New Dictionary(Of String, String)
                ' Trim strips every leading and trailing bracket, so "[[a]]" becomes "a".
                section = ln.Trim("["c, "]"c)
            Else
                Dim sp() As String = ln.Split(New Char() {"="c}, 2)
                If sp.Length < 2 Then Continue For
                If sd IsNot Nothing Then sd.Add(sp(0), sp(1))
            End If
        Next line

        If sd IsNot Nothing Then ret.Add(section, sd)
        Return ret
    End Function
    Public Sub New(ByVal Filename As String)
        Dim sr As StreamReader = New StreamReader(Filename)
        Dim contents As String = sr.ReadToEnd()
        sr.Close()
        _Sections = Parse(contents)
    End Sub
    Public ReadOnly Property Sections() As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Return _Sections
        End Get
    End Property
    ''' <summary>
    ''' The getter gives Nothing for an unknown section instead of throwing. The setter adds the
    ''' section or replaces its whole dictionary.
    ''' </summary>
    Default Public Property Item(ByVal Section As String) As Dictionary(Of String, String)
        Get
            If _Sections.ContainsKey(Section) Then Return _Sections(Section)
            Return Nothing
        End Get
        Set(ByVal Value As Dictionary(Of String, String))
            If Not _Sections.ContainsKey(Section) Then _Sections.Add(Section, Value) Else _Sections(Section) = Value
        End Set
    End Property
    Default Public Property Item(ByVal Section As String, ByVal Name As String) As String
        Get
            If Not _Sections.ContainsKey(Section) Then Return Nothing
            If Not _Sections(Section).ContainsKey(Name) Then Return Nothing
            Return _Sections(Section)(Name)
        End Get
        Set(ByVal Value As String)
            ' Setting a value in an absent section creates that section first.
            If Not _Sections.ContainsKey(Section) Then _Sections.Add(Section, New Dictionary(Of String, String))
            If Not _Sections(Section).ContainsKey(Name) Then _Sections(Section).Add(Name, Value) Else _Sections(Section)(Name) = Value
        End Set
    End Property
    Public Sub Save(ByVal Filename As String)
        Dim sw As StreamWriter = New StreamWriter(Filename)
        sw.Write(ToString())
        sw.Close()
    End Sub
    ''' <summary>
    ''' Emits each section header followed by its pairs, in dictionary enumeration order, ending
    ''' every line with Environment.NewLine to match what Parse splits on.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As StringBuilder = New StringBuilder()
        For Each kvp As KeyValuePair(Of String, Dictionary(Of String, String)) In _Sections
            sb.Append("[")
            sb.Append(kvp.Key)
            sb.Append("]")
            sb.Append(Environment.NewLine)
            For Each kvp2 As KeyValuePair(Of String, String) In kvp.Value
                sb.Append(kvp2.Key)
                sb.Append("=")
                sb.Append(kvp2.Value)
                sb.Append(Environment.NewLine)
            Next kvp2
        Next kvp
        Return sb.ToString()
    End Function
End Class
End Namespace

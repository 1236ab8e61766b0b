' Keeps its elements in ascending order by each element's CompareTo, placing each added value by a
' front-to-back scan and hiding the inherited members that would put elements out of order.
' Reverse hands back a reversed copy, so the list itself stays sorted, and the parameterless Sort
' does nothing because the order already holds.
Namespace TelroVik.Collections.Generic
Public Class SortedList(Of T As IComparable(Of T))
    Inherits List(Of T)
    ''' <summary>
    ''' Stops at the first element that compares greater than or equal to Value and inserts there,
    ''' so a new value goes ahead of existing equal ones; adding 3 to [1,3,5] stops at index 1 and
    ''' gives [1,3,3,5]. Each insert costs a linear scan.
    ''' </summary>
    Public Overloads Sub Add(ByVal Value As T)
        Dim loc As Integer = 0
        While loc < Me.Count
            If Me(loc).CompareTo(Value) >= 0 Then
                Exit While
            End If
            loc += 1
        End While
        ' MyBase is required here because this class's own Insert overload throws.
        MyBase.Insert(loc, Value)
    End Sub
    Public Overloads Sub AddRange(ByVal Collection As IEnumerable(Of T))
        For Each Item As T In Collection
            Add(Item)
        Next
    End Sub
    Public Overloads Sub Insert(ByVal Index As Integer, ByVal Value As T)
        Throw New InvalidOperationException("Cannot insert values arbitrarily into a sorted list.")
    End Sub
    Public Overloads Sub InsertRange(ByVal Index As Integer, ByVal Collection As IEnumerable(Of T))
        Throw New InvalidOperationException("Cannot insert values arbitrarily into a sorted list.")
    End Sub
    Public Overloads Function Reverse() As List(Of T)
        ' Reverses a copy so the stored order is never disturbed.
        Dim ret As New List(Of T)(Me)
        ret.Reverse()
        Return ret
    End Function
    Public Overloads Function Reverse(ByVal Index As Integer, ByVal Count As Integer) As List(Of T)
        Dim ret As New List(Of T)(Me)
        ret.Reverse(Index, Count)
        Return ret
    End Function
    Public Overloads Sub Sort()
    End Sub
    Public Overloads Sub Sort(ByVal Comparison As Comparison(Of T))
        Throw New InvalidOperationException("Cannot sort a sorted list in any other than default order.")
    End Sub
    Public Overloads Sub Sort(ByVal Comparison As IComparer(Of T))
        Throw New InvalidOperationException("Cannot sort a sorted list in any other than default order.")
    End Sub
    Public Overloads Sub Sort(ByVal Index As Integer, ByVal Count As Integer, ByVal Comparison As IComparer(Of T))
        Throw New InvalidOperationException("Cannot sort a sorted list in any other than default order.")
    End Sub
End Class
End Namespace

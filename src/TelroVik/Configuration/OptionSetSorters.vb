' Two comparers order OptionSets, such as the children that GetSortedChildren returns: one by
' OrderIndex, one by Name.
Imports System.Collections.Generic

Namespace TelroVik.Configuration
    Public Class OptionSetIndexSorter
        Implements IComparer(Of OptionSet)

        Public Function Compare(ByVal x As OptionSet, ByVal y As OptionSet) As Integer Implements System.Collections.Generic.IComparer(Of OptionSet).Compare
            ' Ascending order, so OrderIndex 2 sorts before 5; equal indexes compare as 0, and
            ' List.Sort may leave them in any order.
            Return x.OrderIndex.CompareTo(y.OrderIndex)
        End Function

    End Class

    Public Class OptionSetNameSorter
        Implements IComparer(Of OptionSet)

        Public Function Compare(ByVal x As OptionSet, ByVal y As OptionSet) As Integer Implements System.Collections.Generic.IComparer(Of OptionSet).Compare
            ' String.CompareTo compares using the current culture.
            Return x.Name.CompareTo(y.Name)
        End Function

    End Class
End Namespace

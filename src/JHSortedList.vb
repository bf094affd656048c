''' <summary>
''' A list kept in sort order: each Add inserts the item at its sorted place.
''' </summary>
Friend Class JHSortedList(Of T As IComparable(Of T))
    Implements IEnumerable(Of T)

    Private ReadOnly _List As New List(Of T)

    Public Sub New()
    End Sub

    Public Sub New(col As IEnumerable(Of T))
        For Each itm In col
            Add(itm)
        Next
    End Sub

    ''' <summary>
    ''' Equal items keep the order in which they were added.
    ''' </summary>
    Public Sub Add(item As T)
        Dim idx = _List.Count
        While idx > 0 AndAlso _List(idx - 1).CompareTo(item) > 0
            idx -= 1
        End While
        _List.Insert(idx, item)
    End Sub

    Public Sub Clear()
        _List.Clear()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return _List.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

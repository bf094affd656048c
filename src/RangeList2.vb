''' <summary>
''' Maps values to luggage through closed ranges [First, Last]. Add rejects a range whose First
''' exceeds Last. SortAndSeal orders the ranges by First, then Last, and may run only once. Contains
''' throws until the list is sealed, returns False on an empty list, and hands back the luggage of
''' the first containing range it meets while scanning down from its search point. Example: with
''' [1,10], [5,6], [8,9] and the value 7, the search stops at [5,6], which misses. The scan then
''' reaches [1,10], which holds 7, so that range's luggage is returned.
''' </summary>
Class RangeList2(Of TValue As IComparable(Of TValue), TLuggage)
    Private Structure Range
        Implements IComparable(Of Range)
        Friend First As TValue
        Friend Last As TValue
        Friend Luggage As TLuggage
        Public Function CompareTo(other As Range) As Integer Implements IComparable(Of Range).CompareTo
            Dim x = First.CompareTo(other.First)
            If x <> 0 Then Return x
            Return Last.CompareTo(other.Last)
        End Function
        Public Function CompareToValue(value As TValue) As Integer
            If Last.CompareTo(value) < 0 Then Return -1
            If First.CompareTo(value) > 0 Then Return 1
            Return 0
        End Function
    End Structure
    Private _List As New List(Of Range)
    Private [Sealed] As Boolean = False
    Friend Sub Add(first As TValue, last As TValue, luggage As TLuggage)
        If first.CompareTo(last) > 0 Then Throw New Exception("First cannot be greater than last")
        Dim rng As Range
        rng.First = first
        rng.Last = last
        rng.Luggage = luggage
        _List.Add(rng)
    End Sub
    Friend Sub SortAndSeal()
        If [Sealed] Then Throw New Exception("List already sealed")
        _List.Sort()
        [Sealed] = True
    End Sub
    Friend Function Contains(value As TValue, ByRef luggage As TLuggage) As Boolean
        If Not [Sealed] Then Throw New Exception("List is not sealed")
        If _List.Count = 0 Then Return False
        Dim left = 0, right = _List.Count - 1, mid As Integer
        ' Narrows to the rightmost range whose First is not above value. Ranges may overlap, so
        ' that range and the ones before it are tested for containing value.
        While left < right
            mid = left + (right - left + 1) \ 2
            If _List(mid).CompareToValue(value) > 0 Then
                right = mid - 1
            Else
                left = mid
            End If
        End While
        For i = left To 0 Step -1
            If _List(i).CompareToValue(value) = 0 Then
                luggage = _List(i).Luggage
                Return True
            End If
        Next
        Return False
    End Function
End Class

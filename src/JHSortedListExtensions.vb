#Region "JHSortedList revised 2018-08-08"
''' <summary>
''' Extension methods for conversion to a <see cref="JHSortedList(Of T)"/>.
''' </summary>
Friend Module JHSortedListExtensions
    ''' <summary>
    ''' Converts an <see cref="IEnumerable(Of T)"/> to a <see cref="JHSortedList(Of T)"/>
    ''' by means of the <see cref="JHSortedList(Of T).New"/> constructor.
    ''' </summary>
    ''' <typeparam name="T">The type of object in the list. Objects to be sorted must implement <see cref="IComparable(Of T)"/>.</typeparam>
    ''' <param name="col">The object to be converted.</param>
    ''' <returns>The generated and populated sorted list.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function ToJHSortedList(Of T As IComparable(Of T))(col As IEnumerable(Of T)) As JHSortedList(Of T)
        ' Sorting depends on T comparing against its own type, which the generic constraint checks
        ' at compile time.
        Return New JHSortedList(Of T)(col)
    End Function
End Module
#End Region

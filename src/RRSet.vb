''' <summary>
''' Identifies and builds the record set of one name and type. DNSRRSetID keys a set by name, type
''' and covered type, ordering by type, then covered type, then name, and it compares and hashes
''' over those same three fields. DNSRRSet is seeded by its first record, which fixes its ID and
''' TTL. AddRecord then appends records, refusing extra ones for CNAME, SOA, DNAME and NSEC sets,
''' and it clones records so that every non-RRSIG member shares one TTL. GetRecList can hand the
''' records out rotated one position further on each call.
''' </summary>
Friend Structure DNSRRSetID
    Implements IComparable(Of DNSRRSetID)
    Implements IEquatable(Of DNSRRSetID)

    Friend Type As DNSUtil.DNSRecType
    Friend Name As DomName
    Friend Covers As DNSUtil.DNSRecType

    Public Shared Function Create(ByVal recName As DomName, ByVal recType As DNSUtil.DNSRecType, ByVal covers As DNSUtil.DNSRecType) As DNSRRSetID
        Dim ret As DNSRRSetID
        ret.Name = recName
        ret.Type = recType
        ret.Covers = covers
        Return ret
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Combines exactly the fields that Equals compares, so equal IDs hash alike.
        Return Name.GetHashCode Xor (CInt(Type) << 6) Xor (CInt(Covers) << 15)
    End Function

    Public Function CompareTo(ByVal other As DNSRRSetID) As Integer Implements IComparable(Of DNSRRSetID).CompareTo
        Dim cmp As Integer
        cmp = Type.CompareTo(other.Type)
        If cmp <> 0 Then Return cmp
        cmp = Covers.CompareTo(other.Covers)
        If cmp <> 0 Then Return cmp
        Return Name.CompareTo(other.Name)
    End Function

    Public Overloads Function Equals(ByVal other As DNSRRSetID) As Boolean Implements IEquatable(Of DNSRRSetID).Equals
        If Type <> other.Type Then Return False
        If Covers <> other.Covers Then Return False
        Return Name = other.Name
    End Function

    Public Shared Operator =(ByVal a As DNSRRSetID, ByVal b As DNSRRSetID) As Boolean
        If a.Type <> b.Type Then Return False
        If a.Covers <> b.Covers Then Return False
        Return a.Name = b.Name
    End Operator

    Public Shared Operator <>(ByVal a As DNSRRSetID, ByVal b As DNSRRSetID) As Boolean
        Return Not (a = b)
    End Operator
End Structure

''' <remarks>DNSRRSet is not threadsafe. Once created it should not be modified.</remarks>
Friend Class DNSRRSet
    Implements System.Collections.Generic.IEnumerable(Of DNSRecord)

    Friend ReadOnly ID As DNSRRSetID
    Private _TTL As Integer
    Private _Recs As New List(Of DNSRecord) 'Order in the list determines order in rr set presentation.

    Public Sub New(firstRec As DNSRecord)
        ' firstRec's own RRSetID fixes the set's identity, and its TTL becomes the set TTL that
        ' AddRecord reconciles later records against.
        ID = firstRec.RRSetID
        _TTL = firstRec.TTL
        _Recs.Add(firstRec)
    End Sub

    Default Public ReadOnly Property Item(ByVal idx As Integer) As DNSRecord
        Get
            Return _Recs(idx)
        End Get
    End Property

    Friend Sub RemoveAt(idx As Integer)
        _Recs.RemoveAt(idx)
    End Sub

    Friend Function TTL() As Integer
        Return _TTL
    End Function

    Public Function Count() As Integer
        Return _Recs.Count
    End Function

    Public Function FirstRecord() As DNSRecord
        ' Throws if RemoveAt or RemoveFirstRecord has emptied the set.
        Return _Recs(0)
    End Function

    Public Sub RemoveFirstRecord()
        _Recs.RemoveAt(0)
    End Sub

    Public Function Clone(newName As DomName) As DNSRRSet
        Dim ret As DNSRRSet = Nothing
        ' Each record is cloned under newName and rebuilt through AddRecord; an emptied set yields
        ' Nothing.
        For Each rec In _Recs
            Dim newRec = rec.Clone(newName)
            If ret Is Nothing Then
                ret = New DNSRRSet(newRec)
            Else
                ret.AddRecord(newRec)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Add rec to the RRSet unless the RRSet type allows only a single record.
    ''' </summary>
    ''' <param name="rec">rec or the records already present are cloned if the TTL does not match the RRSet.</param>
    ''' <returns>True, if rec was added.</returns>
    Public Function AddRecord(ByVal rec As DNSRecord) As Boolean
        ' These types allow one record per set, so the set keeps only its first record and the
        ' caller gets False.
        If ID.Type = DNSUtil.DNSRecType.CNAME OrElse ID.Type = DNSUtil.DNSRecType.SOA _
                OrElse ID.Type = DNSUtil.DNSRecType.DNAME OrElse ID.Type = DNSUtil.DNSRecType.NSEC Then
            Return False
        End If
        Debug.Assert(rec.Name.CompareTo(ID.Name) = 0)
        Debug.Assert(ID.Type = rec.Type OrElse rec.Type = DNSUtil.DNSRecType.RRSIG)
        ' RRSIG records keep their own TTL. With a set TTL of 300, a record at 600 is cloned down
        ' to 300, while a record at 60 lowers the set TTL to 60 and every existing record is
        ' cloned at 60. When the set TTL is negative the test flips: at -5, a record at -10 is
        ' cloned to -5, and a record at 30 makes 30 the set TTL.
        If rec.TTL <> _TTL AndAlso rec.Type <> DNSUtil.DNSRecType.RRSIG Then
            If ((_TTL >= 0) And (rec.TTL > _TTL)) Or ((_TTL < 0) And (rec.TTL < _TTL)) Then
                rec = rec.Clone(rec.Name, _TTL)
            Else
                _TTL = rec.TTL
                Dim newList = New List(Of DNSRecord)
                For Each existing In _Recs
                    newList.Add(existing.Clone(existing.Name, _TTL))
                Next
                _Recs = newList
            End If
        End If
        _Recs.Add(rec)
        Return True
    End Function

    Public Function RecordsMatch(ByVal other As DNSRRSet) As Boolean
        ' The comparison ignores order. Each record here claims a distinct unused partner in other
        ' with equal type and data, so duplicates must match in number.
        If _Recs.Count <> other._Recs.Count Then Return False
        Dim Used(_Recs.Count - 1) As Boolean
        For lpA = 0 To _Recs.Count - 1
            Dim matchFound As Boolean = False
            For lpB = 0 To _Recs.Count - 1
                If Used(lpB) Then Continue For
                If _Recs(lpA).TypeAndDataEquals(other._Recs(lpB)) Then
                    matchFound = True
                    Used(lpB) = True
                    Exit For
                End If
            Next
            If matchFound = False Then Return False
        Next

        Return True
    End Function

    Friend Function GetRecList(roundRobin As Boolean) As IEnumerable(Of DNSRecord)
        If Not roundRobin Then
            ' Without rotation, or with fewer than two records, the set itself is returned;
            ' otherwise a new array is returned.
            Return Me
        Else
            Dim recCount = _Recs.Count
            If recCount < 2 Then
                Return Me
            Else
                Dim firstElem As Boolean = True
                Dim roRo As Byte
                Dim idx As Integer
                Dim ret(recCount - 1) As DNSRecord
                For Each rec In _Recs
                    If firstElem Then
                        ' The offset is read from the first record's RoRo and written back to
                        ' every record, so each call shifts the order by one. With three records
                        ' and RoRo 0, they land at indexes 1, 2 and 0 and RoRo becomes 1, so the
                        ' next call starts at 2.
                        idx = (rec.RoRo + 1) Mod recCount
                        roRo = CByte(idx And &HFF)
                        firstElem = False
                    End If
                    rec.RoRo = roRo
                    ret(idx) = rec
                    idx = (idx + 1) Mod _Recs.Count
                Next
                Return ret
            End If
        End If
    End Function

#Region " IEnumerable "
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DNSRecord) Implements System.Collections.Generic.IEnumerable(Of DNSRecord).GetEnumerator
        Return _Recs.GetEnumerator()
    End Function

    Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _Recs.GetEnumerator()
    End Function
#End Region

End Class

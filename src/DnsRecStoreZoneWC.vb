''' <summary>
''' Holds the records of one zone grouped by owner name: a Dictionary maps each name to a Node,
''' which is a singly linked list kept sorted by record type so that each type's records sit
''' together. Add files a record under its name and can optionally refuse CNAME clashes, a second
''' SOA, an SOA away from the apex and duplicate type-and-data records. The removal methods drop a
''' name's Node once it is empty, so IsEmpty means there are no records at all. Each add or removal
''' that changes something sets Updated. Readers either walk the records or get RRSets, which are
''' rebuilt from the Node lists on each call rather than stored.
''' </summary>
Friend Class DnsRecStoreZoneWC
    Implements IEnumerable(Of DNSRecord)

    ''' <summary>
    ''' Keyed by owner name. Every Node reached through it holds at least one record, because Add
    ''' always inserts after GetOrCreateNode and each removal path in this class deletes a Node that
    ''' has become empty.
    ''' </summary>
    Private Nodes As New Dictionary(Of DomName, Node)

    Public ReadOnly Property Updated As Boolean
        Get
            ' Every assignment to _Updated in this class sets it to True, so once any record is
            ' added or removed the flag stays raised.
            Return _Updated
        End Get
    End Property

    Public ReadOnly ZoneName As DomName
    Private _Updated As Boolean = False

    Public Sub New(zoneName As DomName)
        Me.ZoneName = zoneName
    End Sub

    Public Sub New(zoneName As DomName, recs As IEnumerable(Of DNSRecord))
        Me.ZoneName = zoneName
        ' Records go through Add without conflict checks, so duplicates and clashing types in recs
        ' are all kept.
        For Each rec In recs
            Add(rec)
        Next
    End Sub

    Public Function IsEmpty() As Boolean
        Return Nodes.Count = 0
    End Function

    ''' <summary>
    ''' Only Add calls this; every other lookup uses TryGetValue, so reading a name never creates an
    ''' empty Node.
    ''' </summary>
    Private Function GetOrCreateNode(nodeName As DomName) As Node
        Dim node As Node
        If Nodes.TryGetValue(nodeName, node) Then
            Return node
        Else
            node = New Node()
            Nodes.Add(nodeName, node)
            Return node
        End If
    End Function

    ''' <returns>True, if rec was added.</returns>
    Public Function Add(rec As DNSRecord, Optional CheckConflicts As Boolean = False) As Boolean
        Dim curNode As Node
        ' An SOA is accepted only at the zone apex. It is refused before its name gets a node.
        If CheckConflicts AndAlso rec.Type = DNSUtil.DNSRecType.SOA AndAlso rec.Name <> ZoneName Then Return False
        ' The conflict checks below run only when the Node already held records. A freshly created
        ' Node has Count 0, so its first record is always accepted and a refusal never leaves an
        ' empty Node behind.
        curNode = GetOrCreateNode(rec.Name)
        If CheckConflicts Then
            If curNode.Count > 0 Then
                ' A CNAME may only join a name whose records are all RRSIG or NSEC; the first
                ' record of any other type refuses it.
                If rec.Type = DNSUtil.DNSRecType.CNAME Then
                    For Each cmpRec In curNode
                        Select Case cmpRec.Type
                            Case DNSUtil.DNSRecType.RRSIG, DNSUtil.DNSRecType.NSEC
                            Case Else
                                Return False
                        End Select
                    Next
                Else
                    ' Conversely, RRSIG and NSEC may sit beside a CNAME, while any other type is
                    ' refused when the name already holds one.
                    Select Case rec.Type
                        Case DNSUtil.DNSRecType.RRSIG, DNSUtil.DNSRecType.NSEC
                        Case Else
                            If curNode.HasType(DNSUtil.DNSRecType.CNAME) Then Return False
                    End Select
                End If

                ' Final pass: an SOA is refused if the name already has any SOA, whatever its
                ' data. Any other record is refused only when a record with equal type and data is
                ' present, so two records of one type with different data both stay.
                For Each cmpRec In curNode
                    If rec.Type = DNSUtil.DNSRecType.SOA Then
                        If cmpRec.Type <> DNSUtil.DNSRecType.SOA Then Continue For
                        Return False
                    End If
                    If cmpRec.TypeAndDataEquals(rec) Then Return False
                Next cmpRec
            End If
        End If
        ' Node.Add places rec after the existing records of its own type, which keeps the RRSets
        ' grouping intact.
        curNode.Add(rec)
        _Updated = True
        Return True
    End Function

    ''' <summary>
    ''' Returns the Node itself rather than a copy, so the sequence is read lazily from the live
    ''' list when it is enumerated.
    ''' </summary>
    Public Function WithName(recName As DomName) As IEnumerable(Of DNSRecord)
        Dim ret As Node
        If Nodes.TryGetValue(recName, ret) = False Then
            Return Enumerable.Empty(Of DNSRecord)
        Else
            Return ret
        End If
    End Function

    Public Function TryGetRRSet(ByVal recName As DomName, ByVal recType As DNSUtil.DNSRecType, ByRef value As DNSRRSet) As Boolean
        Dim ret As Node
        ' An unknown name returns False and leaves value untouched. A known name with no record of
        ' recType sets value to Nothing inside Node.TryGetRRSet.
        If Nodes.TryGetValue(recName, ret) = False Then
            Return False
        Else
            Return ret.TryGetRRSet(recType, value)
        End If
    End Function

    Public Function GetSOAorNull() As DNSRec_SOA
        Dim ret As Node
        Dim rec As DNSRecord = Nothing
        ' Only the apex name is searched, and only the first SOA in its Node is returned.
        If Nodes.TryGetValue(ZoneName, ret) = False Then
            Return Nothing
        Else
            If ret.TryGetFirstRec(DNSUtil.DNSRecType.SOA, rec) = False Then
                Return Nothing
            Else
                Return CType(rec, DNSRec_SOA)
            End If
        End If
    End Function

    Public Sub Clear()
        If Nodes.Count > 0 Then
            Nodes.Clear()
            _Updated = True
        End If
    End Sub

#Region "Details"
    Public Function HasOneOrMoreRecordsNamed(recName As DomName) As Boolean
        Dim node As Node
        If Nodes.TryGetValue(recName, node) = False Then
            Return False
        Else
            Return Not node.HasNoRecords
        End If
    End Function

    Public Function ContainsRRSet(recName As DomName, recType As DNSUtil.DNSRecType) As Boolean
        Dim node As Node
        If Nodes.TryGetValue(recName, node) = False Then
            Return False
        Else
            Return node.HasType(recType)
        End If
    End Function

    Public Function ContainsNameData(rec As DNSRecord) As Boolean
        Dim node As Node
        If Nodes.TryGetValue(rec.Name, node) = False Then
            Return False
        Else
            For Each arec In WithName(rec.Name)
                ' This is the same type-and-data test that Add uses to refuse duplicates under
                ' CheckConflicts.
                If arec.TypeAndDataEquals(rec) Then Return True
            Next
            Return False
        End If
    End Function

    Friend Function RemoveRRSet(recName As DomName, recType As DNSUtil.DNSRecType) As Integer
        Dim removed As Integer
        Dim node As Node
        If Nodes.TryGetValue(recName, node) = False Then
            Return 0
        Else
            ' Matches on Type alone, so RRSIG records at this name survive unless recType is RRSIG
            ' itself.
            removed = node.RemoveAll(Function(rec) rec.Type = recType)
            If removed > 0 Then _Updated = True
            ' Drops the Node once it is emptied, so that HasOneOrMoreRecordsNamed, IsEmpty and
            ' enumeration never see a bare name.
            If node.HasNoRecords Then Nodes.Remove(recName)
            Return removed
        End If
    End Function

    Friend Function RemoveAll(recName As DomName) As Integer
        Dim node As Node
        If Nodes.TryGetValue(recName, node) = False Then
            Return 0
        Else
            ' The Node is detached but its list is left intact, so Count below still reports how
            ' many records went with it.
            Nodes.Remove(recName)
            If node.Count > 0 Then _Updated = True
            Return node.Count
        End If
    End Function

    Friend Function RemoveAll(recName As DomName, p As Predicate(Of DNSRecord)) As Integer
        Dim removed As Integer
        Dim node As Node
        If Nodes.TryGetValue(recName, node) = False Then
            Return 0
        Else
            removed = node.RemoveAll(p)
            If removed > 0 Then _Updated = True
            If node.HasNoRecords Then Nodes.Remove(recName)
            Return removed
        End If
    End Function

    Public Function Remove(item As DNSRecord) As Boolean
        Dim node As Node
        If Nodes.TryGetValue(item.Name, node) = False Then Return False
        Dim removed As Integer
        ' Compares by identity, so only this exact object is removed; an instance with equal type
        ' and data stays. RemoveNameTypeData is the value-based variant.
        removed = node.RemoveAll(Function(rec) rec Is item)
        If removed > 0 Then _Updated = True
        If node.HasNoRecords Then Nodes.Remove(item.Name)
        Return removed > 0
    End Function

    ''' <returns>True, if one or more items were removed.</returns>
    Public Function RemoveNameTypeData(item As DNSRecord) As Boolean
        Dim node As Node
        If Nodes.TryGetValue(item.Name, node) = False Then Return False
        Dim removed As Integer
        ' Removes every record at the name with equal type and data, so duplicates that were added
        ' without CheckConflicts all go.
        removed = node.RemoveAll(Function(rec) rec.TypeAndDataEquals(item))
        If removed > 0 Then _Updated = True
        If node.HasNoRecords Then Nodes.Remove(item.Name)
        Return removed > 0
    End Function
#End Region 'Details

#Region "IEnumerable(Of DNSRecord) Support"
    ''' <summary>
    ''' A singly linked list of one name's records, sorted by ascending Type. Within one type,
    ''' records keep their insertion order.
    ''' </summary>
    Private Class Node
        Implements IEnumerable(Of DNSRecord)

        Private Class RecNode
            Public Value As DNSRecord
            Public [Next] As RecNode
        End Class

        Private First As RecNode

        ''' <summary>
        ''' Walks the whole list on each call; HasNoRecords is the constant-time test for emptiness.
        ''' </summary>
        Public Function Count() As Integer
            Dim ret As Integer
            Dim p = First
            Do While p IsNot Nothing
                ret += 1
                p = p.Next
            Loop
            Return ret
        End Function

        Public Function HasNoRecords() As Boolean
            Return First Is Nothing
        End Function

        Public Function HasType(ByVal recType As DNSUtil.DNSRecType) As Boolean
            Dim current = First
            Do While current IsNot Nothing
                If current.Value.Type = recType Then Return True
                current = current.Next
            Loop
            Return False
        End Function

        Public Function TryGetRRSet(ByVal recType As DNSUtil.DNSRecType, ByRef value As DNSRRSet) As Boolean
            ' value is reset first, so a False result always leaves Nothing. Later records of
            ' recType go through AddRecord, which refuses extra records for single-record types
            ' such as CNAME, so such a set keeps only the first one.
            value = Nothing
            Dim current = First
            Do While current IsNot Nothing
                If current.Value.Type = recType Then
                    If value Is Nothing Then
                        value = New DNSRRSet(current.Value)
                    Else
                        value.AddRecord(current.Value)
                    End If
                End If
                current = current.Next
            Loop
            Return value IsNot Nothing
        End Function

        Public Function TryGetFirstRec(ByVal recType As DNSUtil.DNSRecType, ByRef value As DNSRecord) As Boolean
            ' Unlike TryGetRRSet, this leaves value unchanged on False, which is why GetSOAorNull
            ' presets rec to Nothing.
            Dim current = First
            Do While current IsNot Nothing
                If current.Value.Type = recType Then
                    value = current.Value
                    Return True
                End If
                current = current.Next
            Loop
            Return False
        End Function

        Public Function RemoveAll(pred As Predicate(Of DNSRecord)) As Integer
            Dim removed As Integer = 0
            ' Matching records are stripped from the head first, because the head has no
            ' predecessor to relink. The method returns early if the list becomes empty.
            Do
                If First Is Nothing Then Return removed
                If pred(First.Value) Then
                    removed += 1
                    First = First.Next
                Else
                    Exit Do
                End If
            Loop

            ' lp is now a kept record. It advances only when its successor is kept, so a run of
            ' consecutive matches is unlinked one after another without skipping any.
            Dim lp = First
            Do
                If lp.Next Is Nothing Then Return removed
                If pred(lp.Next.Value) Then
                    removed += 1
                    lp.Next = lp.Next.Next
                Else
                    lp = lp.Next
                End If
            Loop
        End Function

        Public Sub Add(rec As DNSRecord)
            If First Is Nothing Then
                First = New RecNode() With {.Value = rec}
            ElseIf rec.Type < First.Value.Type Then
                First = New RecNode() With {.Value = rec, .Next = First}
            Else
                ' Walks past every record of equal or lower type, so the new record lands after
                ' the last record of its own type. With types T1 < T2 and the list [T1a, T2a],
                ' adding T1b gives [T1a, T1b, T2a].
                Dim lp = First
                Do While lp.Next IsNot Nothing AndAlso lp.Next.Value.Type <= rec.Type
                    lp = lp.Next
                Loop
                lp.Next = New RecNode() With {.Value = rec, .Next = lp.Next}
            End If
        End Sub

        Public Sub Clear()
            First = Nothing
        End Sub

#Region "IEnumerable"
        ''' <remarks>Add keeps the records of a type together, so each type gives one set.</remarks>
        Public Iterator Function RRSets() As IEnumerable(Of DNSRRSet)
            ' A set is yielded when the type changes, and the last set is yielded after the loop.
            ' Records that AddRecord refuses, such as a second CNAME, are left out of their set.
            Dim res As DNSRRSet = Nothing
            Dim current = First
            Do While current IsNot Nothing
                If res Is Nothing Then
                    res = New DNSRRSet(current.Value)
                ElseIf current.Value.Type = res.ID.Type Then
                    res.AddRecord(current.Value)
                Else
                    Yield res
                    res = New DNSRRSet(current.Value)
                End If
                current = current.Next
            Loop
            If res IsNot Nothing Then Yield res
        End Function

        Public Iterator Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DNSRecord) Implements IEnumerable(Of DNSRecord).GetEnumerator
            Dim lp = First
            Do
                If lp Is Nothing Then Exit Do
                Yield lp.Value
                lp = lp.Next
            Loop
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
#Disable Warning BC42016 ' Conversion from 'System.Collections.Generic.IEnumerator(Of DNSRecord)' to 'IEnumerator' is implicit.
            Return GetEnumerator()
#Enable Warning BC42016 ' Conversion from 'System.Collections.Generic.IEnumerator(Of DNSRecord)' to 'IEnumerator' is implicit.
        End Function
#End Region
    End Class

    Public Iterator Function RRSets() As IEnumerable(Of DNSRRSet)
        ' Node order follows the Dictionary's enumeration order, not name order, while sets within
        ' a Node come in ascending type. Adding a new name while this runs makes the Dictionary
        ' enumerator throw on the next MoveNext.
        Dim NodeEnumerator = Nodes.Values.GetEnumerator()
        Dim nodeLp As Node
        Do While NodeEnumerator.MoveNext
            nodeLp = NodeEnumerator.Current
            Dim rrSetEnumerator = nodeLp.RRSets().GetEnumerator()
            Do While rrSetEnumerator.MoveNext
                Yield rrSetEnumerator.Current
            Loop
        Loop
    End Function

    Public Iterator Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DNSRecord) Implements IEnumerable(Of DNSRecord).GetEnumerator
        Dim NodeEnumerator = Nodes.Values.GetEnumerator()
        Dim nodeLp As Node
        Do While NodeEnumerator.MoveNext
            nodeLp = NodeEnumerator.Current
            Dim recEnumerator = nodeLp.GetEnumerator()
            Do While recEnumerator.MoveNext
                Yield recEnumerator.Current
            Loop
        Loop
    End Function

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
#Disable Warning BC42016 ' Conversion from 'System.Collections.Generic.IEnumerator(Of DNSRecord)' to 'IEnumerator' is implicit.
        Return GetEnumerator()
#Enable Warning BC42016 ' Conversion from 'System.Collections.Generic.IEnumerator(Of DNSRecord)' to 'IEnumerator' is implicit.
    End Function
#End Region 'IEnumerable(Of DNSRecord) Support

End Class

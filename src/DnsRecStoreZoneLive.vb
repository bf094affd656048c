''' <summary>
''' Encodes and decodes the DNSSEC type bitmap carried in NSEC-style records, and holds a zone's
''' records in memory, grouped by owner name. The bitmap type keeps the wire bytes as its only
''' state. FromTypeList and both TryParse functions build it, and GetRRTypes decodes it again on
''' every enumeration or text output. The zone store maps each name to a Node holding a singly
''' linked list of records kept ordered by record type. Lookups for names, RRsets and RRSIG sets all
''' go through that dictionary and then scan one node's list.
''' </summary>
Friend Class NSECTypeBitMaps
    Implements IEnumerable(Of DNSUtil.DNSRecType)

    Friend ReadOnly Data As ByteString
    Private Sub New()
    End Sub
    Friend Sub New(data As ByteString)
        Me.Data = data
    End Sub
    ''' <summary>
    ''' Decodes the bytes into record types in ascending order. It relies on Data being well formed,
    ''' as produced by FromTypeList or checked by TryParseMsgData, because block lengths are read
    ''' without bounds checks. Bit 0 is the most significant bit of each byte, so a byte 0x40 in
    ''' window 0, byte 0 yields type 1.
    ''' </summary>
    Private Function GetRRTypes() As List(Of DNSUtil.DNSRecType)
        ' NSEC 5155 4.3.1 NSEC RR wire-format rule:
        '  The bit map is partitioned into "window blocks". Each block is
        '  encoded in the RDATA as an 8-bit window number, followed by an 8-bit
        '  bitmap length (N) and the N-octet bitmap itself.  Window blocks are
        '  present in the NSEC RDATA in increasing numerical order.  Empty
        '  bitmaps are not allowed.
        Dim result As New List(Of DNSUtil.DNSRecType)
        Dim pos As Integer = 0
        Dim high As Integer
        Dim bmLen As Integer
        Dim b As Integer
        While pos < Data.Length
            high = Data(pos)
            bmLen = Data(pos + 1)
            pos += 2
            For byteInBM As Integer = 0 To bmLen - 1
                b = Data(pos)
                For bit As Integer = 0 To 7
                    If (b And (1 << (7 - bit))) > 0 Then
                        result.Add(CType(high * 256 + byteInBM * 8 + bit, DNSUtil.DNSRecType))
                    End If
                Next
                pos += 1
            Next
        End While
        Return result
    End Function

    ''' <summary>
    ''' Each argument may be a single record type or any enumerable of them, and Nothing arguments
    ''' are skipped. Anything else throws ArgumentException. An empty input gives an empty byte
    ''' string.
    ''' </summary>
    Friend Shared Function FromTypeList(ParamArray recTypes() As Object) As NSECTypeBitMaps
        Dim rrtList As New List(Of DNSUtil.DNSRecType)
        For Each o In recTypes
            If o Is Nothing Then Continue For
            If TypeOf o Is DNSUtil.DNSRecType Then
                rrtList.Add(CType(o, DNSUtil.DNSRecType))
            ElseIf TypeOf o Is IEnumerable(Of DNSUtil.DNSRecType) Then
                rrtList.AddRange(CType(o, IEnumerable(Of DNSUtil.DNSRecType)))
            Else
                Throw New ArgumentException
            End If
        Next
        ' Sorting makes types of the same window adjacent, so each window is written once and in
        ' increasing order, and bits are filled in a single forward pass.
        rrtList.Sort()
        Dim b As New BABuilder
        Dim thisPos As Integer = 0
        While thisPos < rrtList.Count
            Dim posFirstRecType As Integer = thisPos
            ' The window number is the type divided by 256, so types 1 and 15 both fall in window
            ' 0.
            Dim high As Integer = CType(rrtList(posFirstRecType), Integer) \ 256
            b.Append(CType(high, Byte))
            While thisPos < rrtList.Count _
                  AndAlso CType(rrtList(thisPos), Integer) \ 256 = high
                thisPos += 1
            End While
            Dim posLastRecType As Integer = thisPos - 1
            ' The bitmap length is sized by the highest type in the window, so trailing zero bytes
            ' are never written. For types 1 and 15 the last type gives 15 \ 8 + 1 = 2 bytes, with
            ' type 1 setting 0x40 in byte 0 and type 15 setting 0x01 in byte 1.
            Dim bmLen As Integer = (CType(rrtList(posLastRecType), Integer) Mod 256) \ 8 + 1
            b.Append(CType(bmLen, Byte))
            For byteInBM = 0 To bmLen - 1
                Dim bm As Integer = 0
                For bit = 0 To 7
                    Dim represented As DNSUtil.DNSRecType = _
                        CType(high * 256 + byteInBM * 8 + bit, DNSUtil.DNSRecType)
                    ' A type listed twice is stepped over as often as it stands in the list.
                    While posFirstRecType <= posLastRecType AndAlso _
                       represented = rrtList(posFirstRecType)
                        bm = bm Or (1 << (7 - bit))
                        posFirstRecType += 1
                    End While
                Next
                b.Append(CType(bm, Byte))
            Next
        End While

        Return New NSECTypeBitMaps(b.ToByteString)
    End Function

    ''' <summary>
    ''' Reads every remaining part of the line. Parts that do not parse as a record type are dropped
    ''' silently, and the function always returns True.
    ''' </summary>
    Friend Shared Function TryParseMFData(ByVal MFL As MasterFile.Line, _
                                          ByRef tbm As NSECTypeBitMaps) As Boolean
        Dim rrtList As New List(Of DNSUtil.DNSRecType)
        Dim part As String = Nothing
        Dim rrt As DNSUtil.DNSRecType = Nothing
        While MFL.TryGetPart(part)
            If DNSUtil.TryParseRecType(part, rrt) Then
                rrtList.Add(rrt)
            End If
        End While
        ' The List is passed as one argument and is taken by the IEnumerable branch of
        ' FromTypeList.
        tbm = FromTypeList(rrtList)

        Return True
    End Function

    ''' <summary>
    ''' Produces record type names separated by single spaces, in ascending type order. If the
    ''' bitmap holds no types, the result is the empty string.
    ''' </summary>
    Friend Function ToMFData() As String
        Dim s As String = ""
        For Each rt In GetRRTypes()
            If s.Length > 0 Then
                s += " " + DNSUtil.RecTypeName(rt)
            Else
                s = DNSUtil.RecTypeName(rt)
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Consumes every remaining byte of the reader as the bitmap. When nothing remains, it succeeds
    ''' with an empty bitmap instead of failing.
    ''' </summary>
    Friend Shared Function TryParseMsgData(ByVal rdr As DNSPacketReader, _
                                           ByRef tbm As NSECTypeBitMaps) As Boolean
        Dim remain As Integer = rdr.Remaining
        If remain <= 0 Then
            tbm = New NSECTypeBitMaps(ByteString.Empty)
            Return True
        End If

        ' NSEC 5155 4.3.1 NSEC RR wire-format rule:
        '  The bit map is partitioned into "window blocks". Each block is
        '  encoded in the RDATA as an 8-bit window number, followed by an 8-bit
        '  bitmap length (N) and the N-octet bitmap itself.  Window blocks are
        '  present in the NSEC RDATA in increasing numerical order.  Empty
        '  bitmaps are not allowed.
        Dim tbmData As ByteString = rdr.ReadByteString(remain)
        Dim pos As Integer = 0
        ' Walks the blocks using only each length byte, and checks that every two-byte header and
        ' its bitmap end within the data. For example, the bytes 00 02 40 claim two bitmap bytes
        ' but have one, so pos becomes 4, which is more than 3, and the parse fails.
        While pos < tbmData.Length
            If pos + 1 >= tbmData.Length Then Return False
            Dim nextLen As Integer = tbmData(pos + 1)
            pos += 2 + nextLen
            If pos > tbmData.Length Then Return False 'bad data!
        End While
        tbm = New NSECTypeBitMaps(tbmData)
        Return True
    End Function

    ''' <summary>
    ''' Each enumeration decodes the bytes again into a new list.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of DNSUtil.DNSRecType) Implements IEnumerable(Of DNSUtil.DNSRecType).GetEnumerator
        Return GetRRTypes().GetEnumerator
    End Function
    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetRRTypes().GetEnumerator
    End Function

End Class

Friend Class DnsRecStoreZoneLive
    ' Zone for live zone implementation. All records in memory.
    Implements IEnumerable(Of DNSRecord)


    ''' <summary>
    ''' The zone apex node is registered under zoneName before any record is added, so apex records
    ''' land in RootNode. Count is the number of records passed in, duplicates included.
    ''' </summary>
    Public Sub New(ByVal zoneName As DomName, ByVal recs As IEnumerable(Of DNSRecord))
        ZoneNameSegCt = zoneName.SegmentCount
        RootNode = New Node
        Nodes.Add(zoneName, RootNode)
        If Not recs Is Nothing Then
            For Each rec In recs
                GetOrCreateNode(rec.Name).Add(rec)
                Count += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creating a missing name also creates its missing ancestors, stopping one label below the
    ''' apex. Names between the apex and a record therefore exist as empty nodes. For a 2-label
    ''' zone, adding a 4-label name also creates its 3-label parent, and the recursion stops there
    ''' because 3 is not more than 2 + 1.
    ''' </summary>
    Private Function GetOrCreateNode(ByVal nodeName As DomName) As Node
        Dim ret As Node = Nothing
        If Not Nodes.TryGetValue(nodeName, ret) Then
            If nodeName.SegmentCount > ZoneNameSegCt + 1 Then
                GetOrCreateNode(nodeName.Parent)
            End If
            ret = New Node
            Nodes.Add(nodeName, ret)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the node itself, so later additions to that node show up in the enumeration.
    ''' </summary>
    Public Function WithName(ByVal recName As DomName) As IEnumerable(Of DNSRecord)
        Dim n As Node = Nothing
        If Not Nodes.TryGetValue(recName, n) Then
            Return Enumerable.Empty(Of DNSRecord)()
        End If
        Return n
    End Function

    ''' <summary>
    ''' Only the apex node is searched. If the apex holds several SOA records, the first one in list
    ''' order is returned.
    ''' </summary>
    Public Function GetSOAorNull() As DNSRec_SOA
        Dim ret As DNSRecord = Nothing
        If Not RootNode.TryGetFirstRec(DNSUtil.DNSRecType.SOA, ret) Then
            Return Nothing
        End If
        Return CType(ret, DNSRec_SOA)
    End Function

    ''' <summary>
    ''' Gathers every RRSIG at the name whose covered type matches. If the name has no node, value
    ''' is left untouched and the result is False.
    ''' </summary>
    Public Function TryGetRRSIGs(ByVal recName As DomName, _
                                   ByVal covers As DNSUtil.DNSRecType, _
                                   ByRef value As DNSRRSet) As Boolean
        Dim n As Node = Nothing
        If Not Nodes.TryGetValue(recName, n) Then
            Return False
        End If
        value = Nothing
        For Each rec In n
            If rec.Type = DNSUtil.DNSRecType.RRSIG Then
                If CType(rec, DNSRec_RRSIG).Data_TypeCovered = covers Then
                    If value Is Nothing Then
                        value = New DNSRRSet(rec)
                    Else
                        value.AddRecord(rec)
                    End If
                End If
            End If
        Next
        Return Not value Is Nothing
    End Function

    ''' <summary>
    ''' Leaves node untouched when the name is not present.
    ''' </summary>
    Public Function TryGetNode(ByVal recName As DomName, ByRef node As Node) As Boolean
        Dim n As Node = Nothing
        If Not Nodes.TryGetValue(recName, n) Then
            Return False
        End If
        node = n
        Return True
    End Function

    Public Function ContainsRRSet(ByVal recName As DomName, ByVal recType As DNSUtil.DNSRecType) As Boolean
        Dim n As Node = Nothing
        If Not Nodes.TryGetValue(recName, n) Then
            Return False
        End If
        Return n.HasType(recType)
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Holds all records of one owner name, ordered by type by Add.
    ''' </summary>
    Public Class Node
        Implements IEnumerable(Of DNSRecord)

        Public Function HasNoRecords() As Boolean
            Return first Is Nothing
        End Function

        Public Function HasType(ByVal recType As DNSUtil.DNSRecType) As Boolean
            Dim n As RecNode = first
            While Not n Is Nothing
                If n.Value.Type = recType Then Return True
                n = n.Next
            End While
            Return False
        End Function

        Public Function TryGetRRSet(ByVal recType As DNSUtil.DNSRecType, ByRef value As DNSRRSet) As Boolean
            value = Nothing
            Dim n As RecNode = first
            While Not n Is Nothing
                If n.Value.Type = recType Then
                    If value Is Nothing Then
                        value = New DNSRRSet(n.Value)
                    Else
                        value.AddRecord(n.Value)
                    End If
                End If
                n = n.Next
            End While
            Return Not value Is Nothing
        End Function

        Public Function TryGetFirstRec(ByVal recType As DNSUtil.DNSRecType, ByRef value As DNSRecord) As Boolean
            Dim n As RecNode = first
            While Not n Is Nothing
                If n.Value.Type = recType Then
                    value = n.Value
                    Return True
                End If
                n = n.Next
            End While
            Return False
        End Function

        ''' <summary>
        ''' Returns False for an empty node, so a True result means at least one record exists and
        ''' every record is NSEC3.
        ''' </summary>
        Public Function OnlyHasNSEC3() As Boolean
            Dim ret As Boolean = False
            Dim n As RecNode = first
            While Not n Is Nothing
                If n.Value.Type <> DNSUtil.DNSRecType.NSEC3 Then
                    Return False
                Else
                    ret = True
                End If
                n = n.Next
            End While
            Return ret
        End Function

        ''' <summary>
        ''' Head of the list. It is Nothing only when the node has no records, which HasNoRecords
        ''' relies on.
        ''' </summary>
        Private first As RecNode
        Protected Class RecNode
            Public Value As DNSRecord
            Public [Next] As RecNode
        End Class

        Public Iterator Function GetEnumerator() As IEnumerator(Of DNSRecord) Implements IEnumerable(Of DNSRecord).GetEnumerator
            Dim n As RecNode = first
            While Not n Is Nothing
                Yield n.Value
                n = n.Next
            End While
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Keeps the list sorted by type. A new record goes after any records of an equal type, so
        ''' records of the same type stay in insertion order and form one contiguous run. Adding a
        ''' type-1 record to the list 1, 1, 15 places it third.
        ''' </summary>
        Public Sub Add(ByVal rec As DNSRecord)
            If first Is Nothing Then first = New RecNode With {.Value = rec} : Return
            If rec.Type < first.Value.Type Then
                first = New RecNode With {.Value = rec, .Next = first}
                Return
            End If
            Dim n As RecNode = first
            While Not n.Next Is Nothing AndAlso rec.Type >= n.Next.Value.Type
                n = n.Next
            End While
            n.Next = New RecNode With {.Value = rec, .Next = n.Next}
        End Sub

    End Class

    Public ReadOnly ZoneNameSegCt As Integer
    Public ReadOnly RootNode As Node
    ''' <summary>
    ''' Every node, including the apex, is looked up by DomName, so lookups depend on DomName's
    ''' equality and hashing.
    ''' </summary>
    Private Nodes As New Dictionary(Of DomName, Node)

    Public ReadOnly Count As Integer = 0

    ''' <summary>
    ''' Yields records node by node in dictionary order, not sorted by name. Within each node the
    ''' records come in type order.
    ''' </summary>
    Public Iterator Function GetEnumerator() As IEnumerator(Of DNSRecord) Implements IEnumerable(Of DNSRecord).GetEnumerator
        For Each node In Nodes.Values
            For Each rec In node
                Yield rec
            Next
        Next
    End Function

End Class

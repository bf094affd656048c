''' <summary>
''' Handles SVCB and HTTPS records, keeping their data as raw bytes in the shape of priority, target
''' name and then key/length/value parameters. _FromRdr checks that shape on wire data, and _FromMF
''' builds it from zone-file text. _FromMF does this by turning each key=value pair into bytes
''' through TryParseParamKey and TryParseParamValue, then packing the pairs in key order. For
''' output, Data_Parameters walks the stored bytes, and ParamKeyName and ParamValueToString turn
''' each pair back into text. A priority of 0 is alias mode, which carries no parameters and is
''' printed without them.
''' </summary>
Friend Class DNSRec_Like_SVCB 'Covers types HTTPS (65) and SVCB (64)
    Inherits DNSRec_BinData

    Friend Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, data As Byte(), comments As String)
        MyBase.New(name, type, ttl, data, comments)
    End Sub

    Friend Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, data As ByteString, comments As String)
        MyBase.New(name, type, ttl, data, comments)
    End Sub

    Public ReadOnly Property Data_Priority As UInt16
        Get
            ' The priority is the first two bytes of the data, read as a 16-bit value.
            Return Data.GetUInt16(0)
        End Get
    End Property

    Public ReadOnly Property Data_DomainName As DomName
        Get
            ' The target name begins right after the two priority bytes.
            Return Data.GetDomain(2)
        End Get
    End Property

    Friend Overloads Overrides Function DataToListFormat(IDNAware As Boolean) As String
        If Data_Priority = 0 Then 'Alias mode

            If Data_DomainName.IsRoot() Then
                Return "Service not available / does not exist"
            End If

            Return "Alias for " & Data_DomainName.ToString(IDNAware)
        End If

        ' In service mode a root target stands for the owner name, so the owner is shown in its
        ' place.
        Dim res = Data_Priority & " " & If(Data_DomainName.IsRoot(), Name, Data_DomainName).ToString(IDNAware)
        For Each kv In Data_Parameters()
            res &= " " & ParamKeyName(kv.Key) & "=" & ParamValueToString(kv.Key, kv.Value)
        Next

        Return res
    End Function

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_Like_SVCB(newName, Me.Type, newTTL, Me.Data, newComments)
    End Function

    Friend Shared Function _FromRdr(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_Like_SVCB
        ' The whole data is copied first and the reader is rewound. The record then keeps the raw
        ' bytes, while the code below only walks them to check the layout.
        Dim orig_cp = rdr.CurPos
        Dim arr = rdr.ReadBytes(rdr.Remaining())
        rdr.CurPos = orig_cp

        If rdr.Remaining < 2 + 1 Then Return Nothing 'need at least SvcPriority and TargetName
        rdr.Skip(2) 'priority

        If Not rdr.TrySkipDomain() Then Return Nothing

        'param keys must be in increasing order (lexicographically, but numerically translates to the same here)
        Dim prevKey As Integer = -1
        ' Each parameter is a 16-bit key, a 16-bit length and that many value bytes.
        ' Data_Parameters later walks this same layout without length checks of its own, so this
        ' loop is what keeps it inside the data. Requiring strictly increasing keys also rejects
        ' duplicate keys.
        While rdr.Remaining > 0
            If rdr.Remaining < 2 + 2 Then Return Nothing 'key + length
            Dim key = rdr.ReadUInt16()
            If key <= prevKey Then Return Nothing 'lower or equal key
            prevKey = key

            Dim valLen = rdr.ReadUInt16()
            If rdr.Remaining < valLen Then Return Nothing 'value length goes beyond end of data
            rdr.Skip(valLen)
        End While

        Return New DNSRec_Like_SVCB(name, type, ttl, arr, comments)
    End Function

    ''' <summary>
    ''' Known keys get their names. Any other number becomes "key" followed by its decimal value,
    ''' for example 65280 gives "key65280", which TryParseParamKey reads back.
    ''' </summary>
    Friend Shared Function ParamKeyName(v As UInt16) As String
        Select Case v
            Case 0 : Return "mandatory"
            Case 1 : Return "alpn"
            Case 2 : Return "no-default-alpn"
            Case 3 : Return "port"
            Case 4 : Return "ipv4hint"
            Case 5 : Return "ech"
            Case 6 : Return "ipv6hint"
            Case Else
                Return "key" & v
        End Select
    End Function

    ''' <summary>
    ''' This is the reverse of ParamKeyName. The named keys match regardless of case. A "key" prefix
    ''' followed by a number from 0 to 65535 is also accepted, and anything else fails.
    ''' </summary>
    Friend Shared Function TryParseParamKey(k As String, ByRef v As UInt16) As Boolean
        Select Case k.ToLower
            Case "mandatory" : v = 0 : Return True
            Case "alpn" : v = 1 : Return True
            Case "no-default-alpn" : v = 2 : Return True
            Case "port" : v = 3 : Return True
            Case "ipv4hint" : v = 4 : Return True
            Case "ech" : v = 5 : Return True
            Case "ipv6hint" : v = 6 : Return True
            Case Else
                If k.StartsWith("key") Then
                    Return UInt16.TryParse(k.Substring(3), v)
                End If
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Turns a wire value into text, joining list items with sep. Values with a malformed length
    ''' give "*Invalid*" and unknown keys give "???".
    ''' </summary>
    Friend Shared Function ParamValueToString(key As UInt16, value As Byte(), Optional sep As String = ",") As String
        Dim res As String = ""
        Dim pos As Integer = 0

        Select Case key
            Case 0 'mandatory
                ' Keys are 16-bit, so the length must be even.
                If value.Length Mod 2 <> 0 Then Return "*Invalid*"
                While pos < value.Length
                    res &= If(res.Length > 0, sep, "") & ParamKeyName(value.GetUInt16(pos))
                    pos += 2
                End While
                Return res
            Case 1 'alpn
                While pos < value.Length
                    ' Each ALPN id is a length byte followed by that many bytes. The check fails
                    ' when an id would run past the end. For example, the 3 bytes 02 68 32 pass
                    ' because 0 + 2 < 3.
                    If pos + value(pos) >= value.Length Then Return "*Invalid*"
                    res &= If(res.Length > 0, sep, "") & System.Text.Encoding.ASCII.GetString(value, pos + 1, value(pos))
                    pos += 1 + value(pos)
                End While
                Return res
            Case 2 'no-default-alpn
                Return ""
            Case 3 'port
                If value.Length <> 2 Then Return "*Invalid*"
                ' The port is big-endian: bytes 01 BB give 1 * 256 + 187 = 443.
                Return (value(0) * 256 + value(1)).ToString
            Case 4, 6 '4=ipv4hint, 6=ipv6hint
                ' IPv4 hints are 4 bytes each and IPv6 hints are 16, so the value must hold a
                ' whole number of addresses.
                Dim ipLen = If(key = 4, 4, 16)
                If value.Length Mod ipLen <> 0 Then Return "*Invalid*"
                While pos < value.Length
                    res &= (If(res.Length > 0, sep, "") & MyIPAddress.FromBytes(value, pos, ipLen).ToString)
                    pos += ipLen
                End While
                Return res
            Case 5 'ech - base 64 encoded
                Return System.Convert.ToBase64String(value)
            Case Else 'unknown key
                Return "???"
        End Select
    End Function

    'Returns a list of converted values from the comma-separated-values string v
    Friend Shared Function ParseCsvToList(Of T)(v As String, parseItem As TryParseString(Of T)) As List(Of T)
        ' Blank items, items the parser rejects and items equal to one already kept (by the type's
        ' Equals) are dropped silently, and first-seen order is kept. For example, "1, ,x,1,2"
        ' with an integer parser gives [1, 2].
        Dim res = New List(Of T)

        Dim tmp As T
        For Each i In v.Split(","c)
            If i.Trim.Length = 0 Then Continue For
            If Not parseItem(i.Trim(), tmp) Then Continue For
            If res.Contains(tmp) Then Continue For
            res.Add(tmp)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Converts each item to bytes and joins them in order. The total size is summed first so the
    ''' result is allocated once, and an empty input gives an empty array.
    ''' </summary>
    Friend Shared Function ItemsToBuf(Of T)(items As IEnumerable(Of T), convert As Func(Of T, Byte())) As Byte()
        Dim bufs = New List(Of Byte())
        Dim s As Integer = 0 'size of buf
        Dim b As Byte()
        For Each i In items
            b = convert(i)
            bufs.Add(b)
            s += b.Length
        Next

        Dim res(s - 1) As Byte
        Dim o = 0 'offset
        For Each i In bufs
            i.CopyTo(res, o)
            o += i.Length
        Next

        Return res
    End Function

    Friend Delegate Function TryParseString(Of T)(s As String, ByRef rv As T) As Boolean

    'Parses the value for the given key into val; returns False on failure
    Friend Shared Function TryParseParamValue(key As UInt16, v As String, ByRef val As Byte()) As Boolean
        Select Case key
            Case 0 'mandatory
                Dim lst = ParseCsvToList(Of UInt16)(v, AddressOf TryParseParamKey) 'parse values into list
                ' Sorting puts the keys in increasing order. The list parse has already dropped
                ' unknown names and repeats.
                lst.Sort() 'Mandatory keys have to be in order
                ' Each key becomes two big-endian bytes, so "alpn,port" gives 00 01 00 03.
                val = ItemsToBuf(lst, Function(v2) New Byte() {v2 >> 8, v2 And &HFF}) 'Keys are UInt16
                Return True
            Case 1 'alpn
                ' Each id must encode to fewer than 256 bytes because its length is stored in a
                ' single byte.
                Dim lst = ParseCsvToList(Of Byte())(v, Function(s As String, ByRef rv As Byte()) As Boolean
                                                           rv = System.Text.Encoding.ASCII.GetBytes(s)
                                                           Return rv.Length < 256
                                                       End Function)
                ' Each id gets its length in front of it, so "h2,h3" becomes 02 68 32 02 68 33.
                val = ItemsToBuf(lst, Function(ba As Byte()) As Byte()
                                          Dim res(ba.Length) As Byte
                                          res(0) = ba.Length
                                          ba.CopyTo(res, 1)
                                          Return res
                                      End Function)
                ' If no usable id is left the value fails, and _FromMF then skips the parameter.
                Return val.Length > 0
            Case 2 'no-default-alpn
                If v.Length > 0 Then Return False
                val = {}
                Return True
            Case 3 'port
                Dim port As UInt16
                If Not UInt16.TryParse(v, port) Then Return False
                val = {0, 0}
                val.SetInt(0, port)
                Return True
            Case 4 '4=ipv4hint
                Dim lst = ParseCsvToList(Of MyIPv4)(v, AddressOf MyIPv4.TryParse)
                val = ItemsToBuf(Of MyIPv4)(lst, Function(ip) ip.GetBytes())
                Return val.Length > 0
            Case 5 'ech - base 64 encoded
                Try
                    val = System.Convert.FromBase64String(v)
                    Return True
                Catch
                    Return False
                End Try
            Case 6 '6=ipv6hint
                Dim lst = ParseCsvToList(Of MyIPv6)(v, AddressOf MyIPv6.TryParse)
                val = ItemsToBuf(Of MyIPv6)(lst, Function(ip) ip.GetBytes())
                Return val.Length > 0
            Case Else 'unknown key
                Return False
        End Select
    End Function

    Friend Overrides Function DataToMF() As String
        Dim res = Data_Priority & " " & Data_DomainName.ToMFRecData()
        If Data_Priority = 0 Then Return res 'Alias mode has no params

        For Each kv In Data_Parameters()
            res &= " " & ParamKeyName(kv.Key)
            ' A parameter with an empty value, such as no-default-alpn, is written as the bare
            ' key. Others are quoted, with any quote inside escaped by a backslash.
            If kv.Value.Length > 0 Then res &= "=""" & ParamValueToString(kv.Key, kv.Value, ",").Replace("""", "\""") & """"
        Next

        Return res
    End Function

    Friend Shared Function _FromMF(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, MFL As MasterFile.Line, origin As DomName) As DNSRec_Like_SVCB
        Dim priority As Integer
        ' The priority must fit the 16-bit wire field.
        If Not MFL.TryGetInt(priority) OrElse priority < 0 OrElse priority > 65535 Then Return Nothing

        Dim rName As DomName = Nothing
        If Not MFL.TryGetDomName(origin, rName) Then Return Nothing

        ' A SortedList keeps keys in increasing order, which is the order _FromRdr requires when
        ' the bytes are read back.
        Dim params = New SortedList(Of UInt16, Byte())
        'Alias mode cannot have params, and pasring it would end up failing as the keys just won't parse, so to make it easier to
        'write the code, and to be tolerant to zone files that say "." instead of "1 ." (which would be an error), if a priority of zero
        'is specified we just ignore anything after the target name without processing it and thus it cannot fail.
        If priority > 0 Then
            While Not MFL.EOL
                Dim kv As KeyValuePair(Of String, String) = Nothing
                If Not MFL.TryGetKV(kv) Then Return Nothing

                Dim pKeyName As UInt16
                Dim pVal As Byte()
                ' Unknown keys, values that don't parse and repeated keys are skipped, with the
                ' first occurrence of a key winning. Only a token that TryGetKV cannot read
                ' rejects the whole line.
                If Not TryParseParamKey(kv.Key, pKeyName) Then Continue While
                If Not TryParseParamValue(pKeyName, kv.Value, pVal) Then Continue While
                If params.ContainsKey(pKeyName) Then Continue While 'duplicate param

                params.Add(pKeyName, pVal)
            End While
        End If

        ' The size is 2 priority bytes, plus the target name, plus 4 bytes of key and length for
        ' each parameter and its value. For example, target "." (1 byte) with port=443 gives 2 + 1
        ' + 4 + 2 = 9.
        Dim len = 2 + rName.Length
        For Each pv As KeyValuePair(Of UInt16, Byte()) In params
            len += 4 + pv.Value.Length
        Next

        Dim res(len - 1) As Byte
        res.SetInt(0, CUShort(priority))
        rName.CopyBytesTo(res, 2)
        Dim i = 2 + rName.Length
        For Each pv As KeyValuePair(Of UInt16, Byte()) In params
            res.SetInt(i, pv.Key)
            res.SetInt(i + 2, CUShort(pv.Value.Length))
            Array.Copy(pv.Value, 0, res, i + 4, pv.Value.Length)
            i += 4 + pv.Value.Length
        Next

        Return New DNSRec_Like_SVCB(name, type, ttl, res, MFL.Comment)
    End Function

    'Enumerates the parameters in the record
    Public Iterator Function Data_Parameters() As IEnumerable(Of KeyValuePair(Of UInt16, Byte()))
        ' Starts after the priority and target name, then yields each key with its value bytes
        ' until the data ends. It relies on the layout that _FromRdr checked or _FromMF built.
        Dim pos As Integer = 2 'Priority
        Data.TrySkipDomain(pos) 'Name
        Dim len As Integer
        While pos < Data.Length
            len = Data.GetUInt16(pos + 2)
            Yield New KeyValuePair(Of UInt16, Byte())(Data.GetUInt16(pos), Data.GetBytes(pos + 4, len))
            pos += 4 + len
        End While
    End Function
End Class

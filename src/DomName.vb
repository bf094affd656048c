''' <summary>
''' Represents a DNS domain name as wire-format labels: a length byte, then that many bytes, with no
''' terminating zero. The labels sit in a byte array from OffSet to the array's end, so parents and
''' suffixes share one array by moving OffSet instead of copying. Names come in from text parsing
''' (TryParse, TryParseEmail, TryParseMFString), from DNS messages (TryUnzip, which follows
''' compression pointers and caches suffixes by message offset) or from raw bytes. They go out as
''' display text, zone-file text, e-mail form or wire bytes with the zero added. Equality, hashing
''' and both orderings compare raw bytes, so they are case-sensitive and rely on letters having been
''' lowercased on the way in.
''' </summary>
<DebuggerDisplay("{DebuggerValue}")> _
Friend Structure DomName
    Implements IComparable(Of DomName)
    Implements IEquatable(Of DomName)

    ''' <summary>
    ''' Result of TryParseAsReversedIP: IP is the address recovered from the reversed labels, Suffix
    ''' the labels after them, and IsRevDNS is true only for the exact in-addr.arpa or ip6.arpa
    ''' forms.
    ''' </summary>
    Public Class ReversedIP
        Friend IP As MyIPAddress
        Friend IsRevDNS As Boolean
        Friend Suffix As DomName

        Public Sub New()
        End Sub

        ''' <summary>
        ''' True for an address under any other suffix, such as a lookup of 4.3.2.1.bl.example;
        ''' false when no address was set.
        ''' </summary>
        Friend ReadOnly Property IsDNSBL As Boolean
            Get
                Return IP IsNot Nothing AndAlso Not IsRevDNS
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Scratch buffer for the text parsers, separate for each thread because of ThreadStatic and
    ''' allocated on first use in each thread; parsed bytes are always copied out of it before a
    ''' parser returns.
    ''' </summary>
    <ThreadStatic()> Private Shared ParseBuf() As Byte

    ''' <summary>
    ''' Labels as length byte plus bytes, without the terminating zero; a name always runs from
    ''' OffSet to the end of this array, which is why only suffixes can be taken without copying. A
    ''' default structure has Nothing here, which only IsRoot and DebugOutput tolerate.
    ''' </summary>
    Private OBytes() As Byte
    ''' <summary>
    ''' Start of the first label; views from Parent, Level, EndsWith and the iterators share OBytes
    ''' and differ only in this.
    ''' </summary>
    Private OffSet As Integer

    ''' <summary>
    ''' One zero byte with Length 1 yields an empty label array, so Root holds zero bytes and
    ''' Length() reports 1.
    ''' </summary>
    Friend Shared ReadOnly Root As DomName = FromBytes(New Byte() {0}, 0, 1)
    ''' <summary>
    ''' Parsed with IDNAware False, so these constants never go through punycode.
    ''' </summary>
    Friend Shared ReadOnly InAddrArpa As DomName = Parse("in-addr.arpa", False)
    Friend Shared ReadOnly IP6Arpa As DomName = Parse("ip6.arpa", False)
    Friend Shared ReadOnly Localhost As DomName = Parse("localhost", False)
    Friend Shared ReadOnly VersionBind As DomName = Parse("version.bind", False)
    Friend Shared ReadOnly _zonelist As DomName = Parse("_zonelist", False)
    Friend Shared ReadOnly master_zonelist As DomName = Parse("master._zonelist", False)

    ''' <summary>
    ''' Length counts the terminating zero, which is dropped: Length 13 keeps the 12 label bytes of
    ''' example.com.
    ''' </summary>
    Friend Shared Function FromByteString(bs As ByteString, FromPos As Integer, Length As Integer) As DomName
        FromByteString.OBytes = New Byte(Length - 2) {}
        bs.CopySub(FromPos, FromByteString.OBytes, 0, Length - 1)
    End Function

    ''' <summary>
    ''' Walks the length bytes from OffSet, each step jumping past one label: bytes 1 a 2 b c give
    ''' 2, the root gives 0.
    ''' </summary>
    Friend Function SegmentCount() As Integer
        Dim ct As Integer = 0

        Dim p As Integer = OffSet
        While p < OBytes.Length
            ct += 1
            p += OBytes(p) + 1
        End While
        Return ct
    End Function


    Private ReadOnly Property ByteLength As Integer
        Get
            Return OBytes.Length - OffSet
        End Get
    End Property

    ''' <summary>
    ''' Shows the decoded Unicode form with the raw ASCII form in brackets, but only when punycode
    ''' labels make the two differ.
    ''' </summary>
    Public ReadOnly Property DebuggerValue As String
        Get
            Dim idnaS As String = ToString(True)
            Dim asciiS As String = ToString(False)
            If idnaS <> asciiS Then
                Return idnaS & " [" & asciiS & "]"
            Else
                Return asciiS
            End If
        End Get
    End Property


    ''' <summary>
    ''' Hashes exactly the bytes Equals1 compares, length bytes included, so names that are equal as
    ''' bytes hash equal whatever their array or OffSet; every root view hashes to the final mix of
    ''' 0, which is 0.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        'Jenkins one-at-a-time hash over the name bytes

        Dim hash As UInt32 = 0
        For i As Integer = OffSet To OBytes.Length - 1
            hash += OBytes(i)
            hash += (hash << 10)
            hash = hash Xor (hash >> 6)
        Next
        hash += (hash << 3)
        hash = hash Xor (hash >> 11)
        hash += (hash << 15)

        ' Reinterprets the unsigned hash as signed without an overflowing conversion: &H80000000
        ' maps to Integer.MinValue and &HFFFFFFFF to -1, the same bit patterns.
        If hash < &H80000000L Then
            Return CInt(hash)
        Else
            Return -(Integer.MaxValue - CInt(hash And (Integer.MaxValue))) - 1
        End If
    End Function

    Public Overrides Function ToString() As String
        Return ToString(True)
    End Function
    ''' <summary>
    ''' Bytes outside 32 to 126 become "?" in both modes; only the IDN-aware mode decodes labels
    ''' longer than 5 bytes that begin with "xn--".
    ''' </summary>
    Public Overloads Function ToString(IDNAware As Boolean) As String

        Dim lengthByte, currentByte As Integer
        Dim s() As Char
        Dim thisSeg As String = Nothing
        Dim nextSegIndex As Integer
        Dim totalLength As Integer = (OBytes.Length - OffSet)

        ' Both an empty array and an OffSet at the array's end count as the root here.
        If totalLength = 0 Then Return "<root>"

        nextSegIndex = OffSet
        If IDNAware Then
            Dim ret As New System.Text.StringBuilder
            Do
                lengthByte = OBytes(nextSegIndex)
                ReDim s(lengthByte - 1)
                For i As Integer = 0 To lengthByte - 1
                    currentByte = OBytes(nextSegIndex + i + 1)
                    If currentByte > 31 AndAlso currentByte < 127 Then
                        s(i) = ChrW(currentByte)
                    Else
                        s(i) = "?"c
                    End If
                Next
                nextSegIndex += (lengthByte + 1)
                ' Decodes the text after the four-character prefix; a label that fails to decode
                ' is shown in its raw ASCII form.
                If lengthByte > 5 AndAlso Left(New String(s), 4) = "xn--" Then
                    If TryPunyDecode(Mid(New String(s), 5), thisSeg) Then
                        ret.Append(thisSeg)
                    Else
                        ret.Append(s) 'invalid punycode
                    End If
                Else
                    ret.Append(s)
                End If
                ' The loop ends when the index reaches the array's end, so no period follows the
                ' last label.
                If nextSegIndex >= OBytes.Length Then
                    Return ret.ToString
                Else
                    ret.Append("."c)
                End If
            Loop
        Else
            ' Text length is byte length minus one, since each label drops its length byte and all
            ' but the last gain a period: 1 a 2 b c (5 bytes) becomes "a.bc" (4 chars).
            Dim ret(totalLength - 2) As Char
            Dim pos As Integer = 0
            Do
                lengthByte = OBytes(nextSegIndex)
                For i As Integer = 0 To lengthByte - 1
                    currentByte = OBytes(nextSegIndex + i + 1)
                    If currentByte > 31 AndAlso currentByte < 127 Then
                        ret(pos + i) = ChrW(currentByte)
                    Else
                        ret(pos + i) = "?"c
                    End If
                Next
                nextSegIndex += (lengthByte + 1)
                If nextSegIndex >= OBytes.Length Then Return New String(ret)
                pos += lengthByte
                ret(pos) = "."c
                pos += 1
            Loop
        End If
    End Function

    Public Function ToEmail(Optional IDNAware As Boolean = True) As String
        Dim segCt As Integer = SegmentCount()
        If segCt < 2 Then
            Return ToString(IDNAware)
        Else
            Return GetSegments(0, 1).ToString(IDNAware) & "@" & GetSegments(1, segCt - 1).ToString(IDNAware)
        End If
    End Function

    Friend Function IsIPAddress() As Boolean
        Dim currentByte As Integer
        Dim chF As Integer
        Dim p As Integer = OffSet

        If (OBytes.Length - OffSet) = 0 Then Return False
        For SegmentCT As Integer = 1 To 4
            If p >= OBytes.Length Then Return False
            chF = OBytes(p)
            If chF < 1 OrElse chF > 3 Then Return False
            p += 1
            If chF > 1 AndAlso OBytes(p) = 48 Then Return False 'no leading zeroes
            currentByte = 0
            For i As Integer = 1 To chF
                If OBytes(p) < 48 OrElse OBytes(p) > 57 Then Return False
                currentByte = currentByte * 10 + OBytes(p) - 48
                p += 1
            Next
            If currentByte > 255 Then Return False
        Next
        Return (p = OBytes.Length)
    End Function

    ''' <summary>
    ''' Compares bytes directly, so it matches only a lowercase first label of exactly "www".
    ''' </summary>
    Friend Function StartsWithWWW() As Boolean
        Return (OBytes.Length - OffSet) > 0 AndAlso
            OBytes(OffSet) = 3 AndAlso
            OBytes(OffSet + 1) = Asc("w"c) AndAlso
            OBytes(OffSet + 2) = Asc("w"c) AndAlso
            OBytes(OffSet + 3) = Asc("w"c)
    End Function


    Friend Function IsWildcard() As Boolean
        Return (OBytes.Length - OffSet) >= 2 AndAlso OBytes(OffSet) = 1 AndAlso OBytes(OffSet + 1) = Asc("*")
    End Function

    Friend Function IsRoot() As Boolean
        Return (OBytes Is Nothing) OrElse _
        ((OBytes.Length - OffSet) = 0)
    End Function

    ''' <summary>
    ''' Matches names at or below the wildcard's parent: "*.example.com" matches a.example.com,
    ''' a.b.example.com and example.com itself, since EndsWith accepts equal names. A lone "*" has
    ''' the root as parent and so matches every name.
    ''' </summary>
    Friend Shared Function WildcardMatch(wcDom As DomName, other As DomName) As Boolean
        If (wcDom.OBytes.Length - wcDom.OffSet) < 2 OrElse
        wcDom.OBytes(wcDom.OffSet) <> 1 OrElse
        wcDom.OBytes(wcDom.OffSet + 1) <> Asc("*"c) Then
            Return False
        Else
            Return other.EndsWith(wcDom.Parent)
        End If
    End Function

    ''' <summary>
    ''' Skips whole labels from the front until the remaining length is at most the suffix length,
    ''' so comparison only starts on a label boundary. Example: a.example.com (14 bytes) against
    ''' example.com (12) skips the 2-byte "a" label and compares 12 bytes; against ample.com (10) it
    ''' skips down to 4 bytes and fails.
    ''' </summary>
    Friend Function EndsWith(ewDom As DomName) As Boolean
        Dim toFindLen As Integer = ewDom.ByteLength
        If toFindLen = 0 Then Return True 'root domain ends with root domain

        Dim CheckPos As Integer = OffSet
        While (OBytes.Length - CheckPos) > toFindLen
            CheckPos += OBytes(CheckPos) + 1
        End While
        If (OBytes.Length - CheckPos) < toFindLen Then Return False
        'We always start comparing at a segment boundary of this name, so a match
        'means the trailing segments are the same as those of ewDom.
        Return (ewDom = New DomName() With {.OBytes = OBytes, .OffSet = CheckPos})
    End Function

    ''' <summary>
    ''' Compares this name's first labels with swDom, taking the label count from swDom.
    ''' </summary>
    Friend Function StartsWith(swDom As DomName) As Boolean
        Return Me.GetSegments(0, swDom.SegmentCount) = swDom
    End Function

    ''' <summary>
    ''' Decodes a possibly compressed name from a DNS message and moves FromPos past the name's
    ''' bytes at that place: after the zero, or after the first pointer's two bytes. Unless
    ''' PreserveCase is set, ASCII letters are lowercased and posCache maps message offsets to
    ''' decoded names for reuse by later names. The cache is bypassed when preserving case because
    ''' its entries are lowercased. Returns False on running off the message, a length byte from 64
    ''' to 191, 25 pointers or more than 255 label bytes.
    ''' </summary>
    Friend Shared Function TryUnzip(MsgBA() As Byte, posCache As Dictionary(Of Integer, DomName), PreserveCase As Boolean, ByRef FromPos As Integer, ByRef rtDom As DomName) As Boolean
        If MsgBA(FromPos) = 0 Then
            FromPos += 1
            rtDom = Root
            Return True
        End If

        Dim startPos As Integer = FromPos
        Dim p As Integer = startPos
        Dim jumps As Integer = 0
        Dim totalLen As Integer = 0
        Dim lenByte As Integer
        Dim cached As DomName
        Dim segCt As Integer = 0
        Dim ch As Byte
        Dim outPos As Integer

        'first pass: validate the name and measure its length
        Do
            If p >= MsgBA.Length Then Return False
            ' A name that begins with a pointer to an already cached offset is returned directly,
            ' before any label bytes are counted.
            If jumps > 0 AndAlso totalLen = 0 AndAlso Not PreserveCase AndAlso posCache.TryGetValue(p, cached) Then
                rtDom = cached
                Return True
            End If
            lenByte = MsgBA(p)
            Select Case lenByte
                Case 0
                    ' FromPos is set only before the first jump, because later positions lie
                    ' elsewhere in the message.
                    If jumps = 0 Then FromPos = p + 1
                    Exit Do
                Case Is >= 192 'compression pointer
                    ' The pointer's second byte must lie inside the message.
                    If p + 1 >= MsgBA.Length Then Return False
                    If jumps = 0 Then FromPos = p + 2
                    jumps += 1
                    If jumps >= 25 Then Return False 'too many pointers
                    ' The offset is the low six bits of this byte followed by the whole next byte:
                    ' C0 0C points to offset 12.
                    p = ((lenByte And 63) << 8) + MsgBA(p + 1)
                Case Is > 63
                    Return False
                Case Else
                    p += lenByte + 1
                    totalLen += lenByte + 1
                    If totalLen > 255 Then Return False 'too long
                    segCt += 1
            End Select
        Loop

        ' Reached only when pointers lead straight to a zero byte.
        If totalLen = 0 Then
            rtDom = Root
            Return True
        End If

        'second pass: copy the segments
        p = startPos
        ' The second pass walks the same path without bounds checks, relying on the first pass
        ' having checked every byte it touches.
        outPos = 0
        rtDom = New DomName()
        rtDom.OBytes = New Byte(totalLen - 1) {}
        Do
            lenByte = MsgBA(p)
            If lenByte = 0 Then Exit Do
            ' A cached suffix fills the rest of the output exactly, since the first pass counted
            ' the same labels; if nothing has been copied yet, the cached name itself is returned.
            If Not PreserveCase AndAlso posCache.TryGetValue(p, cached) Then
                If outPos = 0 Then
                    rtDom = cached
                    Return True
                End If
                Array.Copy(cached.OBytes, cached.OffSet, rtDom.OBytes, outPos, cached.ByteLength)
                Exit Do
            End If
            If lenByte >= 192 Then
                p = ((lenByte And 63) << 8) + MsgBA(p + 1)
            Else
                If PreserveCase Then
                    Array.Copy(MsgBA, p, rtDom.OBytes, outPos, lenByte + 1)
                Else
                    rtDom.OBytes(outPos) = MsgBA(p)
                    For i As Integer = 1 To lenByte
                        ch = MsgBA(p + i)
                        If ch <= 90 AndAlso ch >= 65 Then
                            ' Or 32 sets the lowercase bit: "A" (65) becomes "a" (97).
                            rtDom.OBytes(outPos + i) = CByte(ch Or 32) 'lowercase ASCII
                        Else
                            rtDom.OBytes(outPos + i) = ch
                        End If
                    Next
                End If
                p += lenByte + 1
                outPos += lenByte + 1
            End If
        Loop

        'remember the name at each position for later names in the message
        If Not PreserveCase Then
            ' Maps each label start and pointer position reached from startPos to the suffix from
            ' that point, built by Parent so all entries share rtDom's array. The walk stops at
            ' the first cached position, whose own suffixes were registered when it was added.
            p = startPos
            cached = rtDom
            Do
                lenByte = MsgBA(p)
                If lenByte = 0 OrElse posCache.ContainsKey(p) Then Exit Do
                posCache.Add(p, cached)
                If lenByte >= 192 Then
                    p = ((lenByte And 63) << 8) + MsgBA(p + 1)
                Else
                    cached = cached.Parent()
                    p += lenByte + 1
                End If
            Loop
        End If
        Return True
    End Function

    ''' <summary>
    ''' Moves pos past a name without decoding it; a compression pointer ends the name after two
    ''' bytes, while a byte from 64 to 191 or reaching msgLen fails.
    ''' </summary>
    Friend Shared Function TrySkip(msgBA() As Byte, msgLen As Integer, ByRef pos As Integer) As Boolean
        Do
            If pos >= msgLen Then Return False
            Dim lenByte As Integer = msgBA(pos)
            Select Case lenByte
                Case 0
                    pos += 1
                    Return True
                Case Is >= 192 'compression pointer ends the name
                    If pos + 1 >= msgLen Then Return False
                    pos += 2
                    Return True
                Case Is > 63
                    Return False
            End Select
            pos += lenByte + 1
        Loop
    End Function

    ''' <summary>
    ''' Length counts the terminating zero, which is not kept.
    ''' </summary>
    Friend Shared Function FromBytes(ba() As Byte, FromPos As Integer, Length As Integer) As DomName
        FromBytes.OBytes = New Byte(Length - 2) {}
        Array.Copy(ba, FromPos, FromBytes.OBytes, 0, Length - 1)
    End Function

    ''' <summary>
    ''' Scans labels up to the zero byte and leaves FromPos just past it; every nonzero byte is
    ''' taken as a label length, so compression pointers are not followed.
    ''' </summary>
    Friend Shared Function FromBytes(ba() As Byte, ByRef FromPos As Integer) As DomName
        Dim endPos As Integer = FromPos
        While ba(endPos) <> 0
            endPos += ba(endPos) + 1
        End While
        FromBytes.OBytes = New Byte(endPos - FromPos - 1) {}
        Array.Copy(ba, FromPos, FromBytes.OBytes, 0, endPos - FromPos)
        FromPos = endPos + 1
    End Function

    ''' <summary>
    ''' Returns Me when no letter needed changing, avoiding a new array; a changed copy starts at
    ''' OffSet 0.
    ''' </summary>
    Friend Function ToLower() As DomName
        Dim changed As Boolean = False
        Dim lowered(OBytes.Length - OffSet - 1) As Byte
        Dim sp As Integer = OffSet
        Dim dp As Integer = 0
        While sp < OBytes.Length
            lowered(dp) = OBytes(sp)
            Dim ch As Byte
            For i As Integer = 1 To OBytes(sp)
                sp += 1
                dp += 1
                ch = OBytes(sp)
                If ch >= 65 And ch <= 90 Then
                    ch += 32
                    changed = True
                End If
                lowered(dp) = ch
            Next
            sp += 1
            dp += 1
        End While
        If changed Then
            Return New DomName With {.OBytes = lowered}
        Else
            Return Me
        End If
    End Function

    ''' <summary>
    ''' Writes the label bytes and then the terminating zero, l + 1 bytes in all.
    ''' </summary>
    Friend Sub CopyBytesTo(toBA() As Byte, toPos As Integer)
        Dim l As Integer = OBytes.Length - OffSet
        Array.Copy(OBytes, OffSet, toBA, toPos, l)
        toBA(toPos + l) = 0
    End Sub

    ''' <summary>
    ''' When count exceeds the label bytes, writes the whole name and its zero; otherwise writes
    ''' exactly count bytes and no zero, so a count equal to the label length omits the terminator.
    ''' </summary>
    Friend Sub CopyBytesTo(toBA() As Byte, toPos As Integer, count As Integer)
        Dim l As Integer = OBytes.Length - OffSet
        If count > l Then
            Array.Copy(OBytes, OffSet, toBA, toPos, l)
            toBA(toPos + l) = 0
        Else
            Array.Copy(OBytes, OffSet, toBA, toPos, count)
        End If
    End Sub

    ''' <summary>
    ''' The array is one byte longer than the labels and starts zeroed, so its last byte is the wire
    ''' form's terminating zero.
    ''' </summary>
    Friend Function GetBytes() As Byte()
        Dim ll As Integer = OBytes.Length - OffSet

        GetBytes = New Byte(ll) {}
        Array.Copy(OBytes, OffSet, GetBytes, 0, ll)
    End Function

    ''' <summary>
    ''' Wire length including the terminating zero; the root gives 1.
    ''' </summary>
    Friend Function Length() As Integer
        Return OBytes.Length - OffSet + 1
    End Function


    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf (obj) Is DomName Then Return False
        Return Equals1(DirectCast(obj, DomName))
    End Function


    ''' <summary>
    ''' Compares label bytes one by one, so case matters; two views of one array at the same offset
    ''' are equal without scanning.
    ''' </summary>
    Public Function Equals1(d2 As DomName) As Boolean Implements IEquatable(Of DomName).Equals
        If (OBytes Is d2.OBytes) AndAlso (OffSet = d2.OffSet) Then Return True
        If (OBytes.Length - OffSet) <> (d2.OBytes.Length - d2.OffSet) Then Return False
        Dim j As Integer = d2.OffSet
        For i As Integer = OffSet To OBytes.Length - 1
            If OBytes(i) <> d2.OBytes(j) Then Return False
            j += 1
        Next
        Return True
    End Function

    Public Shared Operator =(ByVal d1 As DomName, ByVal d2 As DomName) As Boolean
        Return d1.Equals1(d2)
    End Operator

    Public Shared Operator <>(ByVal d1 As DomName, ByVal d2 As DomName) As Boolean
        Return Not d1.Equals1(d2)
    End Operator

    ''' <summary>
    ''' Puts d1's labels before d2's with no length check; TryParseEmail checks the 255 limit before
    ''' joining.
    ''' </summary>
    Public Shared Operator &(ByVal d1 As DomName, ByVal d2 As DomName) As DomName
        Dim result As New DomName
        Dim d1Len As Integer = d1.OBytes.Length - d1.OffSet
        Dim d2Len As Integer = d2.OBytes.Length - d2.OffSet
        result.OBytes = New Byte(d1Len + d2Len - 1) {}
        Array.Copy(d1.OBytes, d1.OffSet, result.OBytes, 0, d1Len)
        Array.Copy(d2.OBytes, d2.OffSet, result.OBytes, d1Len, d2Len)
        Return result
    End Operator

    ''' <summary>
    ''' Parses a zone-file name. "@" means Origin and "." the root; a trailing period makes the name
    ''' absolute, and any other name has Origin appended. Letters are lowercased even when escaped,
    ''' \DDD gives a byte by decimal value and \X gives the character X. Unescaped characters above
    ''' 126 are rejected.
    ''' </summary>
    Public Shared Function TryParseMFString(MFStr As String, Origin As DomName, ByRef ToName As DomName) As Boolean
        If MFStr.Length = 0 Then Return False
        If MFStr.Length = 1 Then
            If MFStr = "@" Then
                ToName = Origin
                Return True
            ElseIf MFStr = "." Then
                ToName = Root
                Return True
            End If
        End If


        ' 321 bytes leave room for a label of up to 64 bytes written after an accepted offset of
        ' 255 before the checks reject it; the highest index written is 255 + 64 = 319.
        If ParseBuf Is Nothing Then ReDim ParseBuf(320)
        Dim inIx As Integer = 0
        Dim outIx As Integer = 0
        Dim segLen As Integer = 0
        Dim ch As Integer
        Dim i As Integer
        Do While inIx < MFStr.Length
            ch = AscW(MFStr(inIx))
            Select Case ch
                Case 46 ' period
                    If segLen = 0 Then Return False 'domain name segment is empty
                    ' The label's characters were stored after this slot as they were read; its
                    ' length byte is written only once the label ends.
                    ParseBuf(outIx) = CByte(segLen)
                    outIx += segLen + 1 : segLen = 0
                    If outIx > 255 Then Return False 'too long
                    If inIx + 1 = MFStr.Length Then
                        'trailing period is fully qualified
                        ToName = FromBytes(ParseBuf, 0, outIx + 1)
                        Return True
                    End If
                Case 92 'backslash
                    inIx += 1
                    If inIx >= MFStr.Length Then Return False 'backslash must have something after it
                    ch = AscW(MFStr(inIx))
                    If ch > 126 Then Return False 'can't escape Unicode characters
                    If ch >= 48 And ch <= 57 Then
                        'decimal escape code
                        If inIx + 2 >= MFStr.Length Then Return False 'not enough characters for escape code
                        ' Exactly three digits are needed: "\065" yields 65, then lowercased to
                        ' 97, while "\65" at the end of the string fails.
                        i = (ch - 48) * 100
                        inIx += 1
                        ch = AscW(MFStr(inIx))
                        If ch < 48 Or ch > 57 Then Return False
                        i += (ch - 48) * 10
                        inIx += 1
                        ch = AscW(MFStr(inIx))
                        If ch < 48 Or ch > 57 Then Return False
                        i += ch - 48
                        If i > 255 Then Return False 'outside of range
                        segLen += 1
                        If i >= 65 And i <= 90 Then i += 32 'lowercase ASCII
                        ParseBuf(outIx + segLen) = CByte(i)
                    Else
                        'just a regular escaped character
                        segLen += 1
                        If ch >= 65 And ch <= 90 Then ch += 32 'lowercase ASCII
                        ParseBuf(outIx + segLen) = CByte(ch)
                    End If
                Case 65 To 90 'uppercase ASCII
                    segLen += 1
                    ParseBuf(outIx + segLen) = CByte(ch + 32) 'lowercase it
                Case Is > 126 'can't use Unicode characters without escaping
                    Return False
                Case Else
                    segLen += 1
                    ParseBuf(outIx + segLen) = CByte(ch)
            End Select
            If segLen > 63 Then Return False 'segment is too long
            inIx += 1
        Loop
        If segLen = 0 Then Return False 'domain name can't end with a period when unescaped
        ParseBuf(outIx) = CByte(segLen)
        outIx += segLen + 1


        ' inIx now holds the total wire length, which FromBytes expects to include the terminating
        ' zero. Example: "www" with origin example.com gives 4 + 13 = 17, and FromBytes keeps the
        ' first 16 bytes.
        inIx = outIx + Origin.Length
        If inIx > 256 Then Return False 'too long
        Origin.CopyBytesTo(ParseBuf, outIx)
        ToName = FromBytes(ParseBuf, 0, inIx)
        Return True
    End Function

    ''' <summary>
    ''' Renders the name for a zone file relative to Origin. The root gives "." and a name equal to
    ''' Origin gives "@". When Origin is the root or not a suffix, the absolute form with a trailing
    ''' period is used. Otherwise only the labels before Origin are written, with no trailing
    ''' period.
    ''' </summary>
    Friend Function ToMFRecName(Origin As DomName) As String
        Dim l As Integer = OBytes.Length - OffSet
        If l = 0 Then Return "." 'root
        Dim ol As Integer = Origin.OBytes.Length - Origin.OffSet
        If ol = 0 OrElse Not EndsWith(Origin) Then
            Return ToMFRecData()
        ElseIf l = ol Then
            Return "@"
        Else
            'relative name: characters that a zone file can't hold unescaped are escaped
            Dim endPos As Integer = OffSet + l - ol
            Dim ann As New System.Text.StringBuilder(endPos - 1)
            Dim cp As Integer
            Dim ch As Byte
            cp = OffSet
            Do
                l = OBytes(cp)
                cp += 1
                For i As Integer = cp To cp + l - 1
                    ch = OBytes(i)
                    ' Spaces, control bytes, bytes above 126 and the zone-file specials (quote,
                    ' parentheses, semicolon) become three-digit decimal escapes, so a space
                    ' becomes \032; a period or backslash just gets a backslash in front.
                    If (ch <= 32 OrElse ch > 126 OrElse ch = 34 OrElse ch = 40 OrElse ch = 41 OrElse ch = 59) Then
                        ann.Append("\")
                        ann.Append(OBytes(i).ToString("000"))
                    ElseIf ch = 46 Then
                        ann.Append("\.")
                    ElseIf ch = 92 Then
                        ann.Append("\\")
                    Else
                        ann.Append(ChrW(OBytes(i)))
                    End If
                Next
                cp += l
                If cp >= endPos Then Exit Do
                ann.Append(".")
            Loop
            Return ann.ToString
        End If
    End Function

    ''' <summary>
    ''' Absolute zone-file form, with a period after every label and the same escaping as
    ''' ToMFRecName; the root gives ".".
    ''' </summary>
    Friend Function ToMFRecData() As String
        Dim l As Integer = OBytes.Length - OffSet
        If l = 0 Then Return "." 'root
        Dim ann As New System.Text.StringBuilder(l)
        Dim cp As Integer
        Dim ch As Byte
        cp = OffSet
        Do
            l = OBytes(cp)
            cp += 1
            For i As Integer = cp To cp + l - 1
                ch = OBytes(i)
                If (ch <= 32 OrElse ch > 126 OrElse ch = 34 OrElse ch = 40 OrElse ch = 41 OrElse ch = 59) Then
                    ann.Append("\")
                    ann.Append(OBytes(i).ToString("000"))
                ElseIf ch = 46 Then
                    ann.Append("\.")
                ElseIf ch = 92 Then
                    ann.Append("\\")
                Else
                    ann.Append(ChrW(OBytes(i)))
                End If
            Next
            cp += l
            ann.Append(".")
        Loop While cp < OBytes.Length
        Return ann.ToString
    End Function

    ''' <summary>
    ''' Orders by labels from the left: bytes first, then label length, then total length. So "ab"
    ''' sorts before "abc", and "a" before "a.b". Unlike CompareCanonical, comparison starts at the
    ''' leftmost label.
    ''' </summary>
    Friend Function CompareTo(other As DomName) As Integer Implements IComparable(Of DomName).CompareTo
        If OBytes Is other.OBytes AndAlso OffSet = other.OffSet Then Return 0
        Dim p1 As Integer = OffSet
        Dim p2 As Integer = other.OffSet
        Dim l1, l2, diff As Integer
        Do While p1 < OBytes.Length AndAlso p2 < other.OBytes.Length
            l1 = OBytes(p1)
            l2 = other.OBytes(p2)
            For i As Integer = 1 To Math.Min(l1, l2)
                diff = OBytes(p1 + i).CompareTo(other.OBytes(p2 + i))
                If diff <> 0 Then Return diff
            Next
            diff = l1.CompareTo(l2)
            If diff <> 0 Then Return diff
            p1 += l1 + 1
            p2 += l2 + 1
        Loop
        Return (OBytes.Length - OffSet).CompareTo(other.OBytes.Length - other.OffSet)
    End Function

    ''' <summary>
    ''' Splits at the single "@". The local part's periods become "@" so it parses as one label,
    ''' then are turned back into periods in the bytes. This cannot touch the length byte, since "@"
    ''' is 64 and labels are at most 63. Text with no "@" parses as a plain name; an empty side, a
    ''' second "@" or over 255 bytes fails.
    ''' </summary>
    Friend Shared Function TryParseEmail(s As String, ByRef Result As DomName, Optional IDNAware As Boolean = True) As Boolean
        Dim atPos = s.IndexOf("@"c)
        If atPos < 0 Then Return TryParse(s, Result, IDNAware)
        If atPos = 0 Or atPos = s.Length - 1 Then Return False
        If s.IndexOf("@"c, atPos + 1) > 0 Then Return False
        Dim LHS, RHS As DomName
        If Not TryParse(s.Substring(0, atPos).Replace("."c, "@"c), LHS, IDNAware) Then Return False
        If LHS.OBytes.Length = 0 Then Return False
        For i As Integer = 1 To LHS.OBytes.Length - 1
            If LHS.OBytes(i) = Asc("@"c) Then LHS.OBytes(i) = Asc("."c)
        Next
        If Not TryParse(s.Substring(atPos + 1), RHS, IDNAware) Then Return False
        If RHS.OBytes.Length = 0 Then Return False
        If LHS.OBytes.Length + RHS.OBytes.Length > 255 Then Return False

        Result = LHS & RHS
        Return True
    End Function

    Friend Shared Function ParseEmail(s As String, Optional IDNAware As Boolean = True) As DomName
        If Not TryParseEmail(s, ParseEmail, IDNAware) Then Throw New ArgumentException("Invalid e-mail address")
    End Function

    Friend Shared Function TryParse(s As String, ByRef Result As DomName, Optional IDNAware As Boolean = True) As Boolean
        Dim ch As Integer
        If s Is Nothing Then
            Return False
        End If
        ' Spaces anywhere are removed, then outer periods are trimmed and runs of periods
        ' collapsed, so " A..B. " parses like "a.b".
        s = s.ToLower.Replace(" ", "")
        If s = "." Or s = "<root>" Then
            Result = Root
            Return True
        End If
        s = s.Trim("."c)
        Do While s.IndexOf("..") >= 0
            s = s.Replace("..", ".")
        Loop

        If s.Length = 0 Then Return False

        If ParseBuf Is Nothing Then ReDim ParseBuf(320)
        Dim sPos As Integer = 0
        Dim outPos As Integer = 0
        While sPos < s.Length
            'start parsing a label
            Dim labelLen As Integer = 0
            Dim hasHighBits As Boolean = False
            While sPos + labelLen < s.Length 'stopped at end of string
                ch = AscW(s.Chars(sPos + labelLen))
                If ch = 46 Then Exit While 'period
                If ch < 33 OrElse ch = 127 Then 'space or higher control
                    Return False
                ElseIf ch >= 128 Then 'non-ASCII character
                    If Not IDNAware Then Return False
                    hasHighBits = True
                End If
                labelLen += 1
            End While
            ' A label with any character of 128 or above becomes "xn--" plus its punycode, e.g.
            ' "bücher" gives a label starting "xn--bcher-". The 63-byte limit applies to the
            ' encoded label.
            If hasHighBits Then 'needs punycoding
                Dim asciiLabel As String = "xn--" & PunyEncode(s.Substring(sPos, labelLen))
                sPos += labelLen + 1
                labelLen = asciiLabel.Length
                If labelLen > 63 Then Return False 'too long, even for punycode!
                ' The 255 limit counts label bytes without the terminating zero.
                If outPos + labelLen + 1 > 255 Then Return False 'too long in the most literal sense.
                ParseBuf(outPos) = CByte(labelLen)
                System.Text.Encoding.ASCII.GetBytes(asciiLabel, 0, labelLen, ParseBuf, outPos + 1)
                outPos += labelLen + 1

            Else
                If labelLen > 63 Then Return False 'too long
                If outPos + labelLen + 1 > 255 Then Return False 'too long in the most literal sense.
                ParseBuf(outPos) = CByte(labelLen)
                System.Text.Encoding.ASCII.GetBytes(s, sPos, labelLen, ParseBuf, outPos + 1)
                sPos += labelLen + 1
                outPos += labelLen + 1
            End If
        End While

        ' The result gets its own array, so the next parse on this thread can reuse ParseBuf.
        Result = New DomName()
        ReDim Result.OBytes(outPos - 1)
        Array.Copy(ParseBuf, Result.OBytes, outPos)
        Return True
    End Function

    Friend Shared Function Parse(s As String, Optional IDNAware As Boolean = True) As DomName
        If Not TryParse(s, Parse, IDNAware) Then Throw New ArgumentException("Invalid domain name")
    End Function

    ''' <summary>
    ''' Punycode decoding. Characters before the last "-" are copied as they are; the rest are
    ''' base-36 numbers of varying length. Each number raises a running counter i: i divided by the
    ''' output length plus one raises the code point n, and the remainder is the insert position.
    ''' For "abc-de" the output starts as "abc" and "de" is decoded.
    ''' </summary>
    Private Shared Function TryPunyDecode(s As String, ByRef Result As String) As Boolean
        'deliberately not enforcing all restrictions imposed by RFC 3492
        Dim outLen As Integer = 0
        ' InStrRev returns a 1-based position, or 0 when there is no hyphen, so j is the 0-based
        ' index of the last hyphen or -1.
        Dim j As Integer = InStrRev(s, "-", -1, vbBinaryCompare) - 1
        If j >= 0 Then
            outLen = j
            Result = s.Substring(0, j)
            s = s.Substring(j + 1)
        Else
            Result = ""
        End If

        Dim i As Integer = 0
        Dim num, t As Integer
        Dim bias As Integer = 72
        Dim n As Integer = 128
        Dim p As Integer = 0
        While (p < s.Length)
            Dim oldI As Integer = i
            Dim w As Integer = 1
            Dim k As Integer = 36
            Do
                If (p >= s.Length) Then Return False
                j = AscW(s(p))

                If j >= 65 AndAlso j <= 90 Then
                    num = (j - 65)
                ElseIf j >= 97 AndAlso j <= 122 Then
                    num = (j - 97)
                ElseIf j >= 48 AndAlso j <= 57 Then
                    ' Digits come after the letters: "0" (48) becomes 26 and "9" becomes 35.
                    num = (j - 22)
                Else
                    Return False 'bad char
                End If

                p += 1
                i += num * w
                ' The threshold t is k minus bias, clamped to 1..26; a digit below t ends the
                ' number, otherwise the weight is multiplied by 36 - t.
                If k <= bias Then
                    t = 1
                ElseIf k >= bias + 26 Then
                    t = 26
                Else
                    t = k - bias
                End If
                If num < t Then Exit Do
                w *= 36 - t
                k += 36
            Loop

            bias = PunyAdapt(i - oldI, outLen + 1, (oldI = 0))

            n += i \ (outLen + 1)
            ' Only code points up to &HFFFF are accepted, because each is inserted as a single
            ' Char by ChrW.
            If n < 0 Or n > &HFFFF Then Return False
            i = i Mod (outLen + 1)
            Result = Result.Insert(i, ChrW(n))
            i += 1
            outLen += 1
        End While
        Return True
    End Function

    ''' <summary>
    ''' Punycode encoding. Basic ASCII characters are written first, lowercased, then a hyphen if
    ''' there were any. Each remaining code point, in increasing order, follows as a delta counting
    ''' the positions passed, written as base-36 digits a-z then 0-9. A string with no ASCII gets no
    ''' hyphen.
    ''' </summary>
    Private Shared Function PunyEncode(uc As String) As String
        Dim a, t As Integer
        Dim rc As New System.Text.StringBuilder
        Dim n As Integer = &H80
        Dim delta As Integer = 0
        Dim bias As Integer = 72
        Dim h, b As Integer
        'find preexisting ascii
        For a = 0 To uc.Length - 1
            If (AscW(uc(a)) < &H80) Then rc.Append(Char.ToLowerInvariant(uc(a)))
        Next
        h = rc.Length
        b = h
        If (b > 0) Then rc.Append("-"c)
        While h < uc.Length
            Dim m As Integer = -1
            For a = 0 To uc.Length - 1
                If ((AscW(uc(a)) >= n) And ((m = -1) Or (AscW(uc(a)) < m))) Then m = AscW(uc(a))
            Next
            ' Moving n up to the next code point m costs (m - n) for each of the h + 1 insert
            ' positions so far.
            delta += (m - n) * (h + 1)
            n = m
            For a = 0 To uc.Length - 1
                If (AscW(uc(a)) < n) Then delta += 1
                If (AscW(uc(a)) = n) Then
                    Dim q As Integer = delta
                    Dim k As Integer = 36
                    Do
                        If k <= bias Then
                            t = 1
                        ElseIf k >= bias + 26 Then
                            t = 26
                        Else
                            t = k - bias
                        End If
                        If (q < t) Then Exit Do
                        ' Writes digit t + (q - t) mod (36 - t) and carries the quotient onward,
                        ' the inverse of the decoder's weight steps.
                        rc.Append("abcdefghijklmnopqrstuvwxyz0123456789"(CByte(t + ((q - t) Mod (36 - t)))))
                        q = ((q - t) \ (36 - t))
                        k += 36
                    Loop

                    rc.Append("abcdefghijklmnopqrstuvwxyz0123456789"(CByte(q)))

                    bias = PunyAdapt(delta, h + 1, (h = b))

                    delta = 0
                    h += 1
                End If
            Next
            delta += 1
            n += 1
        End While
        Return rc.ToString
    End Function

    ''' <summary>
    ''' Adapts the bias after each code point: the first delta is divided by 700, later ones by 2,
    ''' then delta \ numpoints is added. 455 is 35 * 26 \ 2; each division by 35 adds 36 before the
    ''' final 36 * delta \ (delta + 38) term.
    ''' </summary>
    Private Shared Function PunyAdapt(delta As Integer, numpoints As Integer, firsttime As Boolean) As Integer
        PunyAdapt = 0

        If firsttime Then
            delta = delta \ 700
        Else
            delta = delta \ 2
        End If

        delta += delta \ numpoints

        While delta > 455
            delta \= 35
            PunyAdapt += 36
        End While

        PunyAdapt += ((36 * delta) \ (delta + 38))

    End Function

    ''' <summary>
    ''' Returns a view on the same array past the first label, with no copy; a single label gives
    ''' the shared Root, and the root throws.
    ''' </summary>
    Friend Function Parent() As DomName
        Dim segCt As Integer = SegmentCount()
        If segCt = 0 Then Throw New Exception("Root domain has no parent")
        If segCt = 1 Then Return Root
        Parent.OBytes = OBytes
        Parent.OffSet = OffSet + OBytes(OffSet) + 1
    End Function

    ''' <summary>
    ''' Takes count labels from label index on. A range that reaches the end of the name is returned
    ''' as a shared view; any other range is copied, because a view must run to the array's end. A
    ''' count of 0 or less gives Root.
    ''' </summary>
    Friend Function GetSegments(index As Integer, count As Integer) As DomName
        If count <= 0 Then Return Root
        Dim startOffset As Integer = Me.OffSet
        For i As Integer = 1 To index
            startOffset += OBytes(startOffset) + 1
        Next

        Dim ep As Integer = startOffset
        For i As Integer = 1 To count
            ep += OBytes(ep) + 1
        Next
        If ep = OBytes.Length Then Return New DomName With {.OBytes = OBytes, .OffSet = startOffset}

        Dim offl As Integer = ep - startOffset
        GetSegments.OBytes = New Byte(offl - 1) {}
        Array.Copy(OBytes, startOffset, GetSegments.OBytes, 0, offl)
    End Function


    Friend Function TryGetIPBytes(ByRef ip() As Byte) As Boolean
        'validates and returns all four segments of this domain name as byte values
        Dim currentByte As Integer
        Dim chF As Integer
        Dim ret(3) As Byte
        Dim p As Integer = OffSet

        If (OBytes.Length - OffSet) = 0 Then Return False
        For SegmentCT As Integer = 0 To 3
            If p >= OBytes.Length Then Return False
            chF = OBytes(p)
            If chF < 1 OrElse chF > 3 Then Return False
            p += 1
            If chF > 1 AndAlso OBytes(p) = 48 Then Return False 'no leading zeroes
            currentByte = 0
            For i As Integer = 1 To chF
                If OBytes(p) < 48 OrElse OBytes(p) > 57 Then Return False
                currentByte = currentByte * 10 + OBytes(p) - 48
                p += 1
            Next
            If currentByte > 255 Then Return False
            ret(SegmentCT) = CByte(currentByte)
        Next
        ip = ret
        Return True
    End Function

    Public Function TryParseAsReversedIP() As ReversedIP
        'This method tries to interpret this domain name as a reversed IP, as used for reverse DNS lookups
        'and DNS block lists. Returns Nothing if it isn't one.

        If SegmentCount() < 5 Then Return Nothing

        ' An IPv6 try needs 32 nibble labels plus at least one suffix label; any label that fails
        ' sends control to the IPv4 form.
        If SegmentCount() >= 33 Then
            'try a reversed IPv6 address first: 32 one-digit hex segments

            Dim segVal As Integer
            Dim ip(15) As Byte
            Dim p As Integer = OffSet
            For i As Integer = 31 To 0 Step -1
                If OBytes(p) <> 1 Then GoTo tryV4 'segment is not one byte
                p += 1
                If OBytes(p) > 47 AndAlso OBytes(p) < 58 Then
                    segVal = OBytes(p) - 48
                ElseIf OBytes(p) > 96 AndAlso OBytes(p) < 103 Then
                    segVal = OBytes(p) - 87
                Else
                    GoTo tryV4 'segment is not a lower hex digit
                End If

                ' Labels come low nibble first: the first label (i = 31) is the low nibble of byte
                ' 15 and the second (i = 30) its high nibble, so odd i assigns and even i adds the
                ' shifted nibble.
                If (i And 1) = 1 Then
                    ip(i >> 1) = CByte(segVal)
                Else
                    ip(i >> 1) += CByte(segVal << 4)
                End If

                p += 1
            Next

            Dim ip6 As New ReversedIP()
            ip6.IP = MyIPAddress.FromBytes(ip)
            ' Only 32 nibbles followed by exactly ip6.arpa count as reverse DNS; any other suffix
            ' is returned as Suffix, such as a block-list zone.
            If SegmentCount() = 34 AndAlso EndsWith(IP6Arpa) Then
                ip6.IsRevDNS = True
                ip6.Suffix = IP6Arpa
            Else
                ip6.IsRevDNS = False
                ip6.Suffix = GetSegments(32, SegmentCount() - 32)
            End If
            Return ip6
        End If
tryV4:
        Dim lengthCh As Integer
        Dim currentByte As Integer
        Dim ip4(3) As Byte
        Dim p4 As Integer = OffSet
        ' The first label is the last address byte: "4.3.2.1.in-addr.arpa" gives 1.2.3.4. Leading
        ' zeros are not rejected here, unlike in IsIPAddress.
        For i As Integer = 3 To 0 Step -1
            lengthCh = OBytes(p4)
            If lengthCh < 1 OrElse lengthCh > 3 Then Return Nothing
            p4 += 1
            currentByte = 0
            For j As Integer = 1 To lengthCh
                If OBytes(p4) < 48 OrElse OBytes(p4) > 57 Then Return Nothing
                currentByte = currentByte * 10 + OBytes(p4) - 48
                p4 += 1
            Next
            If currentByte > 255 Then Return Nothing
            ip4(i) = CByte(currentByte)
        Next

        Dim ip4out As New ReversedIP()
        ip4out.IP = MyIPAddress.FromBytes(ip4)
        ' Six labels ending in in-addr.arpa mean reverse DNS; "4.3.2.1.bl.example" instead gets
        ' Suffix "bl.example". A bare four-label address never gets here, because at least five
        ' labels are needed.
        If SegmentCount() = 6 AndAlso EndsWith(InAddrArpa) Then
            ip4out.IsRevDNS = True
            ip4out.Suffix = InAddrArpa
        Else
            ip4out.IsRevDNS = False
            ip4out.Suffix = GetSegments(4, SegmentCount() - 4)
        End If
        Return ip4out
    End Function


    Friend Sub AppendToBABuilder(BAB As BABuilder)
        'byte copy the domain name into the ByteArrayBuilder, adding the terminating zero
        BAB.Append(OBytes, OffSet, OBytes.Length - OffSet)
        BAB.Append(CByte(0))
    End Sub

    Friend Shared Function CompareCanonical(d1 As DomName, d2 As DomName) As Integer
        'Canonical DNS name ordering: segments are compared from the rightmost (the TLD) leftwards
        Dim s1c, s2c, l1, l2, diff As Integer
        Dim s1 As List(Of Integer) 'segment start list
        Dim s2 As List(Of Integer)
        s1 = d1.GetSegStartList
        s2 = d2.GetSegStartList
        ' Pairs labels from the end, and the first differing byte or label length decides. When
        ' all shared labels match, the name with fewer labels sorts first, so example.com comes
        ' before a.example.com.
        For st As Integer = 1 To Math.Min(s1.Count, s2.Count)
            s1c = s1(s1.Count - st)
            l1 = d1.OBytes(s1c)
            s2c = s2(s2.Count - st)
            l2 = d2.OBytes(s2c)
            For ch As Integer = 1 To Math.Min(l1, l2)
                diff = d1.OBytes(s1c + ch).CompareTo(d2.OBytes(s2c + ch))
                If diff <> 0 Then Return diff
            Next
            diff = (l1.CompareTo(l2))
            If diff <> 0 Then Return diff
        Next

        Return (s1.Count.CompareTo(s2.Count))
    End Function

    Private Function GetSegStartList() As List(Of Integer)
        'Offsets of the length byte of each segment, leftmost segment first
        Dim sx As Integer = OffSet
        GetSegStartList = New List(Of Integer)
        While sx < OBytes.Length
            GetSegStartList.Add(sx)
            sx += OBytes(sx) + 1
        End While
    End Function

    ''' <summary>
    ''' Builds a new array with the labels in reverse order, each copied whole to its mirrored
    ''' place: 1 a 2 b c becomes 2 b c 1 a.
    ''' </summary>
    Friend Function ReverseSegments() As DomName
        Dim segLen As Integer
        ReverseSegments.OBytes = New Byte(OBytes.Length - OffSet - 1) {}

        Dim sp As Integer = OffSet
        Dim dp As Integer = OBytes.Length - OffSet
        While sp < OBytes.Length
            segLen = OBytes(sp) + 1
            Array.Copy(OBytes, sp, ReverseSegments.OBytes, dp - segLen, segLen)
            sp += segLen
            dp -= segLen
        End While
    End Function

    Friend Function MakeCanonicalKey(dropTopSegments As Integer) As DomName
        Dim segCt As Integer = Me.SegmentCount - dropTopSegments
        If segCt < 0 Then Throw New Exception("dropTopSegments > SegmentCount")

        Dim stpos As Integer = OffSet
        For i As Integer = 1 To segCt
            stpos += OBytes(stpos) + 1
        Next
        Dim setlen As Integer = stpos - OffSet
        MakeCanonicalKey.OBytes = New Byte(setlen - 1) {}
        Dim sp As Integer = OffSet
        Dim dp As Integer = setlen
        Dim segLen As Integer
        For i As Integer = 1 To segCt
            segLen = OBytes(sp) + 1
            Array.Copy(OBytes, sp, MakeCanonicalKey.OBytes, dp - segLen, segLen)
            sp += segLen
            dp -= segLen
        Next
    End Function

    ''' <summary>
    ''' Returns the rightmost lvl labels as a view sharing this array: Level(2) of a.b.example.com
    ''' is example.com and Level(0) an empty root view. Asking for more labels than the name has
    ''' throws.
    ''' </summary>
    Public Function Level(lvl As Integer) As DomName
        Dim mySegCt As Integer = SegmentCount()
        If lvl = mySegCt Then Return Me
        If lvl > mySegCt Then Throw New ArgumentException("Level > segment count", "lvl")
        Dim stpos As Integer = OffSet
        While mySegCt > lvl
            stpos += OBytes(stpos) + 1
            mySegCt -= 1
        End While
        Return New DomName With {.OBytes = OBytes, .OffSet = stpos}
    End Function

    ''' <summary>
    ''' Lists OffSet and every byte of the array, including bytes before OffSet that belong to a
    ''' longer name.
    ''' </summary>
    Public Function DebugOutput() As String
        If OBytes Is Nothing Then Return "[OffSet=" & OffSet & ",OBytes=Nothing]"
        Dim s As String = "[OffSet=" & OffSet & ",OBytes(" & OBytes.Length & ")="
        For i As Integer = 0 To OBytes.Length - 1
            s &= If(i > 0, ",", "") & OBytes(i).ToString
        Next
        Return s & "]"
    End Function

    ''' <summary>
    ''' current is a copy of this structure, so moving its OffSet never changes Me. "a.b" yields
    ''' a.b, b and an empty root view sharing the array: the segment count plus one names in all.
    ''' </summary>
    Public Iterator Function UpToRoot() As IEnumerable(Of DomName)
        'this name, then each parent up to the root
        Dim segCt As Integer = SegmentCount()
        Yield Me
        If segCt = 0 Then Return
        Dim current As DomName = Me
        Do
            segCt -= 1
            current.OffSet += OBytes(current.OffSet) + 1
            Yield current
        Loop Until segCt = 0
    End Function

    ''' <summary>
    ''' Yields nothing when the name has fewer than toSegCt labels. Otherwise it yields this name
    ''' and each shorter suffix down to the one with exactly toSegCt labels, both ends included.
    ''' </summary>
    Public Iterator Function UpToLevel(toSegCt As Integer) As IEnumerable(Of DomName)
        'this name, then each parent down to toSegCt segments
        Dim segCt As Integer = SegmentCount()
        If segCt < toSegCt Then Return
        Yield Me
        If segCt = toSegCt Then Return
        Dim current As DomName = Me
        Do
            segCt -= 1
            current.OffSet += OBytes(current.OffSet) + 1
            Yield current
        Loop Until segCt = toSegCt
    End Function
End Structure

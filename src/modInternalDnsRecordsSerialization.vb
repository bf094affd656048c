''' <summary>
''' Packs a sequence of DNS records into one compact byte array for database storage. Each record is
''' written as its name, its type and TTL as variable-length integers, its data behind a two-byte
''' length, and its comments as a length followed by UTF-8 bytes. The private packer implements
''' IDNSDataPacker, so each record's PackData writes into the same growing buffer. One
''' name-compression table is shared across all records in the blob.
''' </summary>
Module modInternalDnsRecordsSerialization
    ''' <summary>
    ''' The order of fields per record is the layout a reader of this blob must follow.
    ''' </summary>
    Public Function SerializeForDB(recs As IEnumerable(Of DNSRecord)) As Byte()
        Dim p As New DbRecordsPacker
        Dim ba As Byte()

        For Each rec In recs
            p.AppendDomain(rec.Name, True)
            p.AppendVZInt(rec.Type)
            p.AppendVZInt(rec.TTL)

            p.BeginRecData()
            rec.PackData(p)
            p.EndRecData()

            If String.IsNullOrEmpty(rec.Comments) Then
                ' A single zero byte is what AppendVZInt(0) would write, so a reader sees length
                ' 0.
                p.AppendByte(0) ' Comments length
            Else
                ba = Text.Encoding.UTF8.GetBytes(rec.Comments)
                p.AppendVZInt(ba.Length)
                p.AppendBytes(ba)
            End If
        Next

        Return p.ToBytes()
    End Function

    Private Class DbRecordsPacker
        Implements IDNSDataPacker

#Region "Data"
        ' Write - No check
        Private bytes(0 To 511) As Byte
        Private curPos As Integer = 0
        ''' <summary>
        ''' Maps each name suffix to the offset of its first occurrence in the buffer. Only offsets
        ''' below 16384 are stored, because a compression pointer has 14 bits.
        ''' </summary>
        Private ZipList As New Dictionary(Of DomName, Integer) ' Value is Position
#End Region

        ''' <summary>
        ''' Doubles the buffer until it fits. For example, a length of 512 with minSize 1500 grows
        ''' to 1024, then to 2048.
        ''' </summary>
        Friend Sub EnsureCapacity(minSize As Integer)
            If bytes.Length < minSize Then
                Dim wanted As Integer = bytes.Length * 2
                While wanted < minSize
                    wanted *= 2
                End While
                ReDim Preserve bytes(0 To wanted - 1)
            End If
        End Sub

        ''' <summary>
        ''' Reserves two bytes for the record-data length and remembers their position. EndRecData
        ''' fills them in big-endian, so 4 data bytes become 00 04. The single rdPos means calls
        ''' cannot nest. A length over 65535 makes CByte throw.
        ''' </summary>
        Friend Sub BeginRecData()
            rdPos = curPos
            Me.EnsureCapacity(curPos + 2)
            curPos += 2
        End Sub

        Friend Sub EndRecData()
            Dim l As Integer = curPos - rdPos - 2
            bytes(rdPos) = CByte(l >> 8)
            bytes(rdPos + 1) = CByte(l And 255)
        End Sub

        ''' <summary>
        ''' Little-endian base-128 encoding with seven bits per byte and the high bit set on every
        ''' byte except the last. For 300, the first byte is 44 Or 128 = 172 and the second is 2.
        ''' Zero is written as one 0 byte.
        ''' </summary>
        Public Sub AppendVZInt(v As Long)
            Do
                Dim b As Long = (v And 127)
                v >>= 7
                If v = 0 Then
                    Me.AppendByte(CByte(b))
                    Exit Sub
                Else
                    Me.AppendByte(CByte(b Or 128))
                End If
            Loop
        End Sub

        Public Function AppendBytes(ba() As Byte) As Boolean Implements IDNSDataPacker.AppendBytes
            Me.EnsureCapacity(curPos + ba.Length)
            ba.CopyTo(bytes, curPos)
            curPos += ba.Length
            Return True
        End Function

        Public Function AppendByteString(bs As ByteString) As Boolean Implements IDNSDataPacker.AppendByteString
            Me.EnsureCapacity(curPos + bs.Length)
            bs.CopyTo(bytes, curPos)
            curPos += bs.Length
            Return True
        End Function

        Public Function AppendByte(v As Byte) As Boolean Implements IDNSDataPacker.AppendByte
            Me.EnsureCapacity(curPos + 1)
            bytes(curPos) = v
            curPos += 1
            Return True
        End Function

        ''' <summary>
        ''' Walks the name's suffixes toward the root. The first suffix already in ZipList, when zip
        ''' is true, ends the name: the labels before it are copied, then a pointer 192+high, low is
        ''' written. For a 17-byte name whose 13-byte suffix sits at offset 40, zpLen is 6: four
        ''' label bytes, then 192, 40.
        ''' </summary>
        Public Function AppendDomain(dom As DomName, zip As Boolean) As Boolean Implements IDNSDataPacker.AppendDomain
            Dim domLen As Integer = dom.Length

            For Each smallDomain In dom.UpToRoot
                Dim zpPos As Integer

                If smallDomain.IsRoot Then
                    ' Root encountered

                    Me.EnsureCapacity(curPos + domLen)
                    dom.CopyBytesTo(bytes, curPos)
                    curPos += domLen
                    Return True
                ElseIf zip AndAlso ZipList.TryGetValue(smallDomain, zpPos) Then
                    ' Zipable entry encountered
                    Dim zpLen As Integer = domLen - smallDomain.Length + 2

                    Me.EnsureCapacity(curPos + zpLen)
                    If zpLen > 2 Then dom.CopyBytesTo(bytes, curPos, zpLen - 2)
                    bytes(curPos + zpLen - 2) = CByte(192 + (zpPos >> 8))
                    bytes(curPos + zpLen - 1) = CByte(zpPos And 255)
                    curPos += zpLen
                    Return True
                Else
                    ' This is where this suffix will start once the whole name is copied at
                    ' curPos, so later names can point to it.
                    zpPos = curPos + domLen - smallDomain.Length

                    ' Offsets of 16384 or more cannot be encoded. In that case an uncompressed
                    ' name is copied straight away, while a compressed one keeps looking for an
                    ' earlier suffix.
                    If zpPos < 16384 Then
                        If Not ZipList.ContainsKey(smallDomain) Then
                            ZipList.Add(smallDomain, zpPos)
                        End If
                    ElseIf Not zip Then
                        ' Can't zip any more, just copy

                        Me.EnsureCapacity(curPos + domLen)
                        dom.CopyBytesTo(bytes, curPos)
                        curPos += domLen
                        Return True
                    End If
                End If
            Next

            ' Reached only if the enumeration ends without yielding a root entry.
            Return False
        End Function

        Public Function AppendUInt16(value As UShort) As Boolean Implements IDNSDataPacker.AppendUInt16
            Me.EnsureCapacity(curPos + 2)
            bytes(curPos) = CByte(value >> 8)
            bytes(curPos + 1) = CByte(value And 255)
            curPos += 2
            Return True
        End Function

        ''' <summary>
        ''' Set by BeginRecData and read back by EndRecData.
        ''' </summary>
        Private rdPos As Integer

        ''' <summary>
        ''' Trims the buffer to the bytes actually written. With nothing written, the result is
        ''' empty.
        ''' </summary>
        Friend Function ToBytes() As Byte()
            Dim rv(0 To curPos - 1) As Byte
            Array.Copy(bytes, rv, curPos)
            Return rv
        End Function
    End Class
End Module

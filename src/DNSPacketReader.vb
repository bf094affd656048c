''' <summary>
''' Reads record data from Buf, from CurPos up to Length. Every read advances CurPos and throws
''' IndexOutOfRangeException if it would pass Length, so callers check Remaining first. Offsets,
''' including those of compression pointers, count from the start of Buf.
''' </summary>
Friend Class DNSPacketReader

  Private ReadOnly Buf As Byte()
  Private ReadOnly EndPos As Integer
  Friend CurPos As Integer

  Sub New(buf As Byte(), length As Integer, position As Integer)
    Me.Buf = buf
    Me.EndPos = length
    Me.CurPos = position
  End Sub

  Public Function Remaining() As Integer
    Return EndPos - CurPos
  End Function

  Private Sub CheckRead(count As Integer)
    If count < 0 OrElse CurPos + count > EndPos Then Throw New IndexOutOfRangeException("Read past the end of the data")
  End Sub

  Public Function ReadByte() As Byte
    CheckRead(1)
    Dim rv As Byte = Buf(CurPos)
    CurPos += 1
    Return rv
  End Function

  ''' <summary>
  ''' The byte offset bytes after CurPos; CurPos does not move.
  ''' </summary>
  Public Function PeekByte(offset As Integer) As Byte
    If offset < 0 OrElse CurPos + offset >= EndPos Then Throw New IndexOutOfRangeException("Read past the end of the data")
    Return Buf(CurPos + offset)
  End Function

  ''' <summary>
  ''' Unsigned big-endian.
  ''' </summary>
  Public Function ReadUInt16() As UInt16
    CheckRead(2)
    Dim rv As UInt16 = GetUInt16(Buf, CurPos)
    CurPos += 2
    Return rv
  End Function

  Public Function ReadBytes(count As Integer) As Byte()
    CheckRead(count)
    Dim rv As Byte() = SubBuf(Buf, CurPos, count)
    CurPos += count
    Return rv
  End Function

  Public Sub ReadBytesTo(toBuf As Byte(), toPos As Integer, count As Integer)
    CheckRead(count)
    Array.Copy(Buf, CurPos, toBuf, toPos, count)
    CurPos += count
  End Sub

  Public Function ReadByteString(count As Integer) As ByteString
    CheckRead(count)
    Dim rv As New ByteString(Buf, CurPos, count)
    CurPos += count
    Return rv
  End Function

  Public Sub Skip(count As Integer)
    CheckRead(count)
    CurPos += count
  End Sub

  ''' <summary>
  ''' Reads a name in wire format, lowercased as DomName.TryUnzip and TryParseMFString do. Without
  ''' allowCompression a pointer fails; with it, pointers may lead anywhere in Buf, but the name's
  ''' own bytes must end within Length. On failure name and CurPos are unchanged.
  ''' </summary>
  Public Function TryReadDomain(ByRef name As DomName, allowCompression As Boolean) As Boolean
    If CurPos >= EndPos Then Return False
    Dim p As Integer = CurPos
    If allowCompression Then
      Dim rv As DomName = Nothing
      If Not DomName.TryUnzip(Buf, New Dictionary(Of Integer, DomName), False, p, rv) Then Return False
      If p > EndPos Then Return False
      name = rv
      CurPos = p
      Return True
    End If

    ' Label bytes and their length bytes may total 255, the terminating zero not counted.
    Do
      If p >= EndPos Then Return False
      Dim lenByte As Integer = Buf(p)
      If lenByte = 0 Then Exit Do
      If lenByte > 63 Then Return False
      p += lenByte + 1
      If p - CurPos > 255 Then Return False
    Loop
    name = DomName.FromBytes(Buf, CurPos, p - CurPos + 1).ToLower()
    CurPos = p + 1
    Return True
  End Function

  ''' <summary>
  ''' Moves past a name within Length, as DomName.TrySkip does: a pointer ends the name and is not
  ''' followed. CurPos moves only on success.
  ''' </summary>
  Public Function TrySkipDomain() As Boolean
    Dim p As Integer = CurPos
    If Not DomName.TrySkip(Buf, EndPos, p) Then Return False
    CurPos = p
    Return True
  End Function

End Class

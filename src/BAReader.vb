''' <summary>
''' Sequential reader over a byte array that decodes what BABuilder writes: big-endian integers with
''' the top bit masked, seven-bit variable-length integers, length-prefixed UTF-8 strings and
''' counted lists. Each Read method reads at Pos and advances it by the bytes it used, so calls must
''' follow the order in which the data was written. Only EndOfBA, ReadToEnd and PeekToEnd consult
''' EndPos; the other reads are limited only by the array's own bounds.
''' </summary>
Friend Class BAReader

  Private Buf As Byte()
  Private Pos As Integer
  Private EndPos As Integer

  Sub New(ByVal buf As Byte())
    Me.Buf = buf
    Me.Pos = 0
    Me.EndPos = buf.Length
  End Sub

  Sub New(ByVal buf As Byte(), pos As Integer)
    Me.Buf = buf
    Me.Pos = pos
    Me.EndPos = buf.Length
  End Sub

  Sub New(ByVal buf As Byte(), pos As Integer, count As Integer)
    Me.Buf = buf
    Me.Pos = pos
    Me.EndPos = pos + count
  End Sub

  Public Function EndOfBA() As Boolean
    Return Pos >= EndPos
  End Function

  Public Function ReadDomName() As DomName
    Return DomName.FromBytes(Buf, Pos)
  End Function

  Public Function ReadInt32() As Integer
    ' Masks the top bit just as BABuilder.AppendNum(Integer) does, so the result is never
    ' negative.
    Dim rv As Integer = ((Buf(Pos) And &H7F) << 24) + (CInt(Buf(Pos + 1)) << 16) + (CInt(Buf(Pos + 2)) << 8) + Buf(Pos + 3)
    Pos += 4
    Return rv
  End Function

  Public Function ReadInt24() As Integer
    Dim rv As Integer = (CInt(Buf(Pos)) << 16) + (CInt(Buf(Pos + 1)) << 8) + Buf(Pos + 2)
    Pos += 3
    Return rv
  End Function

  Public Function ReadDouble() As Double
    ' BitConverter uses the machine's byte order, unlike the big-endian integer reads.
    Dim rv As Double = BitConverter.ToDouble(Buf, Pos)
    Pos += 8
    Return rv
  End Function

  Public Function ReadByte() As Byte
    Dim rv As Byte = Buf(Pos)
    Pos += 1
    Return rv
  End Function

  Public Function Read(ByVal count As Integer) As Byte()
    Dim rv(count - 1) As Byte
    Array.Copy(Buf, Pos, rv, 0, count)
    Pos += count
    Return rv
  End Function

  Public Function ReadToEnd() As Byte()
    Dim rv(EndPos - Pos - 1) As Byte
    Array.Copy(Buf, Pos, rv, 0, EndPos - Pos)
    Pos = EndPos
    Return rv
  End Function

  Public Function PeekToEnd() As Byte()
    Dim rv(EndPos - Pos - 1) As Byte
    Array.Copy(Buf, Pos, rv, 0, EndPos - Pos)
    Return rv
  End Function

  Public Function ReadString() As String
    Dim L As Integer = ReadVZInt()
    Dim rv As String
    If L = 0 Then
      rv = ""
    Else
      rv = System.Text.Encoding.UTF8.GetString(Buf, Pos, L)
    End If
    Pos += L
    Return rv
  End Function

  Public Function ReadVZInt() As Integer
    ' Inverse of BABuilder.AppendVZInt. Example: for AC 02, 2C is added to (ReadVZInt of 02, which
    ' is 2) shifted left 7, giving 44 + 256 = 300.
    Dim NextByte As Integer = Buf(Pos)
    Pos += 1
    If (NextByte And 128) = 0 Then
      Return NextByte
    End If
    Return (NextByte And 127) + (ReadVZInt() << 7)
  End Function

  Public Function ReadVZInt64() As Long
    Dim NextByte As Long = Buf(Pos)
    Pos += 1
    If (NextByte And 128L) = 0 Then
      Return NextByte
    End If
    Return (NextByte And 127L) + (ReadVZInt64() << 7)
  End Function

  Public Function ReadDateTime() As DateTime
    ' The value is a count of seconds added to a fixed base moment given in ticks; ReadDate uses
    ' the same base with days.
    Return New DateTime(630822816000000000L).AddSeconds(ReadVZInt())
  End Function

  Public Function ReadDate() As DateTime
    Return New DateTime(630822816000000000L).AddDays(ReadVZInt())
  End Function

  Public Function ReadBool() As Boolean
    Dim v As Boolean = Buf(Pos) > 0
    Pos += 1
    Return v
  End Function

  Public Sub ReadList(readItem As Action)
    ' Reads the item count, then calls readItem that many times; the callback gets no arguments
    ' and must read each item itself.
    Dim ItemCount As Integer = ReadVZInt()
    For I As Integer = 1 To ItemCount
      readItem()
    Next
  End Sub

End Class

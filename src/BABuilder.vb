''' <summary>
''' Growable byte buffer that collects raw bytes, big-endian integers, seven-bit variable-length
''' integers and length-prefixed UTF-8 strings, then returns them as an array or a ByteString. BA is
''' the backing array and Pos the logical length. Every append first calls EnsureCapacity with the
''' final size, copies the bytes in, then advances Pos, so bytes in BA past Pos are stale or zero.
''' Clear only resets Pos and keeps the array for reuse. The formats match BAReader: AppendVZInt and
''' AppendString pair with ReadVZInt and ReadString, and AppendNum(Integer) pairs with ReadInt32.
''' </summary>
Friend Class BABuilder

  Private BA As Byte()
  Private Pos As Integer

  Sub New()
    BA = New Byte(15) {}
  End Sub

  Sub New(InitSize As Integer)
    BA = New Byte(InitSize - 1) {}
  End Sub

  Sub Clear()
    Pos = 0
  End Sub

  Default Public Property Bytes(ByVal Index As Integer) As Byte 'like a string
    Get
      ' Reads at or past Pos return 0 instead of throwing, so stale bytes left in BA after Clear
      ' are never exposed.
      If Index >= Pos Then Return 0
      Return BA(Index)
    End Get
    Set(value As Byte)
      If Index >= Pos Then Throw New IndexOutOfRangeException()
      BA(Index) = value
    End Set
  End Property

  Sub Append(ByVal NewByte As Byte)
    EnsureCapacity(Pos + 1)
    BA(Pos) = NewByte
    Pos += 1
  End Sub

  Sub Append(FromBA As Byte())
    EnsureCapacity(Pos + FromBA.Length)
    FromBA.CopyTo(BA, Pos)
    Pos += FromBA.Length
  End Sub

  Sub Append(FromBA As Byte(), FromPos As Integer, Length As Integer)
    EnsureCapacity(Pos + Length)
    Array.Copy(FromBA, FromPos, BA, Pos, Length)
    Pos += Length
  End Sub

  Sub Append(FromBABuilder As BABuilder)
    Dim Length As Integer = FromBABuilder.Length
    EnsureCapacity(Pos + Length)
    FromBABuilder.CopyTo(BA, Pos)
    Pos += Length
  End Sub

  Sub Append(strm As System.IO.Stream, Optional chunkSize As Integer = 512)
    Dim tmpBuf(chunkSize - 1) As Byte
    While True
      Dim bytesRead As Integer = strm.Read(tmpBuf, 0, chunkSize)
      If bytesRead = 0 Then Exit While
      EnsureCapacity(Pos + bytesRead)
      Array.Copy(tmpBuf, 0, BA, Pos, bytesRead)
      Pos += bytesRead
    End While
  End Sub

  Public Sub AppendBool(ByVal v As Boolean)
    EnsureCapacity(Pos + 1)
    BA(Pos) = If(v, CByte(1), CByte(0))
    Pos += 1
  End Sub

  Public Sub AppendNum(ByVal value As UInt16) 'append unsigned int (2 bytes), network order
    EnsureCapacity(Pos + 2)
    BA(Pos) = value >> 8
    BA(Pos + 1) = value And &HFF
    Pos += 2
  End Sub

  Public Sub AppendNum(ByVal value As Integer) 'append signed int (4 bytes), network order
    EnsureCapacity(Pos + 4)
    ' Example: -1 is written as 7F FF FF FF, and ReadInt32 applies the same mask, so only values
    ' from 0 to Integer.MaxValue read back unchanged.
    BA(Pos) = (value >> 24) And &H7F 'remove sign bit
    BA(Pos + 1) = (value >> 16) And &HFF
    BA(Pos + 2) = (value >> 8) And &HFF
    BA(Pos + 3) = value And &HFF
    Pos += 4
  End Sub

  ''' <summary>
  ''' Writes seven bits per byte, lowest group first, with the high bit set on every byte but the
  ''' last. Example: 300 And 7F gives 2C and leaves v at 2, so AC is written; 2 then shifts to 0, so
  ''' 02 ends it: AC 02. Zero writes a single 00.
  ''' </summary>
  Sub AppendVZInt(ByVal v As Long)
    Do
      Dim nextLow As Long = v And &H7FL
      v = v >> 7
      If v = 0 Then
        Append(CByte(nextLow))
        Return
      End If
      Append(CByte(nextLow Or &H80L))
    Loop
  End Sub

  Sub AppendString(v As String)
    ' Nothing is written as one zero length byte, the same bytes as an empty string, so ReadString
    ' returns "" for both.
    If v Is Nothing Then
      Append(CByte(0))
      Return
    End If
    Dim encBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(v)
    AppendVZInt(encBytes.Length)
    Append(encBytes)
  End Sub

  Sub Pad(totalLength As Integer, padVal As Byte)
    If Pos >= totalLength Then Return
    EnsureCapacity(totalLength)
    For Ptr As Integer = Pos To totalLength - 1
      BA(Ptr) = padVal
    Next
    Pos = totalLength
  End Sub

  Sub EnsureCapacity(MinSize As Integer)
    If BA.Length >= MinSize Then Return

    ' Doubles from at least 1 until MinSize fits. Example: length 16 with MinSize 40 goes to 32,
    ' then 64.
    Dim NewSize As Integer = Math.Max(BA.Length, 1) * 2

    While NewSize < MinSize
      NewSize *= 2
    End While

    If Pos > 0 Then
      ReDim Preserve BA(NewSize - 1)
    Else
      BA = New Byte(NewSize - 1) {}
    End If
  End Sub

  ReadOnly Property Length() As Integer
    Get
      Return Pos 'not ba.length!
    End Get
  End Property

  Sub CopyTo(ToBA As Byte(), ToPos As Integer)
    Array.Copy(BA, 0, ToBA, ToPos, Pos)
  End Sub

  Function ToBytes() As Byte()
    ' When the array is exactly full, the internal array itself is returned, so later writes
    ' through the indexer also change the caller's array. Otherwise a trimmed copy is made.
    If Pos = BA.Length Then
      Return BA
    Else
      Dim OutBA(Pos - 1) As Byte
      Array.Copy(BA, OutBA, Pos)
      Return OutBA
    End If
  End Function

  Sub Append(bs As ByteString)
    EnsureCapacity(Pos + bs.Length)
    bs.CopyTo(BA, Pos)
    Pos += bs.Length
  End Sub

  Sub Append(bs As ByteString, index As Integer, length As Integer)
    EnsureCapacity(Pos + length)
    bs.CopySub(index, BA, Pos, length)
    Pos += length
  End Sub

  Function ToByteString() As ByteString
    Return New ByteString(BA, 0, Pos)
  End Function

End Class

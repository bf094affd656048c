''' <summary>
''' Value type wrapping a byte array with equality, ordering and hashing by content, so it can be
''' compared, sorted and hashed like a string of bytes. Every constructor and SubStr copies its
''' input into a new array, and ToBytes and GetBytes return copies, so later changes to a caller's
''' array do not alter the value. The big-endian integer reads mirror BufferExtensions. GetHashCode
''' uses the same mixing as GetHashCodeJH, so equal contents always hash alike.
''' </summary>
Public Structure ByteString
  Implements IComparable(Of ByteString)

  ''' <summary>
  ''' A default-constructed value leaves this as Nothing; Empty supplies a zero-length array
  ''' instead.
  ''' </summary>
  Private Data As Byte()

  Public Sub New(buf As Byte(), index As Integer, length As Integer)
    Me.Data = New Byte(length - 1) {}
    Array.Copy(buf, index, Me.Data, 0, length)
  End Sub

  Public Sub New(buf As Byte())
    Me.Data = New Byte(buf.Length - 1) {}
    buf.CopyTo(Me.Data, 0)
  End Sub

  Public Sub New(from As ByteString, index As Integer, length As Integer)
    Me.Data = New Byte(length - 1) {}
    Array.Copy(from.Data, index, Me.Data, 0, length)
  End Sub

  ''' <summary>
  ''' Like the ByteString() overload below, it sums the lengths to allocate once, then copies each
  ''' buffer in order.
  ''' </summary>
  Public Sub New(fromBuffers As Byte()())
    Dim totalLength As Integer = 0
    For I As Integer = 0 To fromBuffers.Length - 1
      totalLength += fromBuffers(I).Length
    Next
    Me.Data = New Byte(totalLength - 1) {}
    Dim pos As Integer = 0
    For I As Integer = 0 To fromBuffers.Length - 1
      fromBuffers(I).CopyTo(Me.Data, pos)
      pos += fromBuffers(I).Length
    Next
  End Sub

  Public Sub New(fromBuffers As ByteString())
    Dim totalLength As Integer = 0
    For I As Integer = 0 To fromBuffers.Length - 1
      totalLength += fromBuffers(I).Data.Length
    Next
    Me.Data = New Byte(totalLength - 1) {}
    Dim pos As Integer = 0
    For I As Integer = 0 To fromBuffers.Length - 1
      fromBuffers(I).Data.CopyTo(Me.Data, pos)
      pos += fromBuffers(I).Data.Length
    Next
  End Sub

  Public Shared ReadOnly Property Empty As ByteString
    Get
      Return New ByteString With {.Data = New Byte() {}}
    End Get
  End Property

  Public Function ToBytes() As Byte()
    Dim rv(Data.Length - 1) As Byte
    Data.CopyTo(rv, 0)
    Return rv
  End Function

  Public Function GetBytes(fromPos As Integer, count As Integer) As Byte()
    Dim rv(count - 1) As Byte
    Array.Copy(Data, fromPos, rv, 0, count)
    Return rv
  End Function

  Public Sub CopySub(fromIndex As Integer, toBuf As Byte(), toIndex As Integer, length As Integer)
    Array.Copy(Data, fromIndex, toBuf, toIndex, length)
  End Sub

  Public Sub CopyTo(toBuf As Byte(), toPos As Integer)
    Data.CopyTo(toBuf, toPos)
  End Sub

  Default Public ReadOnly Property Item(ByVal idx As Integer) As Byte
    Get
      Return Data(idx)
    End Get
  End Property

  Public ReadOnly Property Length As Integer
    Get
      Return Data.Length
    End Get
  End Property

  Public Function GetUInt16(ByVal idx As Integer) As UInt16
    ' Big-endian; GetUInt32 likewise reads the byte at idx as the most significant.
    Return (CType(CInt(Data(idx)) << 8, UShort) + Data(idx + 1))
  End Function

  Public Function GetUInt32(ByVal idx As Integer) As UInt32
    Return (CType(Data(idx), UInt32) << 24) + (CType(Data(idx + 1), UInt32) << 16) + (CType(Data(idx + 2), UInt32) << 8) + CType(Data(idx + 3), UInt32)
  End Function

  Friend Function GetUInt128(idx As Integer) As UInt128
    ' Reads four consecutive big-endian 32-bit values at idx, idx+4, idx+8 and idx+12, 16 bytes in
    ' all, and passes them to From4Parts in that order.
    Return UInt128.From4Parts(GetUInt32(idx), GetUInt32(idx + 4), GetUInt32(idx + 8), GetUInt32(idx + 12))
  End Function

  Public Function GetInt16(ByVal idx As Integer) As Int16
    ' The top bit of the first byte is masked, so results are never negative, matching
    ' BufferExtensions.GetInt16; GetInt32 does the same.
    Return (CType(Data(idx) And &H7FUS, Int16) << 8) + Data(idx + 1)
  End Function

  Public Function GetInt32(ByVal idx As Integer) As Int32
    Return ((Data(idx) And &H7F) << 24) + (CInt(Data(idx + 1)) << 16) + (CInt(Data(idx + 2)) << 8) + Data(idx + 3)
  End Function

  Public Overrides Function GetHashCode() As Integer
    Dim hash As UInt32 = 0
    For I As Integer = 0 To Data.Length - 1
      hash += Data(I)
      hash += hash << 10
      hash = hash Xor (hash >> 6)
    Next
    hash += (hash << 3)
    hash = hash Xor (hash >> 11)
    hash += (hash << 15)
    ' Same signed reinterpretation as GetHashCodeJH, so a ByteString and its byte array hash to
    ' the same value.
    Return If(hash < &H80000000L, CInt(hash), CInt(-(Integer.MaxValue - CInt(hash And &H7FFFFFFF)) - 1))
  End Function

  Public Function CompareTo(other As ByteString) As Integer Implements System.IComparable(Of ByteString).CompareTo
    ' Sharing one array means identical content, so the byte loop can be skipped.
    If Me.Data Is other.Data Then Return 0
    ' Lexicographic by unsigned byte, with a shorter prefix first, as in CompareDataTo; every
    ' comparison operator routes through here.
    For I As Integer = 0 To Math.Min(Data.Length, other.Data.Length) - 1
      Dim diff As Integer = Data(I).CompareTo(other.Data(I))
      If diff <> 0 Then Return diff
    Next
    Return Data.Length.CompareTo(other.Data.Length) 'longer wins
  End Function

  Public Shared Operator <(v1 As ByteString, v2 As ByteString) As Boolean
    Return v1.CompareTo(v2) < 0
  End Operator

  Public Shared Operator >(v1 As ByteString, v2 As ByteString) As Boolean
    Return v1.CompareTo(v2) > 0
  End Operator

  Public Shared Operator <=(v1 As ByteString, v2 As ByteString) As Boolean
    Return v1.CompareTo(v2) <= 0
  End Operator

  Public Shared Operator >=(v1 As ByteString, v2 As ByteString) As Boolean
    Return v1.CompareTo(v2) >= 0
  End Operator

  Public Shared Operator =(v1 As ByteString, v2 As ByteString) As Boolean 'string.opEqual
    ' Checks content equality: a shared array is a shortcut, then length, then every byte; <>
    ' negates this result.
    If Object.ReferenceEquals(v1.Data, v2.Data) Then Return True
    If v1.Data.Length <> v2.Data.Length Then Return False
    For I As Integer = 0 To v1.Data.Length - 1
      If v1.Data(I) <> v2.Data(I) Then Return False
    Next
    Return True
  End Operator

  Public Shared Operator <>(v1 As ByteString, v2 As ByteString) As Boolean
    Return Not v1 = v2
  End Operator

  Public Shared Operator &(v1 As ByteString, v2 As ByteString) As ByteString
    ' Builds a new array holding v1's bytes followed by v2's; neither operand changes.
    Dim newData As Byte() = New Byte(v1.Data.Length + v2.Data.Length - 1) {}
    v1.Data.CopyTo(newData, 0)
    v2.Data.CopyTo(newData, v1.Data.Length)
    Return New ByteString With {.Data = newData}
  End Operator

  Public Function ToHex(index As Integer, length As Integer) As String
    ' Two uppercase hex digits per byte over the given range, the same as BufferExtensions.ToHex.
    Dim sb(length * 2 - 1) As Char
    For I As Integer = 0 To length - 1
      Dim V As Byte = Data(index + I)
      sb(I << 1) = "0123456789ABCDEF"(V >> 4)
      sb((I << 1) + 1) = "0123456789ABCDEF"(V And 15)
    Next
    Return New String(sb)
  End Function


  Friend Function ToHex() As String
    Return ToHex(0, Data.Length)
  End Function

  Friend Function ToBase64() As String
    Return Convert.ToBase64String(Data)
  End Function

  Friend Function ToBase64(offset As Integer, length As Integer) As String
    Return Convert.ToBase64String(Data, offset, length)
  End Function

  Friend Shared Function FromBase64(x As String) As ByteString
    ' The decoded array is newly created, so it is wrapped without a further copy.
    Return New ByteString With {.Data = Convert.FromBase64String(x)}
  End Function

  Public Function SubStr(index As Integer, length As Integer) As ByteString
    Dim rv As New ByteString
    rv.Data = New Byte(length - 1) {}
    Array.Copy(Data, index, rv.Data, 0, length)
    Return rv
  End Function

  Public Function SubStr(index As Integer) As ByteString
    ' Takes everything from index to the end; an index equal to Length gives an empty value.
    Return SubStr(index, Data.Length - index)
  End Function

  Friend Function GetDomain(ByRef fromPos As Integer) As DomName
    Return DomName.FromBytes(Data, fromPos)
  End Function

  Friend Function TrySkipDomain(ByRef pos As Integer) As Boolean
    ' Passes the full data length to DomName.TrySkip as the limit.
    Return DomName.TrySkip(Data, Data.Length, pos)
  End Function

End Structure

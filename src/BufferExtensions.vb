''' <summary>
''' Byte-array helpers used by the buffer types: concatenation, comparison, hashing, hex text, and
''' big-endian integer reads and writes at a given index. They keep no state and check no bounds
''' beyond what array indexing does. The signed getters and setters clear the top bit of the most
''' significant byte, matching BABuilder.AppendNum and BAReader.ReadInt32, while the unsigned ones
''' keep every bit.
''' </summary>
Module BufferExtensions

  Friend Function ConcatArrays(Of T)(ParamArray arr As T()()) As T()
    ' Uses two passes: it sums the lengths to size the result once, then copies each array in
    ' argument order.
    Dim TotalLen As Integer = 0
    For ArrI As Integer = 0 To arr.Length - 1
      TotalLen += arr(ArrI).Length
    Next
    Dim rv(TotalLen - 1) As T
    Dim curLen As Integer = 0
    For ArrI As Integer = 0 To arr.Length - 1
      Array.Copy(arr(ArrI), 0, rv, curLen, arr(ArrI).Length)
      curLen += arr(ArrI).Length
    Next
    Return rv
  End Function

  ''' <summary>
  ''' вернет True, если данные буферов buf1 и buf2 совпадают побайтно.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function DataEquals(ByVal buf1 As Byte(), ByVal buf2 As Byte()) As Boolean
    If buf1.Length <> buf2.Length Then Return False
    For I As Integer = 0 To buf1.Length - 1
      If buf1(I) <> buf2(I) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' вернет UInt16, начиная с позиции index в буфере buf 
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function GetUInt16(ByVal buf As Byte(), ByVal index As Integer) As UInt16
    ' Big-endian: the byte at index is the high byte.
    Return CType(CInt(buf(index)) << 8, UInt16) Or CType(buf(index + 1), UInt16)
  End Function

  <Runtime.CompilerServices.Extension>
  Friend Function GetInt16(ByVal buf As Byte(), ByVal index As Integer) As Int16
    ' The top bit is masked off, so the result is between 0 and 32767; GetInt32 and GetInt64 do
    ' the same for their widths.
    Return CType(buf(index) And &H7F, Int16) << 8 Or CType(buf(index + 1), Int16)
  End Function

  <Runtime.CompilerServices.Extension>
  Friend Function GetUInt32(ByVal buf As Byte(), ByVal index As Integer) As UInt32
    Return CType(buf(index), UInt32) << 24 Or CType(buf(index + 1), UInt32) << 16 Or CType(buf(index + 2), UInt32) << 8 Or CType(buf(index + 3), UInt32)
  End Function

  <Runtime.CompilerServices.Extension>
  Friend Function GetInt32(ByVal buf As Byte(), ByVal index As Integer) As Int32
    Return CType(buf(index) And &H7F, Int32) << 24 Or CType(buf(index + 1), Int32) << 16 Or CType(buf(index + 2), Int32) << 8 Or CType(buf(index + 3), Int32)
  End Function

  <Runtime.CompilerServices.Extension>
  Friend Function GetInt64(ByVal buf As Byte(), ByVal index As Integer) As Int64
    Return CType(buf(index) And &H7FL, Int64) << 56 Or CType(buf(index + 1), Int64) << 48 Or CType(buf(index + 2), Int64) << 40 Or CType(buf(index + 3), Int64) << 32 Or CType(buf(index + 4), Int64) << 24 Or CType(buf(index + 5), Int64) << 16 Or CType(buf(index + 6), Int64) << 8 Or CType(buf(index + 7), Int64)
  End Function

  <Runtime.CompilerServices.Extension>
  Friend Sub SetInt(ByVal buf As Byte(), ByVal index As Integer, value As UInt16) 'Set network order Int16
    buf(index) = value >> 8
    buf(index + 1) = value And &HFF
  End Sub

  <Runtime.CompilerServices.Extension>
  Friend Sub SetInt(ByVal buf As Byte(), ByVal index As Integer, value As Int16)
    buf(index) = (value >> 8) And &H7F
    buf(index + 1) = value And &HFF
  End Sub

  <Runtime.CompilerServices.Extension>
  Friend Sub SetInt(ByVal buf As Byte(), ByVal index As Integer, value As UInt32)
    buf(index) = (value >> 24)
    buf(index + 1) = (value >> 16) And &HFFUI
    buf(index + 2) = (value >> 8) And &HFFUI
    buf(index + 3) = value And &HFFUI
  End Sub

  <Runtime.CompilerServices.Extension>
  Friend Sub SetInt(ByVal buf As Byte(), ByVal index As Integer, value As Int32)
    ' Clears the sign bit like BABuilder.AppendNum(Integer): -1 writes 7F FF FF FF.
    buf(index) = (value >> 24) And &H7F
    buf(index + 1) = (value >> 16) And &HFF
    buf(index + 2) = (value >> 8) And &HFF
    buf(index + 3) = value And &HFF
  End Sub

  <Runtime.CompilerServices.Extension>
  Friend Sub SetInt(ByVal buf As Byte(), ByVal index As Integer, value As Int64)
    buf(index) = (value >> 56) And &H7FL
    buf(index + 1) = (value >> 48) And &HFFL
    buf(index + 2) = (value >> 40) And &HFFL
    buf(index + 3) = (value >> 32) And &HFFL
    buf(index + 4) = (value >> 24) And &HFFL
    buf(index + 5) = (value >> 16) And &HFFL
    buf(index + 6) = (value >> 8) And &HFFL
    buf(index + 7) = value And &HFFL
  End Sub

  <Runtime.CompilerServices.Extension>
  Friend Function ToHex(ByVal buf As Byte(), ByVal index As Integer, ByVal length As Integer) As String
    ' Two uppercase hex digits per byte, high nibble first. Example: byte 3C yields "3C". A length
    ' of 0 returns an empty string.
    Dim sb(length * 2 - 1) As Char
    For I As Integer = 0 To length - 1
      Dim V As Byte = buf(index + I)
      sb(I << 1) = "0123456789ABCDEF"(V >> 4)
      sb((I << 1) + 1) = "0123456789ABCDEF"(V And 15)
    Next
    Return New String(sb)
  End Function

  <Runtime.CompilerServices.Extension>
  Friend Function ToHex(ByVal buf As Byte()) As String
    Return ToHex(buf, 0, buf.Length)
  End Function

  <Runtime.CompilerServices.Extension>
  Friend Function ToHexL(ByVal buf As Byte()) As String
    Return ToHex(buf, 0, buf.Length).ToLower
  End Function

  ''' <summary>
  ''' вернет 32-битный HashCode (Jenkins hash)
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function GetHashCodeJH(ByVal ba As Byte()) As Integer
    ' Per-byte add, shift and xor mixing, followed by three final steps that spread the bits, all
    ' in 32-bit unsigned arithmetic.
    Dim hash As UInt32 = 0
    For I As Integer = 0 To ba.Length - 1
      hash += ba(I)
      hash += (hash << 10)
      hash = hash Xor (hash >> 6)
    Next
    hash += (hash << 3)
    hash = hash Xor (hash >> 11)
    hash += (hash << 15)
    ' Reinterprets the 32-bit pattern as signed: values from &H80000000 up map to hash minus 2^32.
    ' Example: &HFFFFFFFF becomes -(Integer.MaxValue - &H7FFFFFFF) - 1 = -1.
    Return If(hash < &H80000000L, CInt(hash), CInt(-(Integer.MaxValue - CInt(hash And &H7FFFFFFF)) - 1))
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function CompareDataTo(buf As Byte(), other As Byte()) As Integer
    ' Compares unsigned bytes one by one, and the first differing byte decides. If one array is a
    ' prefix of the other, the shorter sorts first: {1,2} against {1,2,0} gives -1.
    For I As Integer = 0 To Math.Min(buf.Length, other.Length) - 1
      Dim diff As Integer = buf(I).CompareTo(other(I))
      If diff <> 0 Then Return diff
    Next
    Return buf.Length.CompareTo(other.Length) 'longer wins
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function SubBuf(buf As Byte(), Optional index As Integer = 0, Optional length As Integer = -1) As Byte()
    ' The default length of -1 means up to the end of buf.
    If length = -1 Then length = buf.Length - index
    Dim rv(length - 1) As Byte
    Array.Copy(buf, index, rv, 0, length)
    Return rv
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function Concat(ba As Byte(), buf As Byte()) As Byte()
    ' Always allocates a new array; neither input is changed.
    Dim rv(ba.Length + buf.Length - 1) As Byte
    ba.CopyTo(rv, 0)
    buf.CopyTo(rv, ba.Length)
    Return rv
  End Function

End Module

''' <summary>
''' 32-битный серийный номер зоны. При инкременте, автоматически обновляет дату (год+месяц+день)
''' </summary>
Friend Structure ZoneSerial
  Implements IComparable(Of ZoneSerial)

  ''' <summary>
  ''' Reads four bytes at fromPos as a big-endian unsigned value.
  ''' </summary>
  Public Shared Function FromByteString(fromBS As ByteString, Optional fromPos As Integer = 0) As ZoneSerial
    Return New ZoneSerial(fromBS.GetUInt32(fromPos))
  End Function

  Friend Sub New(v As UInt32)
    Me.val = v
  End Sub

  Friend Sub New(v As Integer)
    Me.val = CUInt(v)
  End Sub

  Friend ReadOnly val As UInt32

  Public Function Increment() As ZoneSerial
    Dim curDate As DateTime = Now
    ' Date-based base serial: the year, month and day digits followed by 01. Example: year Y,
    ' month 3, day 7 gives Y*1000000 + 30701.
    Dim newBaseSerial As ZoneSerial = New ZoneSerial(curDate.Year * 1000000 + curDate.Month * 10000 + curDate.Day * 100 + 1)
    ' Jumps to the date-based value only when it is later under CompareTo's wrap-around order.
    ' Otherwise it adds 1, and UInt32.MaxValue wraps to 1, skipping 0.
    If newBaseSerial > Me Then Return newBaseSerial
    Return New ZoneSerial(If(val = UInt32.MaxValue, 1UI, val + 1UI))
  End Function

  Public Shared Operator <(v1 As ZoneSerial, v2 As ZoneSerial) As Boolean
    Return v1.CompareTo(v2) < 0
  End Operator

  Public Shared Operator >(v1 As ZoneSerial, v2 As ZoneSerial) As Boolean
    Return v1.CompareTo(v2) > 0
  End Operator

  Public Shared Operator <=(v1 As ZoneSerial, v2 As ZoneSerial) As Boolean
    Return v1.CompareTo(v2) <= 0
  End Operator

  Public Shared Operator >=(v1 As ZoneSerial, v2 As ZoneSerial) As Boolean
    Return v1.CompareTo(v2) >= 0
  End Operator

  Public Shared Operator =(v1 As ZoneSerial, v2 As ZoneSerial) As Boolean
    Return v1.CompareTo(v2) = 0
  End Operator

  Public Shared Operator <>(v1 As ZoneSerial, v2 As ZoneSerial) As Boolean
    Return v1.CompareTo(v2) <> 0
  End Operator

  Public Function CompareTo(other As ZoneSerial) As Integer Implements System.IComparable(Of ZoneSerial).CompareTo
    ' Wrap-around order: the larger raw value counts as later only if the gap is below &H80000000;
    ' otherwise the smaller one is later. Example: 5 and &HFFFFFFF0 differ by &HFFFFFFEB, so 5
    ' compares greater. = and <> go through here, and two values are equal only when their raw
    ' values are identical.
    If val = other.val Then
      Return 0
    ElseIf val > other.val Then
      If val - other.val < &H80000000UI Then Return 1
      Return -1
    Else
      If other.val - val < &H80000000UI Then Return -1
      Return 1
    End If
  End Function

  Public Shared Narrowing Operator CType(v As UInt32) As ZoneSerial
    Return New ZoneSerial(v)
  End Operator

  Public Shared Narrowing Operator CType(v As ZoneSerial) As UInt32
    Return v.val
  End Operator

  Public Overrides Function ToString() As String
    Return val.ToString
  End Function

  Public Shared Operator &(s As String, zs As ZoneSerial) As String
    Return s + zs.val.ToString
  End Operator

  Public Sub CopyBytesTo(toBA As Byte(), Optional toPos As Integer = 0)
    ' Big-endian, most significant byte first; GetBytes produces the same four bytes and FromBytes
    ' reads them back.
    toBA(toPos) = val >> 24
    toBA(toPos + 1) = (val >> 16) And &HFFUI
    toBA(toPos + 2) = (val >> 8) And &HFFUI
    toBA(toPos + 3) = val And &HFFUI
  End Sub

  Public Function GetBytes() As Byte()
    Return New Byte() {val >> 24, (val >> 16) And &HFFUI, (val >> 8) And &HFFUI, val And &HFFUI}
  End Function

  Public Shared Function FromBytes(fromBA As Byte(), Optional fromPos As Integer = 0) As ZoneSerial
    Return New ZoneSerial(BufferExtensions.GetUInt32(fromBA, fromPos))
  End Function


End Structure

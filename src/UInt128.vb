''' <summary>
''' Holds a 128-bit unsigned value as four 32-bit parts, with Part1 most significant. It is filled
''' from 16 big-endian bytes and written back the same way, so CompareTo compares part by part from
''' Part1 down. Adding an Int32 adds to Part4 and carries one into each higher part whose sum passes
''' UInt32.MaxValue; for example, a Part4 of &amp;HFFFFFFFF plus 1 gives Part4 0 and raises Part3 by
''' one. MaskFirst zeroes the bits after the first maskLength and MaskLast sets them to one, so a
''' /64 leaves Parts 3 and 4 all zero or all ones.
''' </summary>
Structure UInt128
    Implements IComparable(Of UInt128)
    Private Part1 As UInt32
    Private Part2 As UInt32
    Private Part3 As UInt32
    Private Part4 As UInt32

    Public Overrides Function GetHashCode() As Integer
        Dim i As UInt32 = Part1 Xor Part2 Xor Part3 Xor Part4
        If i < &H80000000UI Then Return CInt(i)
        Return -(CInt(i) - Int32.MinValue)
    End Function

    Friend Shared Function From4Parts(ByVal p1 As UInt32, ByVal p2 As UInt32, ByVal p3 As UInt32, ByVal p4 As UInt32) As UInt128
        From4Parts.Part1 = p1
        From4Parts.Part2 = p2
        From4Parts.Part3 = p3
        From4Parts.Part4 = p4
    End Function
    Friend Shared Function FromBytes(ByVal ba() As Byte) As UInt128
        If ba.Length <> 16 Then Throw New ArgumentException("Length of byte array not 16")
        FromBytes.Part1 = (CType(ba(0), UInt32) << 24) Or (CType(ba(1), UInt32) << 16) Or (CType(ba(2), UInt32) << 8) Or CType(ba(3), UInt32)
        FromBytes.Part2 = (CType(ba(4), UInt32) << 24) Or (CType(ba(5), UInt32) << 16) Or (CType(ba(6), UInt32) << 8) Or CType(ba(7), UInt32)
        FromBytes.Part3 = (CType(ba(8), UInt32) << 24) Or (CType(ba(9), UInt32) << 16) Or (CType(ba(10), UInt32) << 8) Or CType(ba(11), UInt32)
        FromBytes.Part4 = (CType(ba(12), UInt32) << 24) Or (CType(ba(13), UInt32) << 16) Or (CType(ba(14), UInt32) << 8) Or CType(ba(15), UInt32)
    End Function
    Friend Function GetBytes() As Byte()
        Return {CByte(Part1 >> 24), CByte((Part1 >> 16) And &HFFUI), CByte((Part1 >> 8) And &HFFUI), CByte(Part1 And &HFFUI), _
                CByte(Part2 >> 24), CByte((Part2 >> 16) And &HFFUI), CByte((Part2 >> 8) And &HFFUI), CByte(Part2 And &HFFUI), _
                CByte(Part3 >> 24), CByte((Part3 >> 16) And &HFFUI), CByte((Part3 >> 8) And &HFFUI), CByte(Part3 And &HFFUI), _
                CByte(Part4 >> 24), CByte((Part4 >> 16) And &HFFUI), CByte((Part4 >> 8) And &HFFUI), CByte(Part4 And &HFFUI)}
    End Function
    Public Shared Operator =(ByVal a As UInt128, ByVal b As UInt128) As Boolean
        Return a.Part1 = b.Part1 AndAlso a.Part2 = b.Part2 AndAlso a.Part3 = b.Part3 AndAlso a.Part4 = b.Part4
    End Operator
    Public Shared Operator <>(ByVal a As UInt128, ByVal b As UInt128) As Boolean
        Return Not (a = b)
    End Operator
    Public Shared Operator +(ByVal a As UInt128, ByVal b As Int32) As UInt128
        Dim C As Int64, A1, A2, A3, A4 As UInt32
        A1 = a.Part1 : A2 = a.Part2 : A3 = a.Part3 : A4 = a.Part4
        C = CLng(A4) + b
        If C <= UInt32.MaxValue Then
            A4 = CType(C, UInt32)
            GoTo done
        End If
        A4 = CType(C - &H100000000, UInt32)

        C = CLng(A3) + 1
        If C <= UInt32.MaxValue Then
            A3 = CType(C, UInt32)
            GoTo done
        End If
        A3 = CType(C - &H100000000, UInt32)

        C = CLng(A2) + 1
        If C <= UInt32.MaxValue Then
            A2 = CType(C, UInt32)
            GoTo done
        End If
        A2 = CType(C - &H100000000, UInt32)

        C = CLng(A1) + 1
        If C > UInt32.MaxValue Then Throw New OverflowException
        A1 = CType(C, UInt32)

done:
        Return UInt128.From4Parts(A1, A2, A3, A4)
    End Operator

    Public Function MaskFirst(maskLength As Int32) As UInt128
        Select Case maskLength
            Case Is < 0 : Throw New ArgumentException
            Case 0 : Return UInt128.From4Parts(&H0UI, &H0UI, &H0UI, &H0UI)
            Case Is <= 32 : Return UInt128.From4Parts(Part1 And (UInt32.MaxValue << (32 - maskLength)), 0, 0, 0)
            Case Is <= 64 : Return UInt128.From4Parts(Part1, Part2 And (UInt32.MaxValue << (64 - maskLength)), 0, 0)
            Case Is <= 96 : Return UInt128.From4Parts(Part1, Part2, Part3 And (UInt32.MaxValue << (96 - maskLength)), 0)
            Case Is <= 128 : Return UInt128.From4Parts(Part1, Part2, Part3, Part4 And (UInt32.MaxValue << (128 - maskLength)))
            Case Else : Throw New ArgumentException
        End Select
    End Function
    Public Function MaskLast(ByVal maskLength As Int32) As UInt128
        Select Case maskLength
            Case Is < 0 : Throw New ArgumentException
            Case Is < 32 : Return UInt128.From4Parts(Part1 Or (UInt32.MaxValue >> maskLength), UInt32.MaxValue, UInt32.MaxValue, UInt32.MaxValue)
            Case Is < 64 : Return UInt128.From4Parts(Part1, Part2 Or (UInt32.MaxValue >> (maskLength - 32)), UInt32.MaxValue, UInt32.MaxValue)
            Case Is < 96 : Return UInt128.From4Parts(Part1, Part2, Part3 Or (UInt32.MaxValue >> (maskLength - 64)), UInt32.MaxValue)
            Case Is < 128 : Return UInt128.From4Parts(Part1, Part2, Part3, Part4 Or (UInt32.MaxValue >> (maskLength - 96)))
            Case 128 : Return Me
            Case Else : Throw New ArgumentException
        End Select
    End Function

    Public Function CompareTo(ByVal other As UInt128) As Integer Implements IComparable(Of UInt128).CompareTo
        Dim ret As Integer = Part1.CompareTo(other.Part1)
        If ret <> 0 Then Return ret
        ret = Part2.CompareTo(other.Part2)
        If ret <> 0 Then Return ret
        ret = Part3.CompareTo(other.Part3)
        If ret <> 0 Then Return ret
        Return Part4.CompareTo(other.Part4)
    End Function
End Structure

Imports System.Net
Imports System.Net.Sockets

<DebuggerDisplay("{_Debugger}")>
Class MyIPv4
    Inherits MyIPAddress
    Implements IComparable(Of MyIPv4), IEquatable(Of MyIPv4)
    Friend ReadOnly Data As UInt32
    ''' <summary>
    ''' Only this one address is stored as Loopback, but IsLoopback accepts the whole 127 block.
    ''' </summary>
    Public Shared Loopback As New MyIPv4(New Byte() {127, 0, 0, 1})
    Public Shared Any As New MyIPv4(&H0UI)
    Public Overrides Function GetHashCode() As Int32
        If Me.Data < &H80000000UI Then
            Return CInt(Me.Data)
        Else
            Return -(CInt(Me.Data) - Int32.MinValue)
        End If
    End Function

    Public Sub New(ByVal ba() As Byte)
        If ba.Length <> 4 Then Throw New ArgumentException("Length of byte array not 4")
        ' For example, {192, 168, 1, 10} becomes &HC0A8010A, with the first byte shifted into the
        ' top 8 bits.
        Me.Data = CType(ba(0), UInt32) << 24 Or CType(ba(1), UInt32) << 16 Or CType(ba(2), UInt32) << 8 Or ba(3)
    End Sub
    Public Sub New(ByVal d As UInt32)
        Me.Data = d
    End Sub
    Public Overrides Function GetBytes() As Byte()
        Return New Byte() {CType(Me.Data >> 24, Byte), CType((Me.Data >> 16) And &HFFUI, Byte), CType((Me.Data >> 8) And &HFFUI, Byte), CType((Me.Data) And &HFFUI, Byte)}
    End Function
    Public Overrides Function IsLoopback() As Boolean
        ' True for any 127.x.x.x, not just 127.0.0.1.
        Return (Me.Data And &HFF000000UI) = &H7F000000UI
    End Function
    Public Overrides Function IsAny() As Boolean
        Return Me.Data = 0UI
    End Function
    Public Overrides Function BitSize() As Byte
        Return 32
    End Function
    Public Overrides Function ToString() As String
        Return CByte(Me.Data >> 24) & "." & CByte((Me.Data >> 16) And &HFFUI) & "." & CByte((Me.Data >> 8) And &HFFUI) & "." & CByte(Me.Data And &HFFUI)
    End Function
    Public Shared Operator =(ByVal a As MyIPv4, ByVal b As MyIPv4) As Boolean
        Return a.Data = b.Data
    End Operator
    Public Shared Operator <>(ByVal a As MyIPv4, ByVal b As MyIPv4) As Boolean
        Return Not (a.Data = b.Data)
    End Operator
    Public Shared Operator <=(ByVal a As MyIPv4, ByVal b As MyIPv4) As Boolean
        Return a.Data <= b.Data
    End Operator
    Public Shared Operator >=(ByVal a As MyIPv4, ByVal b As MyIPv4) As Boolean
        Return a.Data >= b.Data
    End Operator
    Public Shared Operator +(ByVal a As MyIPv4, ByVal b As Int32) As MyIPv4
        Dim c As Int64
        c = CLng(a.Data) + b
        If c > UInt32.MaxValue Then Throw New OverflowException
        Return New MyIPv4(CType(c, UInt32))
    End Operator
    Public Overrides Function MaskFirst(ByVal maskLength As Int32) As MyIPAddress
        If maskLength < 0 Or maskLength > 32 Then Throw New ArgumentException
        If maskLength = 32 Then Return Me
        If maskLength = 0 Then Return New MyIPv4(0UI)
        Return New MyIPv4(Me.Data And (UInt32.MaxValue << (32 - maskLength)))
    End Function
    Public Overrides Function MaskLast(ByVal maskLength As Int32) As MyIPAddress
        If maskLength < 0 Or maskLength > 32 Then Throw New ArgumentException
        If maskLength = 32 Then Return Me
        Return New MyIPv4(Me.Data Or (UInt32.MaxValue >> maskLength))
    End Function
    Public Function CompareTo(ByVal other As MyIPv4) As Int32 Implements IComparable(Of MyIPv4).CompareTo
        Return Me.Data.CompareTo(other.Data)
    End Function
    Public Shared Function FromIPAddress(ByVal ip As IPAddress) As MyIPv4
        If ip.AddressFamily <> AddressFamily.InterNetwork Then Throw New ArgumentException("Not IPv4 address")
        Return New MyIPv4(ip.GetAddressBytes)
    End Function
    Public Overrides ReadOnly Property _Debugger As String
        Get
            Return Me.ToString
        End Get
    End Property
    ''' <summary>
    ''' Text that parses as an IPv6 address is refused, and toIP is left untouched on any failure.
    ''' </summary>
    Public Shared Function TryParse(ByVal s As String, ByRef toIP As MyIPv4) As Boolean
        If s Is Nothing Then Return False
        Dim ip As IPAddress = Nothing
        If Not IPAddress.TryParse(s, ip) Then Return False
        If ip.AddressFamily <> AddressFamily.InterNetwork Then Return False
        toIP = New MyIPv4(ip.GetAddressBytes)
        Return True
    End Function
    Public Shared Function Parse(ByVal s As String) As MyIPv4
        Dim toIP As MyIPv4 = Nothing
        If Not TryParse(s, toIP) Then Throw New ArgumentException
        Return toIP
    End Function
    Public Overloads Function Equals(ByVal other As MyIPv4) As Boolean Implements IEquatable(Of MyIPv4).Equals
        Return Me.Data = other.Data
    End Function

End Class

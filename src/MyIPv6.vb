''' <summary>
''' Represents an IPv6 address as a UInt128 built from the 16 bytes of IPAddress.GetAddressBytes,
''' with the first byte most significant, so ordering follows the numeric address. Prefix masking
''' and the + offset are passed to UInt128, with MaskFirst and MaskLast giving the lowest and
''' highest address of a prefix. Parsing goes through IPAddress and accepts only InterNetworkV6
''' results, so IPv4 text is refused; ToString formats via ToIPAddress. Loopback is ::1 and Any is
''' ::, and IsLoopback matches ::1 alone.
''' </summary>
<DebuggerDisplay("{_Debugger}")>
Class MyIPv6
    Inherits MyIPAddress
    Implements IComparable(Of MyIPv6), IEquatable(Of MyIPv6)
    Friend ReadOnly Data As UInt128

    Public Shared Loopback As New MyIPv6(&H0UI, &H0UI, &H0UI, &H1UI)
    Public Shared Any As New MyIPv6(&H0UI, &H0UI, &H0UI, &H0UI)

    Private Shared LoopBackValue As UInt128 = UInt128.From4Parts(&H0UI, &H0UI, &H0UI, &H1UI)
    Public Overrides Function GetHashCode() As Integer
        Return Data.GetHashCode
    End Function

    Public Sub New(ByVal ba() As Byte)
        Me.Data = UInt128.FromBytes(ba)
    End Sub
    Public Sub New(ByVal d As UInt128)
        Me.Data = d
    End Sub
    Public Sub New(ByVal p1 As UInt32, ByVal p2 As UInt32, ByVal p3 As UInt32, ByVal p4 As UInt32)
        Me.Data = UInt128.From4Parts(p1, p2, p3, p4)
    End Sub
    Public Overrides Function BitSize() As Byte
        Return 128
    End Function
    Public Overrides Function IsLoopback() As Boolean
        Return Me.Data = LoopBackValue
    End Function
    Public Overrides Function IsAny() As Boolean
        Return Me.Data = Any.Data
    End Function
    Public Overrides Function GetBytes() As Byte()
        Return Me.Data.GetBytes
    End Function
    Public Overrides Function ToString() As String
        Return Me.ToIPAddress.ToString
    End Function

    Public Shared Operator =(ByVal a As MyIPv6, ByVal b As MyIPv6) As Boolean
        Return a.Data = b.Data
    End Operator
    Public Shared Operator <>(ByVal a As MyIPv6, ByVal b As MyIPv6) As Boolean
        Return Not (a.Data = b.Data)
    End Operator
    Public Shared Operator +(ByVal a As MyIPv6, ByVal b As Int32) As MyIPv6
        Return New MyIPv6(a.Data + b)
    End Operator
    Public Overrides Function MaskFirst(maskLength As Int32) As MyIPAddress
        Return New MyIPv6(Me.Data.MaskFirst(maskLength))
    End Function
    Public Overrides Function MaskLast(maskLength As Int32) As MyIPAddress
        Return New MyIPv6(Me.Data.MaskLast(maskLength))
    End Function
    Public Function CompareTo(ByVal other As MyIPv6) As Int32 Implements IComparable(Of MyIPv6).CompareTo
        Return Me.Data.CompareTo(other.Data)
    End Function
    Public Shared Function FromIPAddress(ip As System.Net.IPAddress) As MyIPv6
        If ip.AddressFamily <> Net.Sockets.AddressFamily.InterNetworkV6 Then Throw New ArgumentException("Not IPv6 address")
        Return New MyIPv6(ip.GetAddressBytes)
    End Function

    Public Overrides ReadOnly Property _Debugger As String
        Get
            Return Me.ToString
        End Get
    End Property
    Public Shared Function TryParse(ByVal s As String, ByRef toIP As MyIPv6) As Boolean
        If s Is Nothing Then Return False
        Dim ip As Net.IPAddress = Nothing
        If Not Net.IPAddress.TryParse(s, ip) Then Return False
        If ip.AddressFamily <> Net.Sockets.AddressFamily.InterNetworkV6 Then Return False
        toIP = New MyIPv6(ip.GetAddressBytes)
        Return True
    End Function
    Public Shared Function Parse(ByVal s As String) As MyIPv6
        Dim toIP As MyIPv6 = Nothing
        If Not TryParse(s, toIP) Then Throw New ArgumentException
        Return toIP
    End Function
    Public Overloads Function Equals(ByVal other As MyIPv6) As Boolean Implements IEquatable(Of MyIPv6).Equals
        Return Me.Data = other.Data
    End Function
End Class

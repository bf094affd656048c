''' <summary>
''' Builds one list from space-separated CIDR blocks and dash ranges, overlapping and out of order,
''' over IPv4 and IPv6, then checks addresses just inside and just outside them.
''' </summary>
Public Class IPRangeListTests
    <Fact>
    Public Sub ContainsFindsAddressesInOverlappingAndUnsortedRanges()
        Dim l = IPRangeList.FromString("192.0.2.0/24 10.1.0.0/16 10.0.0.0/8 2001:db8::/32 198.51.100.10-198.51.100.20 198.51.100.15-198.51.100.30")
        For Each ip In {"10.200.0.1", "10.1.2.3", "192.0.2.255", "198.51.100.25", "2001:db8::1"}
            Assert.True(l.Contains(MyIPAddress.Parse(ip)), ip)
        Next
        For Each ip In {"11.0.0.0", "192.0.3.0", "198.51.100.31", "2001:db9::"}
            Assert.False(l.Contains(MyIPAddress.Parse(ip)), ip)
        Next
    End Sub
End Class

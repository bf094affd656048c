''' <summary>
''' Checks the parsers for TTL text with unit letters, record type names, hex byte strings, and
''' reverse-lookup zone names turned back into subnets.
''' </summary>
Public Class DNSUtilTests
    <Fact>
    Public Sub TtlsTypesHexAndReverseZoneNamesParse()
        Dim ttl As Integer
        ' Units add up: 1h30m is 3600 + 1800 = 5400 seconds, and a plain number is taken as
        ' seconds.
        Assert.True(DNSUtil.TryParseTTL("1h30m", ttl)) : Assert.Equal(5400, ttl)
        Assert.True(DNSUtil.TryParseTTL("2W1d10S", ttl)) : Assert.Equal(14 * 86400 + 86400 + 10, ttl)
        Assert.True(DNSUtil.TryParseTTL("300", ttl)) : Assert.Equal(300, ttl)
        ' A trailing number with no unit, or an unknown unit letter, fails the whole text.
        Assert.False(DNSUtil.TryParseTTL("1h30", ttl))
        Assert.False(DNSUtil.TryParseTTL("5x", ttl))

        Dim t As DNSUtil.DNSRecType
        Assert.True(DNSUtil.TryParseRecType("aaaa", t)) : Assert.Equal(DNSUtil.DNSRecType.AAAA, t)
        Assert.True(DNSUtil.TryParseRecType("type99", t)) : Assert.Equal(DNSUtil.DNSRecType.SPF, t)
        Assert.True(DNSUtil.TryParseRecType("TYPE65000", t)) : Assert.Equal("TYPE65000", DNSUtil.RecTypeName(t))
        Assert.False(DNSUtil.TryParseRecType("NOPE", t))

        Dim ba As Byte() = Nothing
        Assert.True(DNSUtil.TryParseHex("0x0A0bFf", ba)) : Assert.Equal(New Byte() {10, 11, 255}, ba)
        Assert.False(DNSUtil.TryParseHex("ABC", ba))

        Assert.Equal("192.0.2.0/24", DNSUtil.ReverseSubnetFromZoneName(DomName.Parse("2.0.192.in-addr.arpa")).ToString())
        Assert.Equal("10.0.0.0/8", DNSUtil.ReverseSubnetFromZoneName(DomName.Parse("10.IN-ADDR.ARPA")).ToString())
        ' IPv6 reverse zones hold one hex digit per label, so eight labels give a /32 prefix.
        Assert.Equal("2001:db8::/32", DNSUtil.ReverseSubnetFromZoneName(DomName.Parse("8.b.d.0.1.0.0.2.ip6.arpa")).ToString())
        Assert.Null(DNSUtil.ReverseSubnetFromZoneName(DomName.Parse("example.com")))
    End Sub
End Class

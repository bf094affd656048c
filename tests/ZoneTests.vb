Imports System.Web.Script.Serialization

Public Class ZoneTests
    Private Class BlobRecord
        Friend Name As DomName, Type As DNSUtil.DNSRecType, TTL As Integer, Data As Byte(), Comments As String
    End Class

    ''' <summary>
    ''' Reads a variable-length integer seven bits per byte, lowest group first, stopping after the
    ''' first byte below 128; for example, bytes 0x90 then 0x03 give 16 + (3 &lt;&lt; 7) = 400.
    ''' </summary>
    Private Shared Function ReadVZInt(rdr As DNSPacketReader) As Long
        Dim v As Long, shift As Integer, b As Byte
        Do
            b = rdr.ReadByte()
            v = v Or (CLng(b And 127) << shift)
            shift += 7
        Loop While b >= 128
        Return v
    End Function

    ''' <summary>
    ''' Reads a recorddata blob as modInternalDnsRecordsSerialization writes it. The packer
    ''' compresses owner names and the names in SOA, MINFO, MX and the NS-like types; those are
    ''' expanded here, so Data is the record's uncompressed data.
    ''' </summary>
    Private Shared Function DecodeBlob(blob As Byte()) As List(Of BlobRecord)
        ' Records follow each other to the end of the blob, so the loop reads whole records until
        ' the reader has no bytes left.
        Dim rdr As New DNSPacketReader(blob, blob.Length, 0), res As New List(Of BlobRecord)
        While rdr.Remaining > 0
            Dim r As New BlobRecord
            ' A name that fails to read fails the test at once, instead of leaving a partly filled
            ' record.
            Assert.True(rdr.TryReadDomain(r.Name, True))
            r.Type = CType(ReadVZInt(rdr), DNSUtil.DNSRecType)
            r.TTL = CInt(ReadVZInt(rdr))
            ' VB evaluates operands left to right, so ReadUInt16 has already moved past the length
            ' field when CurPos is added; a length of 10 read ending at position 40 gives rdEnd
            ' 50.
            Dim rdEnd = rdr.ReadUInt16() + rdr.CurPos
            Dim data As New List(Of Byte), names = 0
            ' Only these types carry names inside their data; MX copies its two-byte preference
            ' before its single name, and every other type is copied raw.
            Select Case r.Type
                Case DNSUtil.DNSRecType.SOA, DNSUtil.DNSRecType.MINFO : names = 2
                Case DNSUtil.DNSRecType.MX : data.AddRange(rdr.ReadBytes(2)) : names = 1
                Case DNSUtil.DNSRecType.NS, DNSUtil.DNSRecType.MD, DNSUtil.DNSRecType.MF, DNSUtil.DNSRecType.CNAME,
                     DNSUtil.DNSRecType.MB, DNSUtil.DNSRecType.MG, DNSUtil.DNSRecType.MR, DNSUtil.DNSRecType.PTR : names = 1
            End Select
            ' Each name is appended in its expanded form from GetBytes, so Data matches the
            ' uncompressed data the master file reader produces.
            For i = 1 To names
                Dim n As DomName
                Assert.True(rdr.TryReadDomain(n, True))
                data.AddRange(n.GetBytes())
            Next
            ' Whatever is left up to rdEnd is taken unchanged, such as the SOA's counters after
            ' its two names.
            data.AddRange(rdr.ReadBytes(rdEnd - rdr.CurPos))
            r.Data = data.ToArray()
            ' Comments are stored after the data, outside its length, as a variable-length byte
            ' count followed by UTF-8 text.
            r.Comments = Text.Encoding.UTF8.GetString(rdr.ReadBytes(CInt(ReadVZInt(rdr))))
            res.Add(r)
        End While
        Return res
    End Function

    <Fact>
    Public Sub EveryRecordOfTheZoneFilesIsInTheDatabase()
        Dim dir = UpgradedSample()
        ' The record counts are checked against the parsed file first, so a change in the master
        ' file reader shows apart from a missing stored record.
        For Each z In {New With {.Name = "example.com", .Serial = 2024011501L, .Count = 57},
                       New With {.Name = "2.0.192.in-addr.arpa", .Serial = 2024011502L, .Count = 7}}
            ' Single fails unless each zone has exactly one zonerecords row.
            Dim row = Query(dir, "SELECT serial, recorddata FROM zonerecords JOIN zone ON zone.id = zoneid WHERE name = '" & z.Name & "'").Single()
            Assert.Equal(z.Serial, CLng(row(0)))
            Dim stored = DecodeBlob(DirectCast(row(1), Byte()))
            Dim inFile = MasterFile.Parse(IO.File.ReadAllText(IO.Path.Combine(SampleFolder, "ZoneFiles", z.Name & ".zone")), DomName.Parse(z.Name)).ToList()
            Assert.Equal(z.Count, inFile.Count)
            Assert.Equal(inFile.Count, stored.Count)
            For Each r In inFile
                ' Assert.Single also fails if a stored record matches twice, so duplicates are
                ' caught as well as losses.
                Assert.Single(stored, Function(s) s.Name = r.Name AndAlso s.Type = r.Type AndAlso s.TTL = r.TTL AndAlso
                                                  s.Data.SequenceEqual(r.GetDataCanonical()) AndAlso s.Comments = r.Comments)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ZoneRowsCarryTheZoneListEntriesAndTheFileHeaders()
        ' ToDictionary throws if two zone rows share a name.
        Dim rows = Query(UpgradedSample(), "SELECT name, settings, lastrefresh FROM zone ORDER BY id").ToDictionary(Function(r) CStr(r(0)))
        ' deleted.example's entry does not start with 0, so it is skipped although its file loads.
        Assert.Equal(New String() {"example.com", "2.0.192.in-addr.arpa", "example.org"}, rows.Keys)
        Dim js As New JavaScriptSerializer
        ' Parsing the stored text and serializing it again makes the comparison ignore how the
        ' program spaced or escaped its JSON.
        Assert.Equal("{""Type"":""Primary"",""DefaultTTL"":7200,""AllowUpdate"":{""Match"":""Some"",""Items"":[""192.0.2.10"",""10.0.0.0/8""]},""NotifyNS"":false," &
                     """AlsoNotify"":[""192.0.2.2"",""198.51.100.7""],""DNSSECKeyFile"":""example.com.keys"",""Group"":3,""AllowZT"":{""Match"":""Some"",""Items"":[""192.0.2.2"",""198.51.100.0/24""]}," &
                     """AllowZTKeys"":[{""Name"":""xfr-key.example.com"",""Algorithm"":""HMAC-SHA256"",""Secret"":""M4A/9K2hwLAEid/fEnD9V/9MmsnpX0EtlXdIF9A4Tif=""}]," &
                     """Comments"":""example.com - primary zone for the upgrader tests\r\nholds every record type the master file reader knows\r\nlegacy and rarely used types""}",
                     js.Serialize(js.DeserializeObject(CStr(rows("example.com")(1)))))
        Assert.Equal(New Date(2024, 1, 15, 10, 0, 0), CDate(rows("example.com")(2)))
        Dim rev = DirectCast(js.DeserializeObject(CStr(rows("2.0.192.in-addr.arpa")(1))), Dictionary(Of String, Object))
        Assert.Equal("192.0.2.0/24", rev("ReverseSN"))
        Assert.Equal(True, rev("Suspended"))
        Assert.Equal(86400, rev("DefaultTTL"))
        ' A zone with no refresh time has a NULL lastrefresh.
        Assert.Equal(DBNull.Value, rows("2.0.192.in-addr.arpa")(2))
        ' A secondary zone is kept without a zone file, and gets no zonerecords row.
        Assert.Equal("{""Type"":""Secondary"",""PrimaryIP"":""192.0.2.53"",""Group"":1}", CStr(rows("example.org")(1)))
        Assert.Equal(New Date(2024, 1, 16, 8, 30, 0), CDate(rows("example.org")(2)))
        Assert.Empty(Query(UpgradedSample(), "SELECT * FROM zonerecords WHERE zoneid = (SELECT id FROM zone WHERE name = 'example.org')"))
    End Sub

    ''' <summary>
    ''' Each record of the sample zones, written back as master-file text and as RFC 3597 generic
    ''' data after the zone's SOA, parses to the same record.
    ''' </summary>
    <Fact>
    Public Sub EveryRecordReadsBackFromItsTextAndFromGenericData()
        ' Both sample zones are checked, each against its own SOA.
        For Each zone In {"example.com", "2.0.192.in-addr.arpa"}
            Dim zoneName = DomName.Parse(zone)
            Dim recs = MasterFile.Parse(IO.File.ReadAllText(IO.Path.Combine(SampleFolder, "ZoneFiles", zone & ".zone")), zoneName).ToList()
            Dim soa = recs.Single(Function(r) r.Type = DNSUtil.DNSRecType.SOA)
            ' Every record other than the SOA is parsed after this SOA line, with the SOA's data
            ' written back through DataToMF.
            Dim soaLine = zone & ". 3600 IN SOA " & soa.DataToMF() & vbLf
            For Each r In recs
                Dim head = r.Name.ToString(False) & ". " & r.TTL & " IN " & DNSUtil.RecTypeName(r.Type) & " "
                Dim data = r.GetDataCanonical()
                ' The second form is the generic one, for example "\# 4 C0000201" for a four-byte
                ' record.
                For Each line In {head & r.DataToMF(), head & "\# " & data.Length & " " & data.ToHex()}
                    ' The filter keeps only records with the same name and type, so the prepended
                    ' SOA does not count; the SOA itself is parsed alone to avoid a second copy.
                    Dim back = MasterFile.Parse(If(r Is soa, "", soaLine) & line, zoneName).Where(Function(b) b.Name = r.Name AndAlso b.Type = r.Type)
                    Assert.True(back.Count() = 1, line)
                    Assert.Equal(data, back.Single().GetDataCanonical())
                    ' Both text forms must also render back to the same master-file text as the
                    ' original.
                    Assert.Equal(r.DataToMF(), back.Single().DataToMF())
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Zone file lines the sample lacks: a SIG in generic data, base64 and type lists split or
    ''' repeated over fields, malformed lines that are skipped, and an ACL header covering all.
    ''' </summary>
    <Fact>
    Public Sub SplitRepeatedAndMalformedZoneFileLinesParse()
        Dim zoneName = DomName.Parse("example.com")
        ' The helper puts a SOA in front of the lines and then drops every SOA from the result,
        ' leaving only the lines under test.
        Dim parse = Function(lines As String) MasterFile.Parse("@ 3600 IN SOA ns1 host 1 3600 600 86400 300" & vbLf & lines, zoneName).
                        Where(Function(r) r.Type <> DNSUtil.DNSRecType.SOA).ToList()
        ' The 18-byte header, then the signer's name and the signature.
        Dim sig = "\# 34 0001050200000E1065A4E7C0659BAD401234076578616D706C6503636F6D00AABBCC"
        ' Case is ignored because the hex digits may be written back in either case.
        Assert.Equal(sig, parse("a SIG " & sig).Single().DataToMF(), ignoreCase:=True)
        ' Base64 split over two fields must give the same data as the unsplit form.
        Assert.Equal(parse("b CERT PGP 0 8 AAECAwQFBgcICQ==").Single().GetDataCanonical(), parse("b CERT PGP 0 8 AAECAwQF BgcICQ==").Single().GetDataCanonical())
        ' A type named twice in the list must give the same data as a list naming it once.
        Assert.Equal(parse("c NSEC d A MX AAAA").Single().GetDataCanonical(), parse("c NSEC d A MX A AAAA").Single().GetDataCanonical())
        ' A one-character hashed name and an HTTPS target with a bad label length are skipped.
        Assert.Equal(DNSUtil.DNSRecType.A, parse("e NSEC3 1 0 1 AB 0 A" & vbLf & "f HTTPS \# 6 000140000000" & vbLf & "g A 192.0.2.1").Single().Type)

        Dim settings As New ZoneSettings(zoneName)
        settings.ParseRetroMFHeaders(";$AllowZT 0.0.0.0/0")
        Assert.True(settings.AllowZT.AllIn)
    End Sub
End Class

Module DNSUtil

  ''' <summary>
  ''' Record type numbers as on the wire (IANA), 16 bits. ALIAS has no IANA number and uses one
  ''' from the private-use range 65280 to 65534.
  ''' </summary>
  Friend Enum DNSRecType As UShort
    A = 1
    NS = 2
    MD = 3
    MF = 4
    CNAME = 5
    SOA = 6
    MB = 7
    MG = 8
    MR = 9
    NULL = 10
    PTR = 12
    HINFO = 13
    MINFO = 14
    MX = 15
    TXT = 16
    RP = 17
    AFSDB = 18
    X25 = 19
    ISDN = 20
    RT = 21
    NSAP = 22
    SIG = 24
    PX = 26
    AAAA = 28
    LOC = 29
    NXT = 30
    SRV = 33
    ATMA = 34
    NAPTR = 35
    CERT = 37
    A6 = 38
    DNAME = 39
    OPT = 41
    DS = 43
    RRSIG = 46
    NSEC = 47
    DNSKEY = 48
    DHCID = 49
    NSEC3 = 50
    NSEC3PARAM = 51
    TLSA = 52
    SVCB = 64
    HTTPS = 65
    SPF = 99
    CAA = 257
    DLV = 32769
    [ALIAS] = 65280
  End Enum

  ''' <summary>
  ''' The mnemonic, or TYPEnnn for a number without one (RFC 3597), e.g. 99 gives "SPF" and 250
  ''' gives "TYPE250".
  ''' </summary>
  Friend Function RecTypeName(recType As DNSRecType) As String
    If [Enum].IsDefined(GetType(DNSRecType), recType) Then Return recType.ToString()
    Return "TYPE" & CUShort(recType).ToString(Globalization.CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' Reads a mnemonic in any case or the TYPEnnn form; bare numbers are not accepted. recType is
  ''' set only on success.
  ''' </summary>
  Friend Function TryParseRecType(s As String, ByRef recType As DNSRecType) As Boolean
    If String.IsNullOrEmpty(s) Then Return False
    For Each n As String In [Enum].GetNames(GetType(DNSRecType))
      If String.Equals(n, s, StringComparison.OrdinalIgnoreCase) Then
        recType = DirectCast([Enum].Parse(GetType(DNSRecType), n), DNSRecType)
        Return True
      End If
    Next
    Dim v As UShort
    If s.Length > 4 AndAlso s.StartsWith("TYPE", StringComparison.OrdinalIgnoreCase) AndAlso
      UShort.TryParse(s.Substring(4), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, v) Then
      recType = CType(v, DNSRecType)
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Two hex digits per byte, either case, with an optional leading "0x" as DNSRec_NSAP writes.
  ''' An empty string gives an empty array; an odd digit count or any other character fails.
  ''' </summary>
  Friend Function TryParseHex(s As String, ByRef result As Byte()) As Boolean
    If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(2)
    If (s.Length And 1) = 1 Then Return False
    Dim rv(s.Length \ 2 - 1) As Byte
    For i As Integer = 0 To rv.Length - 1
      Dim hi As Integer = HexDigit(s(i * 2))
      Dim lo As Integer = HexDigit(s(i * 2 + 1))
      If hi < 0 OrElse lo < 0 Then Return False
      rv(i) = CByte(hi * 16 + lo)
    Next
    result = rv
    Return True
  End Function

  Private Function HexDigit(c As Char) As Integer
    Select Case c
      Case "0"c To "9"c : Return AscW(c) - 48
      Case "a"c To "f"c : Return AscW(c) - 87
      Case "A"c To "F"c : Return AscW(c) - 55
      Case Else : Return -1
    End Select
  End Function

  ''' <summary>
  ''' Plain seconds ("3600"), or numbers each followed by a unit s, m, h, d or w in any case
  ''' ("1h30m" gives 5400). Fails on anything else and on totals above Integer.MaxValue.
  ''' </summary>
  Friend Function TryParseTTL(s As String, ByRef ttl As Integer) As Boolean
    If String.IsNullOrEmpty(s) Then Return False
    Dim total As Long = 0
    Dim num As Long = 0
    Dim haveDigit As Boolean = False
    Dim haveUnit As Boolean = False
    For Each c As Char In s
      If c >= "0"c AndAlso c <= "9"c Then
        num = num * 10 + (AscW(c) - 48)
        If num > Integer.MaxValue Then Return False
        haveDigit = True
      Else
        If Not haveDigit Then Return False
        Select Case Char.ToLowerInvariant(c)
          Case "s"c : total += num
          Case "m"c : total += num * 60
          Case "h"c : total += num * 3600
          Case "d"c : total += num * 86400
          Case "w"c : total += num * 604800
          Case Else : Return False
        End Select
        If total > Integer.MaxValue Then Return False
        num = 0
        haveDigit = False
        haveUnit = True
      End If
    Next
    ' Digits after a unit ("1h30") need a unit of their own.
    If haveDigit Then
      If haveUnit Then Return False
      total = num
    End If
    ttl = CInt(total)
    Return True
  End Function

  ''' <summary>
  ''' The address block a reverse zone covers: 3.2.1.in-addr.arpa gives 1.2.3.0/24, and n nibble
  ''' labels under ip6.arpa give a /(4n). Nothing for any other name, including classless forms
  ''' such as 0/25.3.2.1.in-addr.arpa.
  ''' </summary>
  Friend Function ReverseSubnetFromZoneName(zoneName As DomName) As IPRange
    Dim labels As Integer
    Dim full As Integer
    Dim bitsPerLabel As Integer
    If zoneName.EndsWith(DomName.InAddrArpa) Then
      labels = zoneName.SegmentCount() - 2
      full = 4
      bitsPerLabel = 8
    ElseIf zoneName.EndsWith(DomName.IP6Arpa) Then
      labels = zoneName.SegmentCount() - 2
      full = 32
      bitsPerLabel = 4
    Else
      Return Nothing
    End If
    If labels > full Then Return Nothing
    ' Zero labels fill the name up to a whole address, so DomName.TryParseAsReversedIP reads it.
    Dim fullName As DomName = zoneName
    If labels < full Then
      fullName = DomName.Parse(String.Join(".", Enumerable.Repeat("0", full - labels)), False) & zoneName
    End If
    Dim rip As DomName.ReversedIP = fullName.TryParseAsReversedIP()
    If rip Is Nothing OrElse Not rip.IsRevDNS Then Return Nothing
    Return New IPRange(rip.IP, CByte(labels * bitsPerLabel))
  End Function

End Module

' Defines the A, AAAA and A6 address record types. Each keeps its record data as raw bytes in the
' inherited Data field and converts it to and from packet readers, master-file text and list text.
' The shared _FromRdr and _FromMF factories return Nothing rather than throwing when input is
' short or does not parse. A6 data is a prefix-length byte, then a suffix whose byte count depends
' on that length, then a prefix name that is present only when the length is above zero.
Option Strict On
Option Explicit On
Option Infer Off

Friend Class DNSRec_A
  Inherits DNSRec_BinData

  ''' <summary>
  ''' The length check can only run after MyBase.New, which must be the first statement, so a
  ''' wrong-sized array is stored before the exception is thrown.
  ''' </summary>
  Sub New(name As DomName, ttl As Integer, data As Byte(), Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.A, ttl, data, comments)
    If data.Length <> 4 Then Throw New Exception("Invalid data lenght (" & data.Length & " != 4)")
  End Sub

  Sub New(name As DomName, ttl As Integer, data As ByteString, Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.A, ttl, data, comments)
    If data.Length <> 4 Then Throw New Exception("Invalid data lenght (" & data.Length & " != 4)")
  End Sub

  ''' <summary>
  ''' The family check rejects IPv6 input, whose 16 address bytes would otherwise become A data.
  ''' </summary>
  Sub New(name As DomName, ttl As Integer, data As Net.IPAddress, Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.A, ttl, data.GetAddressBytes(), comments)
    If data.AddressFamily <> Net.Sockets.AddressFamily.InterNetwork Then Throw New ArgumentException("Invalid IP address")
  End Sub

  Sub New(name As DomName, ttl As Integer, data As MyIPv4, Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.A, ttl, data.GetBytes(), comments)
  End Sub

  ''' <summary>
  ''' Each of the four bytes is written as a decimal number and the four are joined with dots. The
  ''' IDN flag has no effect because the data holds no names.
  ''' </summary>
  Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
    Return Data(0) & "." & Data(1) & "." & Data(2) & "." & Data(3)
  End Function

  Public ReadOnly Property Data_IPAddress As Net.IPAddress
    Get
      Return New Net.IPAddress(Data.ToBytes())
    End Get
  End Property

  Public ReadOnly Property Data_IPv4 As MyIPv4
    Get
      Return New MyIPv4(Data.ToBytes())
    End Get
  End Property

  Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
    Return New DNSRec_A(newName, newTTL, Data, newComments)
  End Function

  ''' <summary>
  ''' A packet with fewer than four bytes left yields Nothing instead of an exception. Otherwise
  ''' exactly four bytes are consumed.
  ''' </summary>
  Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRecord
    If rdr.Remaining() < 4 Then Return Nothing
    Return New DNSRec_A(name, ttl, rdr.ReadBytes(4), comments)
  End Function

  Friend Overrides Function DataToMF() As String
    Return Data(0).ToString() & "." & Data(1).ToString() & "." & Data(2).ToString() & "." & Data(3).ToString()
  End Function

  ''' <summary>
  ''' Only one part is read, and it is accepted only as an IPv4 literal. IPv6 text parses but is
  ''' then rejected by the family check.
  ''' </summary>
  Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_A
    Dim sAddr As String = Nothing
    If Not MFL.TryGetPart(sAddr) Then Return Nothing
    Dim vAddr As Net.IPAddress = Nothing
    If Not Net.IPAddress.TryParse(sAddr, vAddr) Then Return Nothing
    If vAddr.AddressFamily <> Net.Sockets.AddressFamily.InterNetwork Then Return Nothing
    Return New DNSRec_A(name, ttl, vAddr, MFL.Comment())
  End Function

End Class

Friend Class DNSRec_AAAA
  Inherits DNSRec_BinData

  Public Sub New(name As DomName, ttl As Integer, data As Byte(), Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.AAAA, ttl, data, comments)
    If data.Length <> 16 Then Throw New Exception("Invalid data lenght (" & data.Length & " != 16)")
  End Sub

  Public Sub New(name As DomName, ttl As Integer, data As ByteString, Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.AAAA, ttl, data, comments)
    If data.Length <> 16 Then Throw New Exception("Invalid data lenght (" & data.Length & " != 16)")
  End Sub

  Public Sub New(name As DomName, ttl As Integer, data As Net.IPAddress, Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.AAAA, ttl, data.GetAddressBytes(), comments)
    If data.AddressFamily <> Net.Sockets.AddressFamily.InterNetworkV6 Then Throw New ArgumentException("Invalid IP address")
  End Sub

  Public Sub New(name As DomName, ttl As Integer, data As MyIPv6, Optional comments As String = "")
    MyBase.New(name, DNSUtil.DNSRecType.AAAA, ttl, data.GetBytes(), comments)
  End Sub

  Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
    ' Formatting goes through IPAddress, so the output is the library's IPv6 text with runs of
    ' zeros compressed. The same text serves master-file output, so it reads back through _FromMF.
    Return (New Net.IPAddress(Data.ToBytes())).ToString()
  End Function

  Friend ReadOnly Property Data_IPAddress As Net.IPAddress
    Get
      Return New Net.IPAddress(Data.ToBytes())
    End Get
  End Property

  Friend ReadOnly Property Data_IPv6 As MyIPv6
    Get
      Return New MyIPv6(Data.GetUInt128(0))
    End Get
  End Property


  Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
    Return New DNSRec_AAAA(newName, newTTL, Data, newComments)
  End Function

  Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRecord
    If rdr.Remaining() < 16 Then Return Nothing
    Return New DNSRec_AAAA(name, ttl, rdr.ReadBytes(16), comments)
  End Function

  Friend Overrides Function DataToMF() As String
    Return Data_IPAddress.ToString()
  End Function

  Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_AAAA
    Dim sAddr As String = Nothing
    If Not MFL.TryGetPart(sAddr) Then Return Nothing
    Dim vAddr As Net.IPAddress = Nothing
    If Not Net.IPAddress.TryParse(sAddr, vAddr) Then Return Nothing
    If vAddr.AddressFamily <> Net.Sockets.AddressFamily.InterNetworkV6 Then Return Nothing
    Return New DNSRec_AAAA(name, ttl, vAddr, MFL.Comment())
  End Function


End Class

Friend Class DNSRec_A6
  '    http://tools.ietf.org/html/draft-ietf-dnsext-rfc2874bis-00
  Inherits DNSRec_BinData

  ''' <summary>
  ''' These constructors store the bytes unchecked. The properties below assume the
  ''' length/suffix/name layout that MakeBinData produces.
  ''' </summary>
  Friend Sub New(name As DomName, ttl As Integer, data As Byte(), comments As String)
    MyBase.New(name, DNSUtil.DNSRecType.A6, ttl, data, comments)
  End Sub

  Friend Sub New(name As DomName, ttl As Integer, data As ByteString, comments As String)
    MyBase.New(name, DNSUtil.DNSRecType.A6, ttl, data, comments)
  End Sub

  Friend Sub New(name As DomName, ttl As Integer, prefixLen As Byte, addrSuffix As Net.IPAddress, prefixName As DomName, comments As String)
    MyBase.New(name, DNSUtil.DNSRecType.A6, ttl, MakeBinData(prefixLen, addrSuffix, prefixName), comments)
  End Sub

  Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
    Return New DNSRec_A6(newName, newTTL, Data, newComments)
  End Function

  ''' <summary>
  ''' The layout is one prefix-length byte, then the last sufLen bytes of the suffix address, then
  ''' the prefix name bytes when the length is above zero.
  ''' </summary>
  Private Shared Function MakeBinData(prefixLen As Byte, addrSuffix As Net.IPAddress, prefixName As DomName) As Byte()
    If prefixLen > 128 Then Throw New Exception("Invalid prefixLen (>128)")
    ' Because of AndAlso, addrSuffix is not examined at length 128, and the copy is skipped
    ' because sufLen is 0. It may therefore be Nothing there, and prefixName may be Nothing at
    ' length 0.
    If prefixLen < 128 AndAlso addrSuffix.AddressFamily <> Net.Sockets.AddressFamily.InterNetworkV6 Then Throw New Exception("Invalid prefixLen / addressFamily)")
    ' This rounds the 128 - prefixLen suffix bits up to whole bytes. For example, 0 gives 135 >> 3
    ' = 16, 65 gives 70 >> 3 = 8, and 128 gives 7 >> 3 = 0.
    Dim sufLen As Integer = (135 - prefixLen) >> 3
    Dim dataLen As Integer = 1 + sufLen
    If prefixLen > 0 Then dataLen += prefixName.Length()
    Dim data(0 To (dataLen - 1)) As Byte
    data(0) = prefixLen
    If sufLen > 0 Then
      ' Only the trailing sufLen address bytes are kept. With prefixLen 64, bytes 8 to 15 are
      ' copied and the leading bytes covered by the prefix are dropped.
      Array.Copy(addrSuffix.GetAddressBytes(), 16 - sufLen, data, 1, sufLen)
    End If
    If prefixLen > 0 Then
      prefixName.CopyBytesTo(data, 1 + sufLen)
    End If
    Return data
  End Function

  Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
    Dim sb As String = "[" & Data(0).ToString() & "]"
    If Data(0) < 128 Then
      sb &= " " & Data_AddrSuffix.ToString()
    End If
    If Data(0) > 0 Then
      sb &= " " & Data_PrefixName.ToString(IDNAware)
    End If
    Return sb
  End Function

  Public ReadOnly Property Data_PrefixLen() As Byte
    Get
      Return Data(0)
    End Get
  End Property

  Public ReadOnly Property Data_AddrSuffix() As Net.IPAddress
    Get
      ' A full 16-byte address is rebuilt by placing the stored suffix bytes at the end and
      ' leaving the prefix bytes zero, so at length 128 every byte is zero.
      Dim sufLen As Integer = (135 - Data(0)) >> 3
      Dim addrBytes(0 To 15) As Byte
      Array.Clear(addrBytes, 0, 16)
      Data.CopySub(1, addrBytes, 16 - sufLen, sufLen)
      Return New Net.IPAddress(addrBytes)
    End Get
  End Property

  Public ReadOnly Property Data_AddrSuffixIPv6() As MyIPv6
    Get
      Dim sufLen As Integer = (135 - Data(0)) >> 3
      Dim addrBytes(0 To 15) As Byte
      Array.Clear(addrBytes, 0, 16)
      Data.CopySub(1, addrBytes, 16 - sufLen, sufLen)
      Return New MyIPv6(addrBytes)
    End Get
  End Property


  Public ReadOnly Property Data_PrefixName() As DomName
    Get
      ' Length 0 means no name is stored, so the root name is returned instead of reading past the
      ' suffix.
      If Data(0) = 0 Then Return DomName.Root
      Dim sufLen As Integer = (135 - Data(0)) >> 3
      Return DomName.FromByteString(Data, 1 + sufLen, Data.Length() - sufLen - 1)
    End Get
  End Property


  Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRecord
    If rdr.Remaining() < 2 Then Return Nothing
    Dim prefLen As Byte = rdr.ReadByte()
    ' Length 0 means the data is exactly the length byte plus a 16-byte suffix with no name.
    ' Stepping CurPos back one lets ReadBytes(17) take the length byte along with the suffix.
    If prefLen = 0 Then
      If rdr.Remaining() < 16 Then Return Nothing
      rdr.CurPos -= 1
      Return New DNSRec_A6(name, ttl, rdr.ReadBytes(17), comments)
    End If
    If prefLen > 128 Then Return Nothing
    Dim sufLen As Integer = (135 - prefLen) >> 3
    ' The + 1 leaves at least one byte for the prefix name after the suffix.
    If rdr.Remaining() < (sufLen + 1) Then Return Nothing
    Dim sufBytes() As Byte = rdr.ReadBytes(sufLen)
    Dim prefDom As DomName = Nothing
    If Not rdr.TryReadDomain(prefDom, False) Then Return Nothing
    ' The buffer has 1 + sufLen + name length bytes, the same layout MakeBinData builds.
    Dim data(0 To (sufLen + prefDom.Length() - 1 + 1)) As Byte
    data(0) = prefLen
    sufBytes.CopyTo(data, 1)
    prefDom.CopyBytesTo(data, 1 + sufLen)
    Return New DNSRec_A6(name, ttl, data, comments)
  End Function

  Friend Overrides Function DataToMF() As String
    ' The suffix is always written, even at length 128 where it is all zeros. This means _FromMF
    ' always finds an address as the second part before the prefix name.
    Dim s As String = Data(0).ToString() & " " & Data_AddrSuffix.ToString()
    If Data(0) > 0 Then s &= " " & Data_PrefixName.ToMFRecData()
    Return s
  End Function

  Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line, origin As DomName) As DNSRec_A6
    Dim prefLen As Integer = Nothing
    If Not MFL.TryGetInt(prefLen) Then Return Nothing
    Dim tmpS As String = Nothing
    If Not MFL.TryGetPart(tmpS) Then Return Nothing
    Dim sufIP As Net.IPAddress = Nothing
    ' If the second part is an IPv6 literal, another part is read as the prefix name when the
    ' length needs one. Otherwise the second part is taken as the prefix name, which is allowed
    ' only at length 128 where no suffix exists.
    If Net.IPAddress.TryParse(tmpS, sufIP) AndAlso sufIP.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6 Then
      If prefLen > 0 Then
        If Not MFL.TryGetPart(tmpS) Then Return Nothing
      End If
    Else
      If prefLen < 128 Then Return Nothing
    End If
    Dim prefDN As DomName = Nothing
    If prefLen > 0 AndAlso Not DomName.TryParseMFString(tmpS, origin, prefDN) Then Return Nothing
    ' A length above 128 throws in MakeBinData, and one outside 0 to 255 throws in CByte. Both
    ' exceptions become Nothing here.
    Try
      Return New DNSRec_A6(name, ttl, CByte(prefLen), sufIP, prefDN, MFL.Comment)
    Catch
      Return Nothing
    End Try
  End Function

End Class

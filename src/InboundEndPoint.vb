' Describes one DNS service endpoint (plain DNS over UDP/TCP, DoT or DoH) and turns it into
' display text, a JSON object and a sort order. Serialize and DeSerialize handle the same fields
' per type: the IP only for DNS and DoT, the SSL and proxy flags only for DoH, the host name for
' DoT and DoH, and the certificate thumbprint only for DoT. CompareTo checks the same per-type
' fields, so endpoints that differ only in a field their type ignores compare as equal.
Option Explicit On

Class InboundEndPoint
    Implements IComparable(Of InboundEndPoint)
  Enum EpType
    DNS
    DoT
    DoH
  End Enum
  Public Type As EpType
  ''' <summary>
  ''' When set, the endpoint covers every local address and IP is not consulted; Serialize writes it
  ''' as "*" in place of an address.
  ''' </summary>
  Public IPAnyAny As Boolean
  Public IP As MyIPAddress
  Public Port As UShort
  Public CertThumb As String = ""
  Public UseSSL As Boolean = True
  Public HostName As DomName = DomName.Root
  '^^^^ used only for Dot and DoH (used to check TLS cert)
  Public BehindProxy As Boolean = False
  ''' <summary>
  ''' DoH has two defaults, 443 with TLS and 80 without, so the ssl flag matters only for that type.
  ''' </summary>
  Friend Shared Function StandardPort(tp As EpType, ssl As Boolean) As UShort
    Select Case tp
      Case EpType.DNS : Return 53
      Case EpType.DoT : Return 853
      Case EpType.DoH : Return If(ssl, 443, 80)
      Case Else : Throw New Exception("Unknown type")
    End Select
  End Function
  ''' <summary>
  ''' The any flag is checked first, so a leftover IP value is never shown while it is set.
  ''' </summary>
  Friend Shared Function IPToString(any As Boolean, ByVal ip As MyIPAddress) As String
    If any Then Return "Any local IP address"
    If ip = MyIPv4.Any Then Return "Any local IPv4 address"
    If ip = MyIPv6.Any Then Return "Any local IPv6 address"
    If ip = MyIPv4.Loopback Then Return "Loopback IPv4 (127.0.0.1)"
    If ip = MyIPv6.Loopback Then Return "Loopback IPv6 (::1)"
    Return ip.ToString
  End Function
  Friend Function MyIPToString() As String
    Return IPToString(IPAnyAny, IP)
  End Function
  Friend Shared Function MakeURL(ssl As Boolean, HostName As DomName, port As Integer) As String
    Dim S As String = If(ssl, "https://", "http://")
    S &= If(HostName = DomName.Root, "*", HostName.ToString(True))
    If port <> If(ssl, 443, 80) Then S &= ":" & port
    S &= "/doh/dns-query"
    Return S
  End Function
  Public Overrides Function ToString() As String
    Select Case Me.Type
      Case EpType.DNS : Return "UDP/TCP: " & MyIPToString() & If(Port = 53, "", " port " & Port)
      Case EpType.DoT : Return "DoT: " & Me.HostName.ToString(True) & " (" & MyIPToString() & If(Port = 853, "", " port " & Port) & ")"
      Case EpType.DoH : Return "DoH: " & MakeURL(Me.UseSSL, Me.HostName, Me.Port)
      Case Else : Throw New Exception("Unknown EndPoint type")
    End Select
  End Function
  Public Function Serialize() As JhJson.Object
    Serialize = New JhJson.Object
    ' The enum value indexes this array, so the names must stay in EpType declaration order.
    Serialize.Add("type", {"DNS", "DoT", "DoH"}(Type))
    Serialize.Add("port", Port)
    If Type = EpType.DoH Then
      Serialize.Add("ssl", UseSSL)
      Serialize.Add("behindproxy", BehindProxy)
    Else
      Serialize.Add("ip", If(IPAnyAny, "*", IP.ToString))
    End If
    If Me.Type = EpType.DoT OrElse Me.Type = EpType.DoH Then Serialize.Add("hostname", Me.HostName.ToString(False))
    If Me.Type = EpType.DoT Then Serialize.Add("certificate", Me.CertThumb)
  End Function
  Public Shared Function DeSerialize(obj As JhJson.Object) As InboundEndPoint
    DeSerialize = New InboundEndPoint
    ' Upper-casing lets the stored "DoT" and "DoH" match "DOT" and "DOH"; the array index becomes
    ' the EpType value.
    DeSerialize.Type = Array.IndexOf({"DNS", "DOT", "DOH"}, obj.GetString("type").ToUpper())
    DeSerialize.Port = obj.GetInt("port")
    If DeSerialize.Type = EpType.DoH Then
      DeSerialize.UseSSL = obj.GetBool("ssl")
      DeSerialize.BehindProxy = obj.GetBool("behindproxy")
    Else
      Dim ipStr = obj.GetString("ip")
      DeSerialize.IPAnyAny = ipStr = "*"
      If Not DeSerialize.IPAnyAny Then
        DeSerialize.IP = MyIPAddress.Parse(ipStr)
      End If
    End If
    If DeSerialize.Type = EpType.DoT OrElse DeSerialize.Type = EpType.DoH Then DeSerialize.HostName = DomName.Parse(obj.GetString("hostname"), True)
    If DeSerialize.Type = EpType.DoT Then DeSerialize.CertThumb = obj.GetString("certificate")
  End Function
  Public Function CompareTo(other As InboundEndPoint) As Integer Implements IComparable(Of InboundEndPoint).CompareTo
    Dim comp As Integer = Type.CompareTo(other.Type)
    If comp <> 0 Then Return comp
    ' DoH endpoints carry no IP, so their comparison goes straight to the port; the address itself
    ' is compared only when neither side covers all addresses.
    If Type <> EpType.DoH Then
      comp = IPAnyAny.CompareTo(other.IPAnyAny)
      If comp <> 0 Then Return comp
      If Not IPAnyAny Then
        comp = IP.CompareTo(other.IP)
        If comp <> 0 Then Return comp
      End If
    End If
    comp = Port.CompareTo(other.Port)
    If comp <> 0 Then Return comp
    If Type = EpType.DoT OrElse Type = EpType.DoH Then
      comp = HostName.CompareTo(other.HostName)
      If comp <> 0 Then Return comp
    End If
    If Type = EpType.DoT Then
      comp = CertThumb.CompareTo(other.CertThumb)
      If comp <> 0 Then Return comp
    End If
    If Type = EpType.DoH Then
      comp = UseSSL.CompareTo(other.UseSSL)
      If comp <> 0 Then Return comp
      comp = BehindProxy.CompareTo(other.BehindProxy)
      If comp <> 0 Then Return comp
    End If
    Return 0
  End Function

End Class

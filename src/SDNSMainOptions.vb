''' <summary>
''' Holds the DNS server's settings as flat fields and converts them to and from two stored forms: a
''' JSON document through the JsonMap override, and an older XML config file through LoadFromXML.
''' LoadDefaults assigns starting values; LoadFromXML calls it first and then overlays only the XML
''' elements and attributes that are present, while SaveToDB writes the object out through JsonMap.
''' JsonMap runs in both directions, so a few steps after its Map calls (EDNS payload, HTTP prefix,
''' forwarding flags) run only when deserializing and depend on values read just before them. Key
''' secrets and the HTTP password use a reversible XOR-chain-plus-base64 form (Scramble/DeScramble),
''' while the remote management password is kept only as a salted SHA-1 hash. NATAliasLookup and
''' NATAliasLookupReverse translate addresses through the alias table in either direction.
''' </summary>
Friend Class SDNSMainOptions
    Inherits JhJsonMappable

    '''''General
    Public ServerName As DomName
    Public TrayBar As Boolean

    '''''DNS Inbound
    Friend InboundEndPoints As JHSortedList(Of InboundEndPoint)
    ''' <summary>
    ''' Limit on inbound TCP DNS connections (default 25, from the "DNS_In_MaxTCP" key or the XML
    ''' MaxTCP attribute).
    ''' </summary>
    Friend MaxInTCP As Integer

    ''DNS Outbound Accounting
    Public ResolveOverIPv4 As Boolean
    Public ResolveOverIPv6 As Boolean
    Public ResolveFromIPv4 As MyIPv4
    Public ResolveFromIPv6 As MyIPv6
    ''' <summary>
    ''' When True the outbound source UDP port is random and DNSFromPort is kept but not meant to be
    ''' used. Legacy XML that stores port 0 is turned into random with DNSFromPort reset to 35053.
    ''' </summary>
    Public DNSFromRandomPort As Boolean
    Public DNSFromPort As Integer
    Public OutboundEDNS As Boolean

    '''''ACL Inbound
    Friend RecurACL As IPACL
    ''' <summary>
    ''' Cap on concurrent outbound recursion requests (default 500).
    ''' </summary>
    Friend MaxActDNSReq As Integer

    '''DNS Outbound policy
    Public MatchResponseIP As Boolean
    Public IgnoreNoQSect As Boolean
    Public Dns0x20 As Boolean

    '''''FORWARDER
    Friend Forwarders As Dictionary(Of DomName, Forwarder)
    ''' <summary>
    ''' Derived rather than stored: both loaders set ExtForwarding (and ShadowForwarding below) to
    ''' True when at least one forwarder has the Extended (or Shadow) flag. Neither flag is written
    ''' to JSON.
    ''' </summary>
    Friend ExtForwarding As Boolean
    Friend ShadowForwarding As Boolean

    '''''Response Filtering
    Friend RespFiltEnable As Boolean
    Friend RespFiltRemove As IPRangeList
    Friend RespFiltTrust As IPRangeList


    ''''CACHE
    Friend CacheEnabled As Boolean
    Friend CacheTTLMax As Integer
    Friend CacheTTLMaxNeg As Integer
    Friend CacheTTLMin As Integer
    Friend CacheSize As Integer
    Friend CacheReload As Boolean

    '''''DATA FILES
    Friend ZoneFilePath_RETRO As String

    '''''ZONE TRANSFER
    Friend ZTAllow As IPACL
    Friend ZTOneRecPerMsg As Boolean
    ''' <summary>
    ''' Keys allowed for zone transfer, stored under their own names so a key can be looked up by
    ''' the name in a request.
    ''' </summary>
    Friend ZTAllowKeys As Dictionary(Of DomName, TSIGKey)

    '''''MASTER / SLAVE
    Friend SlaveServers As JHSortedList(Of MyIPAddress)
    Friend SlavesUnsignedZT As Boolean

    ''' <summary>
    ''' Master servers keyed by IP. The JSON mapping derives each key from MasterServer.IPAddr, so
    ''' two masters on the same IP cannot both be held.
    ''' </summary>
    Friend MasterServers As Dictionary(Of MyIPAddress, MasterServer)
    ''' <summary>
    ''' Interval for slave verification. Both XML paths raise any value under 3600 up to 3600; the
    ''' default is 7*24*60*60 = 604800.
    ''' </summary>
    Friend SlaveVerifyIV As Integer

    ''''SECONDAY ZONES
    Friend UseIXFR As Boolean
    Friend MinSOARefresh As Integer
    Friend MinSOARetry As Integer
    Friend MinSOAExpire As Integer
    Friend ZTMaxSockets As Integer
    Friend ExpiredRetry As Integer
    Friend RefreshPerSec As Integer
    Friend OnlyPrimIPNotify As Boolean

    '''''NAT Aliasing
    Friend NatAliasEnable As Boolean
    ''' <summary>
    ''' NATAliasLookup maps key to value and NATAliasLookupReverse maps value to key. Because of
    ''' SortedList, an external IP can appear only once, but several externals may share one
    ''' internal IP.
    ''' </summary>
    Friend NATAliases As SortedList(Of MyIPAddress, MyIPAddress) ' key=external ip; value=internal ip
    Friend NatAliasACL As IPRangeList
    Friend NatAliasSelf As Boolean

    '''''ZONE VERSIONS
    Friend ZoneVersionsKeep As Integer

    '''''Auto SPF
    Friend AutoSPFEnabled As Boolean
    Friend AutoSPFData As String
    Friend AutoSPFTTL As Integer

    '''''Suspended Zone Responding
    Friend SuspZoneAction As SuspZoneActionEnum
    Friend SuspZoneSynthA As MyIPv4
    Friend SuspZoneSynthAAAA As MyIPv6
    Friend SuspZoneSynthMX As DomName
    ''' <summary>
    ''' Starts with the same text as SuspZoneSynthTXTDefault. LoadDefaults assigns the shared
    ''' default again, and legacy XML can replace it through the SynthTXT attribute.
    ''' </summary>
    Friend SuspZoneSynthTXT As DNSCharStr = DNSCharStr.Parse("Suspended Zone. These are synthesized (false) DNS records provided to alert you that the requested domain is currently suspended on this DNS server")
    Friend Shared ReadOnly SuspZoneSynthTXTDefault As DNSCharStr = DNSCharStr.Parse("Suspended Zone. These are synthesized (false) DNS records provided to alert you that the requested domain is currently suspended on this DNS server")

    ''' <summary>
    ''' JSON names for the suspended-zone actions. ZoneNotHere is written as "NotHere", so its JSON
    ''' name differs from the enum member name.
    ''' </summary>
    Friend Shared SuspZoneActionEnumMap As New JhJson.EnumMap(Of SuspZoneActionEnum) From {
        {SuspZoneActionEnum.Refuse, "Refuse"},
        {SuspZoneActionEnum.Synth, "Synth"},
        {SuspZoneActionEnum.ZoneNotHere, "NotHere"}
    }

    ''' <summary>
    ''' The numeric values matter because LoadFromXML reads the XML Action attribute as a raw
    ''' integer and assigns it straight to this enum. Value 2 is unused, so a stored 2 would not
    ''' match any named member.
    ''' </summary>
    Friend Enum SuspZoneActionEnum
        Refuse = 0
        ZoneNotHere = 1
        Synth = 3
    End Enum

    '''''Lame Requests Responding
    Friend LameReqAction As LameReqActionEnum
    Friend LameReqSynthA As MyIPv4
    Friend LameReqSynthAAAA As MyIPv6
    Friend LameReqSynthMX As DomName
    Friend LameReqSynthTXT As DNSCharStr
    ''' <summary>
    ''' Unlike the suspended-zone default, this default is an instance field, so each options object
    ''' parses its own copy of the text.
    ''' </summary>
    Friend LameReqSynthTXTDefault As DNSCharStr = DNSCharStr.Parse("These are synthesized (false) DNS records provided to alert you that the requested domain is not hosted here, and that this DNS server will not perform recursion for your IP address")

    ''' <summary>
    ''' The JSON name "ReferRoot" stands for RootReferral. Every other member is written under its
    ''' own name.
    ''' </summary>
    Friend Shared LameReqActionEnumMap As New JhJson.EnumMap(Of LameReqActionEnum) From {
        {LameReqActionEnum.RootReferral, "ReferRoot"},
        {LameReqActionEnum.Stealth, "Stealth"},
        {LameReqActionEnum.Refuse, "Refuse"},
        {LameReqActionEnum.Synth, "Synth"}
    }

    ''' <summary>
    ''' As with SuspZoneActionEnum, XML stores these as integers (0 to 3), so changing a value would
    ''' change the meaning of existing legacy files.
    ''' </summary>
    Friend Enum LameReqActionEnum
        RootReferral = 0
        Refuse = 1
        Stealth = 2
        Synth = 3
    End Enum

    ''''NXDomain Responding
    Friend NXDomEnabled As Boolean
    Friend NXDomIPv4 As MyIPv4
    Friend NXDomIPv6 As MyIPv6
    Friend NXDomTXT As DNSCharStr
    ''' <summary>
    ''' Instance-level fallback text that LoadDefaults and the JSON MapDef call use for NXDomTXT.
    ''' </summary>
    Friend NXDomTXTDefault As DNSCharStr = DNSCharStr.Parse("This domain name does not exist. These are synthesized records replacing an NXDOMAIN response.")

    ''''NXDomain Exceptions
    Friend NXDomXNonWWW As Boolean
    Friend NXDomXAA As Boolean
    Friend NXDomXDnsBL As Boolean
    ''' <summary>
    ''' Used as a set of excepted domains: every value is Nothing and only the keys matter. Adding
    ''' the same name twice throws, both in the JSON and the XML loaders.
    ''' </summary>
    Friend NXDomXDoms As Dictionary(Of DomName, Object)
    Friend NXDomXIPs As IPRangeList

    '''''TSIG Update Keys (keys that can be used to update zonesfiles, but nothing else)
    Friend TSIGUpdateKeys As Dictionary(Of DomName, TSIGKeyUpdate)

    ''''MISC
    Friend RoundRobin As Boolean
    Friend SendNotify As Boolean
    Public AutoRoot As Boolean
    Public StdEmptyZones As Boolean
    ''' <summary>
    ''' Zero is not accepted. When JSON yields 0, JsonMap turns outbound EDNS off and resets this
    ''' field to 1280, the LoadDefaults value.
    ''' </summary>
    Public EDNSPayLoad As UShort
    Friend BindVerEnable As Boolean
    Friend BindVerText As DNSCharStr
    Friend LCCEnabled As Boolean
    Friend LCCMax As Integer

    ''' <summary>
    ''' Processing mode for UDP root queries and, below, ANY queries, held as plain integers. The
    ''' legacy IgnoreRootRequests attribute maps True to 1 and False to 0.
    ''' </summary>
    Friend UdpRootProc As Integer
    Friend UdpRootLog As Boolean
    Friend UdpAnyProc As Integer
    Friend UdpAnyLog As Boolean

    '''REMOTE HTTP AP INTERFACE
    Friend HTTPEnable As Boolean
    ''' <summary>
    ''' Stored in memory as plain text. It is scrambled only when written to JSON or XML.
    ''' </summary>
    Friend HTTPPW As String

    ''' <summary>
    ''' URL prefix for the HTTP API. Values read from JSON always get a trailing "/" added, and the
    ''' pre-5.3 XML path builds the prefix from IP and Port.
    ''' </summary>
    Friend HttpPrefix As String
    Friend HttpAuthMethod As Integer
    Friend HttpAuthUser As String
    Friend HttpAuthWinUser As Boolean
    Friend HttpCorsEnable As Boolean = True
    ''' <summary>
    ''' Field initializers here (CORS on, empty origin list, V1 off) only hold for objects that skip
    ''' LoadDefaults. LoadDefaults turns CORS off.
    ''' </summary>
    Friend HttpCorsOrigins As New List(Of String)
    ''' <summary>
    ''' When the JSON key is absent, JsonMap falls back to the current HTTPEnable, and LoadFromXML
    ''' does the same for XML.
    ''' </summary>
    Friend HttpEnableV1 As Boolean = False

    '''''LOGGING
    Friend LogDetail As Boolean
    Friend LogEDNS0 As Boolean
    Friend LogOut As Boolean
    Friend LogBlocked As Boolean
    Friend LogOnlyErrors As Boolean
    Public LogIDNNative As Boolean
    Friend ALogSize As Integer
    Friend ALogBuffer As Boolean
    ''' <summary>
    ''' When disk log files start and when they are recycled. Both use the LogInterval enum, which
    ''' is named in JSON and held as an integer in XML.
    ''' </summary>
    Friend LogDiskBegin As LogInterval
    Friend LogDiskRecycle As LogInterval
    Friend LogRaw As Boolean
    Friend LogDir As String
    Friend LogHttpFullReq As Boolean

    ''' <summary>
    ''' JSON spelling for each LogInterval. Here the names match the enum members one for one.
    ''' </summary>
    Friend Shared LogIntervalEnumMap As New JhJson.EnumMap(Of LogInterval) From {
        {LogInterval.None, "None"},
        {LogInterval.Hourly, "Hourly"},
        {LogInterval.Daily, "Daily"},
        {LogInterval.Monthly, "Monthly"},
        {LogInterval.Yearly, "Yearly"}
    }

    ''' <summary>
    ''' XML stores these as integers, so the values 0 to 4 must stay stable for older files to load.
    ''' </summary>
    Friend Enum LogInterval
        None = 0
        Hourly = 1
        Daily = 2
        Monthly = 3
        Yearly = 4
    End Enum

    'SysLog Forwarding
    Friend SyslogEnable As Boolean
    Friend SyslogServerIP As MyIPAddress
    ''' <summary>
    ''' Default 514. LoadFromXML turns syslog off again whenever no server IP ends up set.
    ''' </summary>
    Friend SyslogServerPort As Integer

    ' Windows events
    Friend WriteEvents As Boolean
    ''' <summary>
    ''' Windows event IDs left out of event writing. XML holds them as a comma-separated string and
    ''' JSON as an integer array.
    ''' </summary>
    Friend ExcludeEvents As New List(Of Integer)

    ''''Remote Management
    Friend RemoteManEnable As Boolean
    ''' <summary>
    ''' True when no specific remote management address is set. LoadFromXML turns "*", IPv4 any and
    ''' IPv6 any all into Nothing, so each of these reads as True here.
    ''' </summary>
    Public ReadOnly Property RemoteManIPAny As Boolean
        Get
            Return RemoteManIP Is Nothing
        End Get
    End Property
    Friend RemoteManIP As MyIPAddress
    Friend RemoteManPort As Integer
    ''' <summary>
    ''' Null unless a password was given. JSON holds it as base64 of the hash, or as "#"-prefixed
    ''' plain text that is hashed on load.
    ''' </summary>
    Friend RemoteManPW As Byte() 'a hash of the password, not a password itself

    ''' <summary>
    ''' Runs both for serialization and deserialization: each Map call either writes the field under
    ''' its key or reads it back, depending on m.DeSerialize. Key order does not affect the JSON,
    ''' but the deserialize-only steps further down depend on fields already read above them
    ''' (OutboundEDNS before EDNSPayLoad, HTTPEnable before HttpEnableV1, Forwarders before the
    ''' forwarding flags).
    ''' </summary>
    Public Overrides Sub JsonMap(m As JhJson.Mapper)
        m.Map("General_Name", ServerName)
        m.Map("General_TrayBar", TrayBar)

        ''DNS INBOUND
        If m.DeSerialize AndAlso m.obj.HasMember("DNS_In_Port") Then
            'retro support
            InboundEndPoints = New JHSortedList(Of InboundEndPoint)
            ' Reads the legacy flat port key. The default is 53 when it is absent, and the value
            ' is narrowed to UInt16, so a value outside 0..65535 fails the conversion.
            Dim port As UInt16 = m.obj.GetInt("DNS_In_Port", 53)
            ' Legacy ListenAll defaults to True, giving one any-address endpoint. Otherwise each
            ' string in DNS_In_IPs becomes a separate endpoint on the same port.
            If m.obj.GetBool("DNS_In_ListenAll", True) Then
                InboundEndPoints.Add(New InboundEndPoint With {
                        .Type = InboundEndPoint.EpType.DNS,
                        .IPAnyAny = True,
                        .Port = port})
            Else
                For Each o As JhJson.String In m.obj.GetArray("DNS_In_IPs")
                    InboundEndPoints.Add(New InboundEndPoint With {
                            .Type = InboundEndPoint.EpType.DNS,
                            .IP = MyIPAddress.Parse(o.Value),
                            .Port = port})
                Next
            End If
        Else
            ' Current format: each endpoint is serialized as its own object and parsed back into a
            ' sorted list. The last lambda provides the fallback list of one DNS endpoint on all
            ' addresses at port 53, the same as LoadDefaults.
            m.MapObjectArray(Of JHSortedList(Of InboundEndPoint))(
                "DNS_In_EndPoints", InboundEndPoints,
                Function(lst) (From ep In lst Select ep.Serialize()),
                Function(arr) (From rec In arr Select InboundEndPoint.DeSerialize(rec)).ToJHSortedList(),
                Function(lst) False,
                Function() New JHSortedList(Of InboundEndPoint) From {
                    New InboundEndPoint With {
                        .Type = InboundEndPoint.EpType.DNS,
                        .IPAnyAny = True,
                        .Port = 53
                    }
                }
            )
        End If
        m.Map("DNS_In_MaxTCP", MaxInTCP)

        ''DNS OUT
        m.Map("DNS_Out_ViaIPv4", ResolveOverIPv4)
        m.Map("DNS_Out_ViaIPv6", ResolveOverIPv6)
        m.Map("DNS_Out_FromIPv4", ResolveFromIPv4)
        m.Map("DNS_Out_FromIPv6", ResolveFromIPv6)
        m.Map("DNS_Out_PortUDPRandom", DNSFromRandomPort)
        m.Map("DNS_Out_PortUDP", DNSFromPort)
        ' The extra lambdas supply True as the fallback, so EDNS stays on when the key is missing,
        ' matching LoadDefaults.
        m.Map("DNS_Out_EDNS", OutboundEDNS, Function(xx) False, Function() True)

        ''DNS RECURSION
        m.Map(Of IPACL)("DNS_Recursion_Allow", RecurACL) 'Recursion Allowed IPs
        m.Map("DNS_Recursion_MaxParallel", MaxActDNSReq)
        m.Map("DNS_Recursion_MatchRespIP", MatchResponseIP)
        m.Map("DNS_Recursion_IgnoreNoQSect", IgnoreNoQSect)
        m.Map("DNS_Recursion_DNS0x20", Dns0x20)

        ''RESPONSE FILTERING
        m.Map("DNS_RespFilter_Enable", RespFiltEnable)
        m.Map("DNS_RespFilter_Remove", RespFiltRemove)
        m.Map("DNS_RespFilter_Trust", RespFiltTrust)

        ''CACHING
        m.Map("DNS_Cache_Enable", CacheEnabled)
        m.Map("DNS_Cache_MaxTTL", CacheTTLMax)
        m.Map("DNS_Cache_MaxNegativeTTL", CacheTTLMaxNeg)
        m.Map("DNS_Cache_MaxRecords", CacheSize)
        m.Map("DNS_Cache_Reload", CacheReload)
        m.Map("DNS_Cache_MinTTL", CacheTTLMin)

        ''ZONE TARNSFER
        m.Map(Of DomName, TSIGKey)("DNS_ZoneTransfer_Keys", ZTAllowKeys, Function(k) k.Name)
        m.Map(Of IPACL)("DNS_ZoneTransfer_IPs", ZTAllow) 'Zone Transfer IPs
        m.Map("DNS_ZoneTransfer_OneRec", ZTOneRecPerMsg)

        ''Master / Slave
        m.MapStringArray(Of JHSortedList(Of MyIPAddress))("DNS_MasterSlave_Slaves", SlaveServers,
                                                          Function(v) v,
                                                          Function(arr) (From a In arr Select MyIPAddress.Parse(a)).ToJHSortedList())
        m.Map("DNS_MasterSlave_Unsigned", SlavesUnsignedZT)
        m.Map(Of MyIPAddress, MasterServer)("DNS_MasterSlave_Masters", MasterServers, Function(ms) ms.IPAddr)
        m.Map("DNS_MasterSlave_VerifyIV", SlaveVerifyIV)

        ''SECONDARY ZONES
        m.Map("DNS_Secondary_RefreshPerSec", RefreshPerSec)
        m.Map("DNS_Secondary_MaxParallel", ZTMaxSockets)
        m.Map("DNS_Secondary_ExpiredRetry", ExpiredRetry)
        m.Map("DNS_Secondary_UseIXFR", UseIXFR)
        m.Map("DNS_Secondary_OnlyPrimIPNotify", OnlyPrimIPNotify)
        m.Map("DNS_Secondary_MinSOARefresh", MinSOARefresh)
        m.Map("DNS_Secondary_MinSOARetry", MinSOARetry)
        m.Map("DNS_Secondary_MinSOAExpire", MinSOAExpire)

        'Suspended Zone Responding
        m.MapEnum(Of SuspZoneActionEnum)("DNS_SuspZone_Action", SuspZoneAction, SuspZoneActionEnumMap)
        ' The synthesized A and AAAA addresses may be null. The MapDefNull calls take null as the
        ' missing or default state.
        m.MapDefNull("DNS_SuspZone_SynthA", SuspZoneSynthA)
        m.MapDefNull("DNS_SuspZone_SynthAAAA", SuspZoneSynthAAAA)
        m.Map("DNS_SuspZone_SynthMX", SuspZoneSynthMX)
        m.MapDef("DNS_SuspZone_SynthTXT", SuspZoneSynthTXT, SuspZoneSynthTXTDefault)

        ''' Auto SPF
        m.Map("DNS_AutoSPF_Enable", AutoSPFEnabled)
        m.Map("DNS_AutoSPF_Data", AutoSPFData)
        m.Map("DNS_AutoSPF_TTL", AutoSPFTTL)

        ''TSIG Update Keys
        m.Map(Of DomName, TSIGKeyUpdate)("DNS_TSIGUpdate_Keys", TSIGUpdateKeys, Function(k) k.Name)

        ''ZONE VERSIONING
        m.Map("DNS_ZoneVersions", ZoneVersionsKeep)

        'FORWARDING
        m.Map(Of DomName, Forwarder)("DNS_Forward", Forwarders, Function(f) f.Name)
        ' Runs after the Forwarders dictionary has been filled. It only ever raises the two flags
        ' to True, so they keep whatever value they had (False from LoadDefaults) when no
        ' forwarder sets them.
        If m.DeSerialize Then
            For Each f In Forwarders.Values
                If f.Extended Then ExtForwarding = True
                If f.Shadow Then ShadowForwarding = True
            Next
        End If

        ''' LAME REQUESTS
        m.MapEnum(Of LameReqActionEnum)("DNS_Lame_Action", LameReqAction, LameReqActionEnumMap)
        m.MapDefNull("DNS_Lame_SynthA", LameReqSynthA)
        m.MapDefNull("DNS_Lame_SynthAAAA", LameReqSynthAAAA)
        m.Map("DNS_Lame_SynthMX", LameReqSynthMX)
        m.MapDef("DNS_Lame_SynthTXT", LameReqSynthTXT, LameReqSynthTXTDefault)

        'NXDOMAIN
        m.Map("DNS_NXDomain_Enable", NXDomEnabled)
        m.MapDefNull("DNS_NXDomain_IPv4", NXDomIPv4)
        m.MapDefNull("DNS_NXDomain_IPv6", NXDomIPv6)
        m.MapDef("DNS_NXDomain_TXT", NXDomTXT, NXDomTXTDefault)

        'exceptions
        m.Map("DNS_NXDomain_OnlyWWW", NXDomXNonWWW)
        m.Map("DNS_NXDomain_ExceptAA", NXDomXAA)
        m.Map("DNS_NXDomain_ExceptDNSBL", NXDomXDnsBL)
        ' Only the domain names are written, since the dictionary values are all Nothing. On load
        ' every string is parsed into a key, and the same name appearing twice makes
        ' Dictionary.Add throw.
        m.MapStringArray(Of Dictionary(Of DomName, Object))("DNS_NXDomain_ExceptDomains", NXDomXDoms,
                                                              Function(v) v.Keys,
                                                              Function(arr)
                                                                  Dim d As New Dictionary(Of DomName, Object)
                                                                  For Each s In arr
                                                                      d.Add(DomName.Parse(s, True), Nothing)
                                                                  Next
                                                                  Return d
                                                              End Function
                                                              )
        m.Map(Of IPRangeList)("DNS_NXDomain_ExceptIPs", NXDomXIPs) 'NXDOMAIN Except IPs

        'Nat IPs Aliasing
        m.Map("DNS_NATIPAlias_Enable", NatAliasEnable)
        ' Each alias becomes an object such as {"Ext": external, "Int": internal}. On load the
        ' pairs go back into a SortedList, where a repeated external address throws.
        m.MapObjectArray(Of SortedList(Of MyIPAddress, MyIPAddress))("DNS_NATIPAlias_Aliases", NATAliases,
                                         Function(v) (From v2 In v Select New JhJson.Object From {
                                             {"Ext", v2.Key.ToString}, {"Int", v2.Value.ToString}}),
                                         Function(j)
                                             Dim res As New SortedList(Of MyIPAddress, MyIPAddress)
                                             For Each v In j
                                                 res.Add(MyIPAddress.Parse(v.GetString("Ext")), MyIPAddress.Parse(v.GetString("Int")))
                                             Next
                                             Return res
                                         End Function
                                     )
        m.Map(Of IPRangeList)("DNS_NATIPAlias_LANIPs", NatAliasACL)
        m.Map("DNS_NATIPAlias_SelfOnLAN", NatAliasSelf)

        'Misc
        m.Map("DNS_Misc_RoundRobin", RoundRobin)
        m.Map("DNS_Misc_SendNotify", SendNotify)
        m.Map("DNS_Misc_AutoUpdateRoot", AutoRoot)
        m.Map("DNS_Misc_StandardEmptyZones", StdEmptyZones)
        ' EDNSPayLoad is a UShort, so it is converted to a JSON integer and back explicitly
        ' instead of using the generic Map overload.
        m.Map(Of UInt16)("DNS_Misc_EDNSPayLoad", EDNSPayLoad, Function(v2) New JhJson.Integer(v2), Function(j) CType(j, JhJson.Integer).Value)
        ' A UShort cannot be negative, so this only catches 0. That case disables OutboundEDNS
        ' (overriding the value mapped above) and restores 1280. For example, a stored payload of
        ' 0 loads as OutboundEDNS = False and EDNSPayLoad = 1280.
        If m.DeSerialize AndAlso EDNSPayLoad <= 0 Then
            OutboundEDNS = False
            EDNSPayLoad = 1280
        End If
        m.Map("DNS_Misc_BINDVer", BindVerEnable)
        m.Map("DNS_Misc_BINDVerTXT", BindVerText)
        m.Map("DNS_Misc_LCC", LCCEnabled)
        m.Map("DNS_Misc_LCCMax", LCCMax)

        m.Map("DNS_Misc_UdpRootProc", UdpRootProc)
        m.Map("DNS_Misc_UdpRootLog", UdpRootLog)
        m.Map("DNS_Misc_UdpAnyProc", UdpAnyProc)
        m.Map("DNS_Misc_UdpAnyLog", UdpAnyLog)

        'http json api
        m.Map("HTTPAPI_Enable", HTTPEnable)
        m.Map("HTTPAPI_Prefix", HttpPrefix)
        If m.DeSerialize AndAlso Not HttpPrefix.EndsWith("/") Then HttpPrefix &= "/"
        m.Map("HTTPAPI_Auth", HttpAuthMethod)
        m.Map("HTTPAPI_WinUser", HttpAuthWinUser)
        m.Map("HTTPAPI_UserID", HttpAuthUser)
        ' The password is written scrambled: UTF-8 bytes, then Scramble, then base64. A stored
        ' value starting with "#" is taken as plain text after the "#", so a password can be set
        ' by hand as "#secret".
        m.MapString(Of String)("HTTPAPI_Password", HTTPPW,
                               Function(v) Scramble(System.Text.Encoding.UTF8.GetBytes(v)),
                               Function(s) If(s.StartsWith("#"), s.Substring(1), System.Text.Encoding.UTF8.GetString(DeScramble(s))))
        m.Map("HTTPAPI_CorsEnable", HttpCorsEnable)
        m.MapStringArray(Of List(Of String))("HTTPAPI_CorsOrigins", HttpCorsOrigins,
                                             Function(v) v,
                                             Function(arr) New List(Of String)(arr))
        ' The fallback for a missing key is the HTTPEnable value read a few lines earlier, so
        ' older configs without this key get V1 enabled exactly when the API is enabled.
        m.Map("HTTPAPI_EnableV1", HttpEnableV1, Function(xx) False, Function() HTTPEnable)

        m.Map("Log_Details_Records", LogDetail)
        m.Map("Log_Details_EDNS0", LogEDNS0)
        m.Map("Log_Details_Outgoing", LogOut)
        m.Map("Log_Details_Blocked", LogBlocked)
        m.Map("Log_Details_OnlyErrors", LogOnlyErrors)
        m.Map("Log_Details_IDNNative", LogIDNNative)
        m.MapEnum(Of LogInterval)("Log_Files_Begin", LogDiskBegin, LogIntervalEnumMap)
        m.MapEnum(Of LogInterval)("Log_Files_Recycle", LogDiskRecycle, LogIntervalEnumMap)
        m.Map("Log_Files_Raw", LogRaw)
        m.Map("Log_Files_HttpFullReq", LogHttpFullReq)
        m.Map("Log_Files_Path", LogDir)

        m.Map("Log_Syslog_Enable", SyslogEnable)
        m.MapDefNull("Log_Syslog_IP", SyslogServerIP)
        m.Map("Log_Syslog_Port", SyslogServerPort)

        m.Map("Log_ActiveLog_Lines", ALogSize)
        m.Map("Log_ActiveLog_Buffer", ALogBuffer)

        m.Map("Log_WinEvents_Enable", WriteEvents)
        ' Event IDs are written as a JSON integer array and copied into a new List on load.
        m.MapIntArray(Of List(Of Integer))("Log_WinEvents_Exclude", ExcludeEvents, Function(v) v, Function(arr) New List(Of Integer)(arr))

        m.Map("Remote_Enable", RemoteManEnable)
        m.MapDefNull("Remote_IP", RemoteManIP)
        m.Map("Remote_Port", RemoteManPort)
        ' Normally holds base64 of the stored hash. A value starting with "#" is treated as a new
        ' plain text password and hashed through ComputeRemoteManPwHash, so the hash, not the
        ' text, ends up in the field.
        m.MapStringDefNull(Of Byte())("Remote_Password", RemoteManPW,
                         Function(ba) Convert.ToBase64String(ba),
                         Function(s) If(s.StartsWith("#"),
                                         ComputeRemoteManPwHash(s.Substring(1)),
                                         Convert.FromBase64String(s)))

    End Sub

    ''' <summary>
    ''' Sets the starting value for the configuration. LoadFromXML relies on it so that any element
    ''' or attribute missing from the file keeps these values, and fields reached by neither path
    ''' keep their declaration initializers.
    ''' </summary>
    Friend Sub LoadDefaults()
        ServerName = DomName.Parse("unknown")
        ' ServerName first gets "unknown" and is replaced by the machine name only when that name
        ' parses as a domain name; otherwise "unknown" stays.
        DomName.TryParse(My.Computer.Name, ServerName, True)
        TrayBar = True

        InboundEndPoints = New JHSortedList(Of InboundEndPoint)
        InboundEndPoints.Add(New InboundEndPoint With {.Type = InboundEndPoint.EpType.DNS, .IPAnyAny = True, .Port = 53})
        MaxInTCP = 25

        ''DNS Out
        ResolveOverIPv4 = True
        ResolveOverIPv6 = False
        ' Any-address source IPs leave the choice of outbound interface open for both address
        ' families.
        ResolveFromIPv4 = MyIPv4.FromIPAddress(Net.IPAddress.Any)
        ResolveFromIPv6 = MyIPv6.FromIPAddress(Net.IPAddress.IPv6Any)
        DNSFromRandomPort = True
        ' Fixed outbound UDP port, only meant to be used when DNSFromRandomPort is False. It is
        ' also the value the legacy loaders restore when a file stores port 0.
        DNSFromPort = 35053
        MatchResponseIP = True
        IgnoreNoQSect = True
        Dns0x20 = True
        OutboundEDNS = True

        RecurACL = New IPACL
        RecurACL.State = IPACL.StateEnum.All
        MaxActDNSReq = 500

        Forwarders = New Dictionary(Of DomName, Forwarder)
        ExtForwarding = False
        ShadowForwarding = False

        RespFiltEnable = True
        RespFiltRemove = IPRangeList.FromString("192.168.0.0/16 172.16.0.0/12 10.0.0.0/8 169.254.0.0/16 127.0.0.1 ::1 fc00::/7 fec0::/10")
        RespFiltTrust = IPRangeList.FromString("192.168.0.0/16 172.16.0.0/12 10.0.0.0/8 127.0.0.1 ::1 fc00::/7 fec0::/10")

        CacheEnabled = True
        CacheTTLMin = 0
        CacheTTLMax = 604800
        CacheTTLMaxNeg = 1800
        CacheSize = 1000000
        CacheReload = False

        ZoneFilePath_RETRO = AppDataDir & "\ZoneFiles"

        ZTAllowKeys = New Dictionary(Of DomName, TSIGKey)
        ZTAllow = New IPACL
        ZTOneRecPerMsg = False

        SlaveServers = New JHSortedList(Of MyIPAddress)
        SlavesUnsignedZT = True

        MasterServers = New Dictionary(Of MyIPAddress, MasterServer)
        ' 7*24*60*60 = 604800, the number of seconds in a week, which is the same number used for
        ' CacheTTLMax above.
        SlaveVerifyIV = 7 * 24 * 60 * 60

        UseIXFR = True
        MinSOARefresh = 0
        MinSOARetry = 0
        MinSOAExpire = 0
        ZTMaxSockets = 5
        ' 3*60*60 = 10800.
        ExpiredRetry = 3 * 60 * 60
        RefreshPerSec = 25
        OnlyPrimIPNotify = False

        ZoneVersionsKeep = 25

        NatAliasEnable = False
        NATAliases = New SortedList(Of MyIPAddress, MyIPAddress)
        NatAliasACL = New IPRangeList
        NatAliasSelf = True

        AutoSPFEnabled = False
        AutoSPFData = "v=spf1 mx -all"
        AutoSPFTTL = 30

        SuspZoneAction = SuspZoneActionEnum.Refuse
        SuspZoneSynthA = Nothing
        SuspZoneSynthAAAA = Nothing
        ' Synthesized MX targets default to the DNS root name, both here and for lame requests
        ' below.
        SuspZoneSynthMX = DomName.Root
        SuspZoneSynthTXT = SuspZoneSynthTXTDefault

        LameReqAction = LameReqActionEnum.Refuse
        LameReqSynthA = Nothing
        LameReqSynthAAAA = Nothing
        LameReqSynthMX = DomName.Root
        LameReqSynthTXT = LameReqSynthTXTDefault

        NXDomEnabled = False
        NXDomIPv4 = Nothing
        NXDomIPv6 = Nothing
        NXDomTXT = NXDomTXTDefault

        NXDomXNonWWW = False
        NXDomXAA = False
        NXDomXDnsBL = True
        NXDomXDoms = New Dictionary(Of DomName, Object)
        NXDomXIPs = New IPRangeList

        TSIGUpdateKeys = New Dictionary(Of DomName, TSIGKeyUpdate)

        RoundRobin = False
        SendNotify = True
        AutoRoot = True
        StdEmptyZones = True
        ' 1280 is also the value JsonMap falls back to when a stored payload of 0 is read.
        EDNSPayLoad = 1280
        BindVerEnable = False
        BindVerText = Nothing
        LCCEnabled = False
        LCCMax = 1200

        'Remote Access
        HTTPEnable = True
        HTTPPW = ""
        ' Loopback on port 8053 with the trailing slash that JsonMap would otherwise add.
        HttpPrefix = "http://127.0.0.1:8053/"
        HttpAuthMethod = 0
        HttpAuthUser = "admin"
        HttpAuthWinUser = False
        ' Overrides the field initializer (True), so a configuration built from defaults starts
        ' with CORS off.
        HttpCorsEnable = False
        HttpCorsOrigins = New List(Of String)
        HttpEnableV1 = False

        'Log
        LogDetail = True
        LogEDNS0 = False
        LogOut = True
        LogBlocked = True
        LogOnlyErrors = False
        LogIDNNative = False
        ALogSize = 100
        ALogBuffer = False
        LogDiskBegin = LogInterval.None
        LogDiskRecycle = LogInterval.None
        LogDir = AppDataDir & "\LogFiles"
        LogRaw = False
        LogHttpFullReq = False

        SyslogEnable = False
        SyslogServerIP = Nothing
        SyslogServerPort = 514

        WriteEvents = True
        ExcludeEvents = New List(Of Integer)

        RemoteManEnable = False
        RemoteManPort = 9053
        RemoteManIP = Nothing
        ' No remote management password until one is loaded. RemoteManIP = Nothing means
        ' RemoteManIPAny is True.
        RemoteManPW = Nothing
    End Sub

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the password with a fixed salt string appended. Both the JSON and
    ''' XML loaders call it for "#"-prefixed plain text values, so the same text always yields the
    ''' same stored hash and can be compared against later input.
    ''' </summary>
    Friend Shared Function ComputeRemoteManPwHash(ByVal pwStr As String) As Byte()
        Return SHA1Provider.ComputeHash(System.Text.Encoding.UTF8.GetBytes(pwStr & "Tordenskjold"))
    End Function

    ''' <summary>
    ''' Maps an external address to its internal alias. An address with no alias is returned
    ''' unchanged, so callers never get Nothing from this direction.
    ''' </summary>
    Public Function NATAliasLookup(ip As MyIPAddress) As MyIPAddress
        Dim res As MyIPAddress
        If NATAliases.TryGetValue(ip, res) Then Return res
        Return ip
    End Function
    ''' <summary>
    ''' Reverse direction, found by a linear scan of the values in key order. It returns the first
    ''' external address whose alias equals ip, or Nothing when none does, unlike the forward
    ''' lookup.
    ''' </summary>
    Public Function NATAliasLookupReverse(ip As MyIPAddress) As MyIPAddress
        For Each kvp In NATAliases
            If kvp.Value = ip Then
                Return kvp.Key
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a chain XOR: each output byte is the previous output byte (starting from 187) XORed
    ''' with the input byte, taking the input from last to first. For example {1,2} gives 2 xor 187
    ''' = 185, then 1 xor 185 = 184, so the result is base64 of {185,184}.
    ''' </summary>
    Private Function Scramble(data As Byte()) As String
        Dim res As Byte() = New Byte(data.Length - 1) {}
        Dim c As Byte = 187
        For i As Integer = 0 To data.Length - 1
            c = data(data.Length - i - 1) Xor c
            res(i) = c
        Next
        Return Convert.ToBase64String(res)
    End Function
    ''' <summary>
    ''' Undoes Scramble: each output byte is the current scrambled byte XORed with the previous
    ''' scrambled byte (187 for the first), written back from the end. Tracing {185,184}: 185 xor
    ''' 187 = 2 goes to res(1), then 184 xor 185 = 1 goes to res(0), which restores {1,2}. An empty
    ''' string gives an empty array.
    ''' </summary>
    Private Function DeScramble(s As String) As Byte()
        Dim data As Byte() = Convert.FromBase64String(s)
        Dim res As Byte() = New Byte(data.Length - 1) {}
        Dim b As Byte = 187
        For i As Integer = 0 To data.Length - 1
            res(data.Length - i - 1) = data(i) Xor b
            b = data(i)
        Next
        Return res
    End Function
    Private Shared Function MaskSizeFromIPv4(ip As Byte()) As Byte
        Dim i As Integer = 0
        Do While i <= 3
            Dim b As Byte = ip(i)
            If b <> 255 Then
                Dim j As Integer = 7
                Do While j >= 1
                    b >>= 1
                    If (b And 1) = 1 Then Return i * 8 + j
                    j -= 1
                Loop
                Return i * 8
            End If
            i += 1
        Loop
        Return 32
    End Function

    ''' <summary>
    ''' Serializes the whole object through JsonMap and stores it as the "options" setting. Anything
    ''' JsonMap does not map, such as ZoneFilePath_RETRO or the forwarding flags, is not saved.
    ''' </summary>
    Friend Sub SaveToDB()
        MyDatabase.UpdateSetting("options", JhJson.Serialize(Of SDNSMainOptions)(Me))
    End Sub

    ''' <summary>
    ''' Loads the legacy XML file from the application data folder, with plug-in settings, into a
    ''' new instance. The Boolean result of LoadFromXML is not checked, so the instance is returned
    ''' either way.
    ''' </summary>
    Friend Shared Function Load_RETRO() As SDNSMainOptions
        Dim res As New SDNSMainOptions
        Dim XmlConfig As New Xml.XmlDocument
        XmlConfig.Load(AppDataDir & "\sdnsplus.config.xml")
        res.LoadFromXML(XmlConfig, True)
        Return res
    End Function


    ''' <summary>
    ''' Returns False only when the document has no readable "config" element. Otherwise it applies
    ''' defaults, overlays each section that is present and returns True. Parse failures inside
    ''' sections not wrapped in Try propagate as exceptions.
    ''' </summary>
    Friend Function LoadFromXML(doc As Xml.XmlDocument, Optional LoadPlugIns As Boolean = False) As Boolean
        Dim e As Xml.XmlElement
        Try
            e = doc.Item("config")
        Catch
            Return False
        End Try
        If e Is Nothing Then Return False


        ' Must run before any section is read: every attribute lookup below falls back to the
        ' current field value, so these defaults become the values for anything missing.
        LoadDefaults()


        Dim xmlVer As New System.Version(JHXML.GetAttrStr(e, "Version", "1.0.0.0"))

        Dim s As String
        Dim p As Xml.XmlElement

        'general
        p = e.Item("General")
        If p IsNot Nothing Then
            If p.HasAttribute("ServerName") Then DomName.TryParse(p.GetAttribute("ServerName"), ServerName)
            TrayBar = JHXML.GetAttrBool(p, "TrayBar", TrayBar)
        End If

        Dim dns As Xml.XmlElement = e.Item("DNS")
        If dns IsNot Nothing Then

            p = dns.Item("Inbound")
            If p IsNot Nothing Then
                Dim port As UInt16 = JHXML.GetAttrInt(p, "Port", 53)
                ' An Inbound element replaces the default endpoint list entirely. ListenAll
                ' (default True) gives one any-address endpoint; otherwise each listed IP gets its
                ' own endpoint on the same port.
                InboundEndPoints.Clear()
                If JHXML.GetAttrBool(p, "ListenAll", True) Then
                    InboundEndPoints.Add(New InboundEndPoint With {
                            .Type = InboundEndPoint.EpType.DNS,
                            .IPAnyAny = True,
                            .Port = port})
                Else
                    For Each ip In IPListFromXML(p)
                        InboundEndPoints.Add(New InboundEndPoint With {
                               .Type = InboundEndPoint.EpType.DNS,
                               .IP = ip,
                               .Port = port
                        })
                    Next
                End If
                MaxInTCP = JHXML.GetAttrInt(p, "MaxTCP", MaxInTCP)
                RoundRobin = JHXML.GetAttrBool(p, "RoundRobin", RoundRobin)
            End If

            p = dns.Item("Outbound")
            If p IsNot Nothing Then
                ResolveOverIPv4 = JHXML.GetAttrBool(p, "ViaIPv4", ResolveOverIPv4)
                ResolveOverIPv6 = JHXML.GetAttrBool(p, "ViaIPv6", ResolveOverIPv6)
                MyIPv4.TryParse(JHXML.GetAttrStr(p, "FromIPv4", ""), ResolveFromIPv4)
                MyIPv6.TryParse(JHXML.GetAttrStr(p, "FromIPv6", ""), ResolveFromIPv6)
                ' Four layouts for the source port. Current files hold PortUDPRandom and PortUDP
                ' directly. UDPPortPreAlloc is the inverse of random. For the two older layouts,
                ' PortUDP = 0 means random with the port reset to 35053, and any other value means
                ' a fixed port.
                If p.HasAttribute("PortUDPRandom") Then 'this version
                    DNSFromRandomPort = JHXML.GetAttrBool(p, "PortUDPRandom", DNSFromRandomPort)
                    DNSFromPort = JHXML.GetAttrInt(p, "PortUDP", DNSFromPort)
                ElseIf p.HasAttribute("UDPPortPreAlloc") Then
                    DNSFromRandomPort = Not JHXML.GetAttrBool(p, "UDPPortPreAlloc", Not DNSFromRandomPort)
                    DNSFromPort = JHXML.GetAttrInt(p, "UDPPortFirst", DNSFromPort)
                ElseIf p.HasAttribute("PortCount") Then
                    DNSFromPort = JHXML.GetAttrInt(p, "PortUDP", DNSFromPort)
                    If DNSFromPort = 0 Then
                        DNSFromRandomPort = True
                        DNSFromPort = 35053
                    Else
                        DNSFromRandomPort = False
                    End If
                Else
                    DNSFromPort = JHXML.GetAttrInt(p, "PortUDP", DNSFromPort)
                    If DNSFromPort = 0 Then
                        DNSFromRandomPort = True
                        DNSFromPort = 35053
                    Else
                        DNSFromRandomPort = False
                    End If
                End If
                MatchResponseIP = JHXML.GetAttrBool(p, "MatchResponseIP", MatchResponseIP)
                IgnoreNoQSect = JHXML.GetAttrBool(p, "IgnoreNoQSect", IgnoreNoQSect)
            End If

            p = dns.Item("Recursion")
            If p IsNot Nothing Then
                RecurACL = IPACL.FromXML(p)
                MaxActDNSReq = JHXML.GetAttrInt(p, "MaxParallel", MaxActDNSReq)
                ' Recursion repeats the Outbound attributes, and Misc later reads MatchResponseIP
                ' again, so the last section present decides the value.
                MatchResponseIP = JHXML.GetAttrBool(p, "MatchResponseIP", MatchResponseIP)
                IgnoreNoQSect = JHXML.GetAttrBool(p, "IgnoreNoQSect", IgnoreNoQSect)
                Dns0x20 = JHXML.GetAttrBool(p, "Dns0x20", Dns0x20)
                ' With Dns0x20 on, IgnoreNoQSect is forced to True whatever the file says.
                If Dns0x20 Then IgnoreNoQSect = True
            End If

            p = dns.Item("Forwarding")
            If p IsNot Nothing Then
                ExtForwarding = False
                ShadowForwarding = False

                For Each n As Xml.XmlElement In JHXML.GetChildElementsByName(p, "Forward")
                    Dim zf As Forwarder = New Forwarder
                    zf.Name = DomName.Parse(n.GetAttribute("domain"), True)
                    zf.Extended = JHXML.GetAttrBool(n, "extended")
                    zf.Shadow = JHXML.GetAttrBool(n, "shadow")
                    ' Before 5.4 shadowAA was an integer, and values below 3 mean True: "1" gives
                    ' True, while "3" or a missing attribute (default 3) gives False. Newer files
                    ' store a Boolean.
                    If xmlVer.Major < 5 Or (xmlVer.Major = 5 And xmlVer.Minor < 4) Then
                        zf.ShadowAA = JHXML.GetAttrInt(n, "shadowAA", 3) < 3
                    Else
                        zf.ShadowAA = JHXML.GetAttrBool(n, "shadowAA")
                    End If
                    zf.IPList = New JHSortedList(Of MyIPAddress)
                    For Each ipElem As Xml.XmlElement In JHXML.GetChildElementsByName(n, "ip")
                        zf.IPList.Add(MyIPAddress.Parse(ipElem.InnerText))
                    Next
                    ' Adding a domain that is already present throws and ends the load, since this
                    ' loop is not inside a Try.
                    Forwarders.Add(zf.Name, zf)
                    If zf.Extended Then ExtForwarding = True
                    If zf.Shadow Then ShadowForwarding = True
                Next
            End If

            p = dns.Item("ResponseFiltering")
            If p IsNot Nothing Then
                RespFiltEnable = JHXML.GetAttrBool(p, "Enabled", RespFiltEnable)
                RespFiltRemove = IPACL.FromXML(p.Item("Remove")).Items
                RespFiltTrust = IPACL.FromXML(p.Item("Trusted")).Items
            End If

            p = dns.Item("Caching")
            If p IsNot Nothing Then
                CacheEnabled = JHXML.GetAttrBool(p, "Enabled", CacheEnabled)
                CacheTTLMax = JHXML.GetAttrInt(p, "MaxTTL", CacheTTLMax)
                CacheTTLMaxNeg = JHXML.GetAttrInt(p, "MaxNegativeTTL", CacheTTLMaxNeg)
                CacheTTLMin = JHXML.GetAttrInt(p, "MinTTL", CacheTTLMin)
                CacheSize = JHXML.GetAttrInt(p, "MaxRecords", CacheSize)
                CacheReload = JHXML.GetAttrBool(p, "Reload", CacheReload)
            End If

            ' The zone file path is only read from files older than 5.4.
            If xmlVer < New System.Version(5, 4) Then
                p = dns.Item("DataFiles")
                If p IsNot Nothing Then
                    If p.HasAttribute("Path") Then
                        ZoneFilePath_RETRO = p.GetAttribute("Path")
                    End If
                End If
            End If

            p = dns.Item("ZoneTransfers")
            If p IsNot Nothing Then
                ' Before 5.2.25 the ZoneTransfers element itself was the IP ACL and held no keys.
                ' Later versions have AllowKeys and AllowIPs children.
                If xmlVer < New System.Version(5, 2, 25) Then
                    ZTAllow = IPACL.FromXML(p)
                Else
                    ZTAllowKeys = New Dictionary(Of DomName, TSIGKey)
                    ' Any exception while reading keys ends the loop silently. Keys already added
                    ' stay, and the ones after the failing key are not loaded.
                    Try
                        For Each keyElem As Xml.XmlElement In JHXML.GetChildElementsByName(p.Item("AllowKeys"), "Key")
                            Dim zk As TSIGKey = New TSIGKey
                            zk.Name = DomName.Parse(keyElem.GetAttribute("Name"), True)
                            zk.Algorithm = TSIGKey.AlgoFromFile(keyElem.GetAttribute("Algorithm"))
                            s = keyElem.GetAttribute("Secret")
                            ' Before 5.2.26 the secret is plain base64. Later it is either "#"
                            ' plus base64 or scrambled text handled by DeScramble.
                            If xmlVer < New System.Version(5, 2, 26) Then
                                zk.SecretBase64 = s
                            Else
                                If s.StartsWith("#") Then 'version 5.2 beta, base64 value was same as database value
                                    zk.SecretBase64 = s.Substring(1)
                                Else 'Version > 5.2, secret is now scrambled data (single byte XOR scramble & BASE64 encoding)
                                    zk.Secret = DeScramble(s)
                                End If
                            End If
                            Me.ZTAllowKeys.Add(zk.Name, zk)
                        Next
                    Catch
                    End Try
                    Try
                        ZTAllow = IPACL.FromXML(p.Item("AllowIPs"))
                    Catch
                    End Try
                End If
                ZTOneRecPerMsg = JHXML.GetAttrBool(p, "OneRecPerMsg", ZTOneRecPerMsg)
            End If

            p = dns.Item("MasterSlave")
            If p IsNot Nothing Then
                ' IPListFromXML returns an empty list for a missing Slaves element. GetAttrBool is
                ' also given that element, which may be Nothing.
                SlaveServers = IPListFromXML(p.Item("Slaves"))
                SlavesUnsignedZT = JHXML.GetAttrBool(p.Item("Slaves"), "UnsignedZT", SlavesUnsignedZT)

                MasterServers = New Dictionary(Of MyIPAddress, MasterServer)
                ' Pre-5.2.25 masters are bare IPs with no key, and the verify interval sits on the
                ' MasterSlave element. Later each Server element may carry a TSIG key, and the
                ' interval sits on Masters.
                If xmlVer < New System.Version(5, 2, 25) Then
                    For Each ip As MyIPAddress In IPListFromXML(p.Item("Masters"))
                        MasterServers.Add(ip, New MasterServer With {.IPAddr = ip})
                    Next
                    ' Enforces a minimum of 3600: a stored 600 becomes 3600, while 86400 stays as
                    ' it is.
                    SlaveVerifyIV = Math.Max(3600, JHXML.GetAttrInt(p, "SlaveVerifyIV", SlaveVerifyIV))
                Else
                    For Each serverElem As Xml.XmlElement In JHXML.GetChildElementsByName(p.Item("Masters"), "Server")
                        ' Each master is parsed in its own Try, so a bad entry or a repeated IP
                        ' skips only that server.
                        Try
                            Dim m As New MasterServer
                            m.IPAddr = MyIPAddress.Parse(serverElem.GetAttribute("IP"))
                            If serverElem.HasAttribute("KeyName") Then 'Has Key Info
                                m.Key = New TSIGKey With {
                                    .Name = DomName.Parse(serverElem.GetAttribute("KeyName"), True),
                                    .Algorithm = TSIGKey.AlgoFromFile(serverElem.GetAttribute("KeyAlgorithm"))
                                }
                                s = serverElem.GetAttribute("KeySecret")
                                If xmlVer < New System.Version(5, 2, 26) Then
                                    m.Key.SecretBase64 = s
                                Else
                                    If s.StartsWith("#") Then 'version 5.2 beta, base64 value was same as database value
                                        m.Key.SecretBase64 = s.Substring(1)
                                    Else 'Version > 5.2, secret is now scrambled data (single byte XOR scramble & BASE64 encoding)
                                        m.Key.Secret = DeScramble(s)
                                    End If
                                End If
                            End If
                            MasterServers.Add(m.IPAddr, m)
                        Catch
                        End Try
                    Next
                    SlaveVerifyIV = Math.Max(3600, JHXML.GetAttrInt(p.Item("Masters"), "VerifyIV", SlaveVerifyIV))
                End If
            End If

            p = dns.Item("SecondaryZones")
            If p IsNot Nothing Then
                OnlyPrimIPNotify = JHXML.GetAttrBool(p, "OnlyPrimIPNotify", OnlyPrimIPNotify)
                UseIXFR = JHXML.GetAttrBool(p, "UseIXFR", UseIXFR)
                MinSOARefresh = JHXML.GetAttrInt(p, "MinSOARefresh", MinSOARefresh)
                MinSOARetry = JHXML.GetAttrInt(p, "MinSOARetry", MinSOARetry)
                MinSOAExpire = JHXML.GetAttrInt(p, "MinSOAExpire", MinSOAExpire)
                ZTMaxSockets = JHXML.GetAttrInt(p, "MaxParallel", ZTMaxSockets)
                ExpiredRetry = JHXML.GetAttrInt(p, "ExpiredRetry", ExpiredRetry)
                RefreshPerSec = JHXML.GetAttrInt(p, "RefreshPerSec", RefreshPerSec)
            End If

            p = dns.Item("ZoneVersions")
            If p IsNot Nothing Then
                ' The fallback is the literal 25 rather than the current field, which has the same
                ' value after LoadDefaults.
                ZoneVersionsKeep = JHXML.GetAttrInt(p, "Retain", 25)
            End If


            p = dns.Item("NATIPAlias")
            If p IsNot Nothing Then
                NatAliasEnable = JHXML.GetAttrBool(p, "Enabled", NatAliasEnable)
                Dim aliasesElem As Xml.XmlElement = p.Item("Aliases")
                If aliasesElem IsNot Nothing Then
                    ' The alias table is replaced only when an Aliases element exists. Otherwise
                    ' the empty default table stays.
                    Me.NATAliases = New SortedList(Of MyIPAddress, MyIPAddress)
                    For Each aliasElem As Xml.XmlElement In JHXML.GetChildElementsByName(aliasesElem, "Alias")
                        NATAliases.Add(MyIPAddress.Parse(aliasElem.GetAttribute("External")), MyIPAddress.Parse(aliasElem.GetAttribute("Internal")))
                    Next
                End If
                NatAliasACL = IPACL.FromXML(p.Item("LANIPs")).Items
                NatAliasSelf = JHXML.GetAttrBool(p, "SelfOnLAN", NatAliasSelf)
            End If

            p = dns.Item("AutoSPF")
            If p IsNot Nothing Then
                AutoSPFEnabled = JHXML.GetAttrBool(p, "Missing", AutoSPFEnabled)
                AutoSPFData = JHXML.GetAttrStr(p, "MissingData", AutoSPFData)
                AutoSPFTTL = JHXML.GetAttrInt(p, "MissingTTL", AutoSPFTTL)
            End If

            p = dns.Item("SuspendedZones")
            If p IsNot Nothing Then
                ' The raw integer is assigned to the enum, so its value must be one of 0, 1 or 3
                ' to match a named action.
                SuspZoneAction = JHXML.GetAttrInt(p, "Action", SuspZoneAction)
                If p.HasAttribute("SynthA") Then MyIPv4.TryParse(p.GetAttribute("SynthA"), SuspZoneSynthA)
                If p.HasAttribute("SynthAAAA") Then MyIPv6.TryParse(p.GetAttribute("SynthAAAA"), SuspZoneSynthAAAA)
                If p.HasAttribute("SynthMX") Then DomName.TryParse(p.GetAttribute("SynthMX"), SuspZoneSynthMX)
                If p.HasAttribute("SynthTXT") Then SuspZoneSynthTXT = DNSCharStr.Parse(p.GetAttribute("SynthTXT"))
            End If

            p = dns.Item("LameRequests")
            If p IsNot Nothing Then
                LameReqAction = JHXML.GetAttrInt(p, "Action", LameReqAction)
                If p.HasAttribute("SynthA") Then MyIPv4.TryParse(p.GetAttribute("SynthA"), LameReqSynthA)
                If p.HasAttribute("SynthAAAA") Then MyIPv6.TryParse(p.GetAttribute("SynthAAAA"), LameReqSynthAAAA)
                If p.HasAttribute("SynthMX") Then DomName.TryParse(p.GetAttribute("SynthMX"), LameReqSynthMX)
                If p.HasAttribute("SynthTXT") Then LameReqSynthTXT = DNSCharStr.Parse(p.GetAttribute("SynthTXT"))
            End If

            p = dns.Item("NXDomain")
            If p IsNot Nothing Then
                NXDomEnabled = JHXML.GetAttrBool(p, "Enabled", NXDomEnabled)
                If p.HasAttribute("IPv4") Then MyIPv4.TryParse(p.GetAttribute("IPv4"), NXDomIPv4)
                If p.HasAttribute("IPv6") Then MyIPv6.TryParse(p.GetAttribute("IPv6"), NXDomIPv6)
                If p.HasAttribute("TXT") Then NXDomTXT = DNSCharStr.Parse(p.GetAttribute("TXT"))
                'Exceptions
                NXDomXNonWWW = JHXML.GetAttrBool(p, "OnlyWWW", NXDomXNonWWW)
                ' The attribute name changed at 5.2.107: older files use "OnlyNonAA" and newer
                ' ones "ExceptAA", both read into NXDomXAA.
                NXDomXAA = JHXML.GetAttrBool(p, If(xmlVer < New System.Version(5, 2, 107), "OnlyNonAA", "ExceptAA"), NXDomXAA)
                NXDomXDnsBL = JHXML.GetAttrBool(p, "ExceptDNSBL", NXDomXDnsBL)
                Dim exceptElem As Xml.XmlElement
                exceptElem = p.Item("ExceptIPs")
                If exceptElem IsNot Nothing Then
                    NXDomXIPs = IPACL.FromXML(exceptElem).Items
                End If
                exceptElem = p.Item("ExceptDomains")
                If exceptElem IsNot Nothing Then
                    Me.NXDomXDoms = New Dictionary(Of DomName, Object)
                    ' Only child elements named "domain" (in any letter case) whose text parses
                    ' are added. Other nodes and unparsable names are skipped silently, though a
                    ' repeated name still throws.
                    For Each node As Object In exceptElem.ChildNodes
                        If TypeOf node Is Xml.XmlElement Then
                            Dim domainElem As Xml.XmlElement = DirectCast(node, Xml.XmlElement)
                            Dim d As DomName
                            If domainElem.Name.ToLower = "domain" AndAlso DomName.TryParse(domainElem.InnerText, d, True) Then
                                NXDomXDoms.Add(d, Nothing)
                            End If
                        End If
                    Next
                End If
            End If

            ' The element holding update keys was renamed at 5.2.26, so the version picks which
            ' name to look for.
            If xmlVer < New System.Version(5, 2, 26) Then
                p = dns.Item("TSIGKeys")
            Else
                p = dns.Item("TSIGUpdates")
            End If
            If p IsNot Nothing Then
                For Each keyElem As Xml.XmlElement In JHXML.GetChildElementsByName(p, "Key")
                    Dim zk As New TSIGKeyUpdate
                    zk.Name = DomName.Parse(keyElem.GetAttribute("Name"))

                    ' Old update keys are always MD5 with the secret in "Value". Newer ones name
                    ' the algorithm and are skipped when it is unknown. Unlike the zone transfer
                    ' keys, the "#" check applies to both cases.
                    If xmlVer < New System.Version(5, 2, 26) Then
                        zk.Algorithm = TSIGKey.Algo.MD5
                        s = keyElem.GetAttribute("Value")
                    Else
                        zk.Algorithm = TSIGKey.AlgoFromFile(JHXML.GetAttrStr(keyElem, "Algorithm", ""))
                        If zk.Algorithm = TSIGKey.Algo.Unknown Then Continue For
                        s = keyElem.GetAttribute("Secret")
                    End If
                    If s.StartsWith("#") Then 'version 5.2 beta, base64 value was same as database value
                        zk.SecretBase64 = s.Substring(1)
                    Else 'Version > 5.2, secret is now scrambled data (single byte XOR scramble & BASE64 encoding)
                        zk.Secret = DeScramble(s)
                    End If

                    ' Domains are read only when the key is limited to something other than Any.
                    zk.AllowUpdate = JHXML.GetAttrInt(keyElem, "AllowUpdate", TSIGKeyUpdate.UpdateType.Any)
                    If zk.AllowUpdate <> TSIGKeyUpdate.UpdateType.Any Then
                        For Each domainElem As Xml.XmlElement In JHXML.GetChildElementsByName(keyElem, "Domain")
                            zk.Domains.Add(DomName.Parse(domainElem.InnerText, True))
                        Next
                    End If

                    Me.TSIGUpdateKeys.Add(zk.Name, zk)
                Next
            End If

            p = dns.Item("Misc")
            If p IsNot Nothing Then
                RoundRobin = JHXML.GetAttrBool(p, "RoundRobin", RoundRobin)
                SendNotify = JHXML.GetAttrBool(p, "SendNotify", SendNotify)
                AutoRoot = JHXML.GetAttrBool(p, "AutoUpdateRoot", AutoRoot)
                StdEmptyZones = JHXML.GetAttrBool(p, "StandardEmptyZones", StdEmptyZones)
                EDNSPayLoad = JHXML.GetAttrInt(p, "EDNSPayLoad", EDNSPayLoad)
                BindVerEnable = JHXML.GetAttrBool(p, "BINDVer", BindVerEnable)
                BindVerText = DNSCharStr.Parse(JHXML.GetAttrStr(p, "BINDVerTXT", ""))
                LCCEnabled = JHXML.GetAttrBool(p, "LCC", LCCEnabled)
                LCCMax = JHXML.GetAttrInt(p, "LCCMax", LCCMax)


                ' Files with the legacy IgnoreRootRequests attribute map it onto the newer
                ' root-query setting (True gives 1, False gives 0) and reset the ANY-query and
                ' logging settings. Newer files read all four directly with fallbacks of 0 and
                ' False.
                If p.HasAttribute("IgnoreRootRequests") Then 'retro support

                    UdpRootProc = If(JHXML.GetAttrBool(p, "IgnoreRootRequests", False), 1, 0)
                    UdpRootLog = False
                    UdpAnyProc = 0
                    UdpAnyLog = False

                Else

                    UdpRootProc = JHXML.GetAttrInt(p, "UdpRootProc", 0)
                    UdpRootLog = JHXML.GetAttrBool(p, "UdpRootLog", False)
                    UdpAnyProc = JHXML.GetAttrInt(p, "UdpAnyProc", 0)
                    UdpAnyLog = JHXML.GetAttrBool(p, "UdpAnyLog", False)

                End If


                MatchResponseIP = JHXML.GetAttrBool(p, "MatchResponseIP", MatchResponseIP)
            End If

        End If


        If LoadPlugIns Then
            ' When plug-ins are requested, the global plug-in settings are always replaced by a
            ' fresh instance, even if the file has no PlugIns element.
            Module1.AppPlugInsSettings = New PlugInsSettings
            p = e.Item("PlugIns")
            If p IsNot Nothing Then
                Module1.AppPlugInsSettings.LoadFromXML(p, xmlVer)
            End If
        End If


        p = e.Item("HTTPAPI")
        If p IsNot Nothing Then
            HTTPEnable = JHXML.GetAttrBool(p, "Enabled", HTTPEnable)
            s = p.GetAttribute("Password")
            ' A password starting with "#" is taken as plain text after it. Anything else,
            ' including an empty attribute, goes through DeScramble and UTF-8 decoding.
            If Left(s, 1) = "#" Then
                HTTPPW = s.Substring(1)
            Else
                HTTPPW = System.Text.Encoding.UTF8.GetString(DeScramble(s))
            End If

            ' If the HTTP ACL does not admit every address, the API is turned off, whatever the
            ' Enabled attribute said.
            If Not IPACL.FromXML(p.Item("ACL")).AllIn Then
                HTTPEnable = False
            End If

            If xmlVer < New System.Version(5, 3, 0) Then
                Dim WAll As Boolean
                Dim LocalIP As MyIPAddress
                Dim LocalPort As Integer
                If p.GetAttribute("IP") = "*" Then
                    WAll = True
                Else
                    If MyIPAddress.TryParse(p.GetAttribute("IP"), LocalIP) Then
                        WAll = LocalIP = MyIPv4.Any Or LocalIP = MyIPv6.Any
                    End If
                End If
                LocalPort = JHXML.GetAttrInt(p, "Port", LocalPort)
                Me.HttpPrefix = "http://" & (If(WAll, "*", LocalIP.ToString)) & If(LocalPort <> 80, ":" & LocalPort, "")
                Me.HttpAuthMethod = If(HTTPPW.Length = 0, 0, 1)
                Me.HttpAuthWinUser = False
                Me.HttpAuthUser = "admin"
            Else
                Me.HttpPrefix = JHXML.GetAttrStr(p, "Prefix", Me.HttpPrefix)
                Me.HttpAuthMethod = JHXML.GetAttrInt(p, "Auth", Me.HttpAuthMethod)
                Me.HttpAuthWinUser = JHXML.GetAttrBool(p, "WinUser", Me.HttpAuthWinUser)
                Me.HttpAuthUser = JHXML.GetAttrStr(p, "UserID", Me.HttpAuthUser)
            End If
            ' These three attributes are read for every file version. The origins string is split
            ' on commas into separate entries, and V1 follows HTTPEnable as already adjusted by
            ' the ACL check.
            Me.HttpCorsEnable = JHXML.GetAttrBool(p, "CorsEnable", True)
            Me.HttpCorsOrigins = New List(Of String)(JHXML.GetAttrStr(p, "CorsOrigins", "https://dnsconsole.example").Split(","c))
            Me.HttpEnableV1 = JHXML.GetAttrBool(p, "EnableV1", Me.HTTPEnable)
        End If

        p = e.Item("Log")
        If p IsNot Nothing Then
            Dim p2 As Xml.XmlElement
            p2 = p.Item("Details")
            If p2 IsNot Nothing Then
                LogDetail = JHXML.GetAttrBool(p2, "Records", LogDetail)
                LogEDNS0 = JHXML.GetAttrBool(p2, "EDNS0", LogEDNS0)
                LogOut = JHXML.GetAttrBool(p2, "Outgoing", LogOut)
                LogBlocked = JHXML.GetAttrBool(p2, "Blocked", LogBlocked)
                LogOnlyErrors = JHXML.GetAttrBool(p2, "OnlyErrors", LogOnlyErrors)
                LogIDNNative = JHXML.GetAttrBool(p2, "IDNNative", LogIDNNative)
            End If
            p2 = p.Item("Files")
            If p2 IsNot Nothing Then
                LogDiskBegin = JHXML.GetAttrInt(p2, "Begin", LogDiskBegin)
                LogDiskRecycle = JHXML.GetAttrInt(p2, "Recycle", LogDiskRecycle)
                LogRaw = JHXML.GetAttrBool(p2, "Raw", LogRaw)
                LogHttpFullReq = JHXML.GetAttrBool(p2, "HttpFullReq", LogHttpFullReq)
                If p2.HasAttribute("Path") Then
                    LogDir = p2.GetAttribute("Path")
                End If
            End If
            p2 = p.Item("SyslogServer")
            If p2 IsNot Nothing Then
                SyslogEnable = JHXML.GetAttrBool(p2, "Enabled", SyslogEnable)
                If p2.HasAttribute("IP") Then
                    ' An IP attribute that fails to parse throws here. Without any IP, syslog is
                    ' forced off below.
                    SyslogServerIP = MyIPAddress.Parse(p2.GetAttribute("IP"))
                End If
                SyslogServerPort = JHXML.GetAttrInt(p2, "Port", SyslogServerPort)
                If SyslogServerIP Is Nothing Then
                    SyslogEnable = False
                End If
            End If
            p2 = p.Item("ActiveLog")
            If p2 IsNot Nothing Then
                ALogSize = JHXML.GetAttrInt(p2, "Lines", ALogSize)
                ALogBuffer = JHXML.GetAttrBool(p2, "Buffer", ALogBuffer)
            End If
            p2 = p.Item("WinEvents")
            If p2 IsNot Nothing Then
                WriteEvents = JHXML.GetAttrBool(p2, "Write", WriteEvents)
                ExcludeEvents = New List(Of Integer)
                s = JHXML.GetAttrStr(p2, "Exclude", "")
                If s.Length > 0 Then
                    ' The Exclude list is comma-separated, so "1,2,3" becomes {1, 2, 3}.
                    ' Int32.Parse throws on any non-numeric item.
                    Dim values As String() = s.Split(","c)
                    For i As Integer = 0 To values.Length - 1
                        ExcludeEvents.Add(Int32.Parse(values(i)))
                    Next
                End If
            End If
        End If


        p = e.Item("RemoteMan")
        If p IsNot Nothing Then
            RemoteManEnable = JHXML.GetAttrBool(p, "Enabled", RemoteManEnable)
            s = JHXML.GetAttrStr(p, "IP", "*")
            ' "*" (the default) and the IPv4 or IPv6 any-address all end up as Nothing, which
            ' RemoteManIPAny reports as True.
            RemoteManIP = If(s = "*", Nothing, MyIPAddress.Parse(s))
            If RemoteManIP IsNot Nothing Then
                If RemoteManIP = MyIPv4.Any OrElse RemoteManIP = MyIPv6.Any Then
                    RemoteManIP = Nothing
                End If
            End If
            RemoteManPort = JHXML.GetAttrInt(p, "Port", RemoteManPort)
            s = p.GetAttribute("Password")
            ' An empty or missing password keeps the default Nothing. "#" marks plain text that is
            ' hashed here, while any other value is the base64 of an existing hash.
            If Not String.IsNullOrEmpty(s) Then
                If s(0) = "#"c Then 'Version 5.4 & above (6.0b 2012/02/28 comp.)
                    RemoteManPW = ComputeRemoteManPwHash(s.Substring(1))
                Else 'Version > 6.0b 2012/02/28 comp.
                    RemoteManPW = Convert.FromBase64String(s)
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns an empty list for a missing element, so callers can pass p.Item(...) results without
    ''' checking them. Each "ip" child is parsed with MyIPAddress.Parse, which throws on bad text.
    ''' </summary>
    Public Function IPListFromXML(elem As Xml.XmlElement) As JHSortedList(Of MyIPAddress)
        Dim res As New JHSortedList(Of MyIPAddress)
        If elem Is Nothing Then Return res
        For Each ipElem As Xml.XmlElement In JHXML.GetChildElementsByName(elem, "ip")
            res.Add(MyIPAddress.Parse(ipElem.InnerText))
        Next
        IPListFromXML = res
    End Function


    ''' <summary>
    ''' One forwarding rule: the domain it covers, the upstream IPs and its mode flags. Its Name is
    ''' also its key in SDNSMainOptions.Forwarders.
    ''' </summary>
    Public Class Forwarder
        Inherits JhJsonMappable

        Friend Name As DomName
        Friend IPList As JHSortedList(Of MyIPAddress)
        Friend Extended As Boolean
        Friend Shadow As Boolean
        Friend ShadowAA As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The flags use False as their default, and the IPs are an array of strings parsed back
        ''' into a sorted list.
        ''' </summary>
        Public Overrides Sub JsonMap(m As JhJson.Mapper)
            m.Map("Domain", Name)
            m.MapDef("Extended", Extended, False)
            m.MapDef("Shadow", Shadow, False)
            m.MapDef("ShadowAA", ShadowAA, False)
            m.MapStringArray(Of JHSortedList(Of MyIPAddress))("IP", IPList,
                                                              Function(lst) lst,
                                                              Function(col) (From a In col Select MyIPAddress.Parse(a)).ToJHSortedList())
        End Sub
    End Class

    ''' <summary>
    ''' A master server address with an optional TSIG key. Sorting and comparison use the address
    ''' only, so the key plays no part in ordering.
    ''' </summary>
    Friend Class MasterServer
        Inherits JhJsonMappable
        Implements IComparable(Of MasterServer)

        Friend IPAddr As MyIPAddress
        Friend Key As TSIGKey

        Public Overrides Function ToString() As String
            If Key IsNot Nothing Then
                Return IPAddr.ToString & " (" & Key.Name.ToString(False) & ")"
            Else
                Return IPAddr.ToString
            End If
        End Function

        ''' <summary>
        ''' Delegates to the address comparison, so two masters with the same IP compare equal even
        ''' if their keys differ.
        ''' </summary>
        Public Function CompareTo(other As MasterServer) As Integer Implements IComparable(Of MasterServer).CompareTo
            Return Me.IPAddr.CompareTo(other.IPAddr)
        End Function

        ''' <summary>
        ''' The key may be null; MapDefNull takes null as its missing or default state.
        ''' </summary>
        Public Overrides Sub JsonMap(m As JhJson.Mapper)
            m.Map("IP", IPAddr)
            m.MapDefNull(Of TSIGKey)("TSigKey", Key)
        End Sub
    End Class

    ''' <summary>
    ''' A plain address-and-prefix-length pair with no behavior of its own.
    ''' </summary>
    Friend Class IpAndSubnet
        Friend IP As MyIPAddress
        Friend MaskSize As Byte
    End Class

End Class

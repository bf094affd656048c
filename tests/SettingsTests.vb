Imports System.Web.Script.Serialization

Public Class SettingsTests
    ''' <summary>
    ''' Each member, read by a standard parser and written again compactly, against its expected
    ''' JSON text.
    ''' </summary>
    Private Shared Sub AssertMembers(setting As Object, ParamArray expected As String())
        ' The setting is a parsed JSON object, and expected alternates a member name with its JSON
        ' text.
        Dim o = DirectCast(setting, Dictionary(Of String, Object)), js As New JavaScriptSerializer
        ' Pairs are walked two at a time: element 0 is a name, element 1 its text, then 2 and 3,
        ' and so on.
        For i = 0 To expected.Length - 1 Step 2
            Assert.True(o.ContainsKey(expected(i)), expected(i))
            Assert.Equal(expected(i) & "=" & expected(i + 1), expected(i) & "=" & js.Serialize(o(expected(i))))
        Next
    End Sub

    <Fact>
    Public Sub OptionsCarryTheValuesOfTheConfigFile()
        ' Member names are flattened as section, subsection and name joined by underscores. Each
        ' expected value is what the sample v5 config holds after conversion: address lists become
        ' Match and Items objects, single addresses, CIDR blocks and dash ranges keep their text
        ' form, and key secrets are written as Base64.
        AssertMembers(Setting("options"),
            "General_Name", """ns1.example.com""", "General_TrayBar", "false",
            "DNS_In_EndPoints", "[{""type"":""DNS"",""port"":5353,""ip"":""192.0.2.1""},{""type"":""DNS"",""port"":5353,""ip"":""2001:db8::1""}]",
            "DNS_In_MaxTCP", "50", "DNS_Out_FromIPv6", """2001:db8::1""", "DNS_Out_PortUDPRandom", "false", "DNS_Out_PortUDP", "40053",
            "DNS_Recursion_Allow", "{""Match"":""Some"",""Items"":[""127.0.0.1"",""192.168.0.0/16"",""10.0.0.1-10.0.0.50"",""::1""]}",
            "DNS_Recursion_DNS0x20", "false", "DNS_RespFilter_Trust", "[""10.20.0.0/16""]", "DNS_Cache_MaxTTL", "86400", "DNS_Cache_Reload", "true",
            "DNS_ZoneTransfer_Keys", "[{""Name"":""xfr-key.example.com"",""Algorithm"":""HMAC-SHA256"",""Secret"":""M4A/9K2hwLAEid/fEnD9V/9MmsnpX0EtlXdIF9A4Tif=""}]",
            "DNS_ZoneTransfer_IPs", "{""Match"":""Some"",""Items"":[""192.0.2.2"",""198.51.100.0/24""]}",
            "DNS_MasterSlave_Slaves", "[""192.0.2.2"",""198.51.100.2""]", "DNS_MasterSlave_Unsigned", "false",
            "DNS_MasterSlave_Masters", "[{""IP"":""192.0.2.53"",""TSigKey"":{""Name"":""master-key.example.com"",""Algorithm"":""HMAC-SHA512"",""Secret"":""f3G3jikrThoXWvbReUZo18mmn7HSwwYdC/QRYEajKP8ECsIaTRlffcEf2qb4+joSsfIz21qBFz1sdUfc7vk6Uz==""}},{""IP"":""2001:db8::53""}]",
            "DNS_Secondary_MinSOARefresh", "300", "DNS_Secondary_OnlyPrimIPNotify", "true",
            "DNS_SuspZone_Action", """Synth""", "DNS_SuspZone_SynthA", """192.0.2.250""", "DNS_SuspZone_SynthTXT", """This zone is suspended""",
            "DNS_AutoSPF_Data", """v=spf1 a mx ip4:192.0.2.0/24 -all""",
            "DNS_TSIGUpdate_Keys", "[{""KeyName"":""dhcp-update.example.com"",""Algorithm"":""HMAC-SHA384"",""Secret"":""GeHxt0yPRJZlrzegfxKwQJ/uu2r0G2dhZwVLOEUvDDyRZfRro8PIoikH1JjC9SM3"",""Update"":""ListSub"",""Domains"":[""dyn.example.com"",""2.0.192.in-addr.arpa""]}]",
            "DNS_ZoneVersions", "10",
            "DNS_Forward", "[{""Domain"":""corp.example"",""Extended"":true,""IP"":[""10.1.1.1"",""10.1.1.2""]},{""Domain"":""partner.example.net"",""Shadow"":true,""ShadowAA"":true,""IP"":[""203.0.113.53""]}]",
            "DNS_Lame_Action", """Stealth""", "DNS_Lame_SynthMX", """lame.example.com""",
            "DNS_NXDomain_IPv6", """2001:db8::254""", "DNS_NXDomain_ExceptAA", "true", "DNS_NXDomain_ExceptDomains", "[""intranet.example"",""example.org""]",
            "DNS_NXDomain_ExceptIPs", "[""192.0.2.100"",""10.9.0.0/16""]",
            "DNS_NATIPAlias_Aliases", "[{""Ext"":""203.0.113.80"",""Int"":""192.168.1.80""}]", "DNS_NATIPAlias_LANIPs", "[""192.168.0.0/16""]",
            "DNS_Misc_EDNSPayLoad", "4096", "DNS_Misc_BINDVerTXT", """upgrade-test 1.0""", "DNS_Misc_UdpRootProc", "2",
            "HTTPAPI_Prefix", """http://*:8153/""", "HTTPAPI_UserID", """dnsadmin""", "HTTPAPI_Password", """362d6pnqi9v2n++u""",
            "HTTPAPI_CorsOrigins", "[""https://console.example.net"",""https://admin.example.org""]",
            "Log_Details_OnlyErrors", "true", "Log_Files_Begin", """Daily""", "Log_Files_Recycle", """Monthly""", "Log_Syslog_IP", """192.0.2.99""",
            "Log_WinEvents_Exclude", "[1001,1002,2005]",
            "Remote_IP", """192.0.2.10""", "Remote_Port", "9153", "Remote_Password", """VTANgbC1EC+sFL0tYwdtgWvvRFM=""")
    End Sub

    <Fact>
    Public Sub PlugInsCarryTheirConfigsAndRules()
        ' First is False here, and the three instances keep the order of the sample file.
        Dim pis = DirectCast(Setting("plugins"), Dictionary(Of String, Object))
        Assert.Equal(False, pis("First"))
        Dim inst = DirectCast(pis("Instances"), Object())
        Assert.Equal(3, inst.Length)
        ' The first instance's rules join a wildcard name, a negated type and a nested any-of list
        ' under MatchAll. That nested list holds source IPs or a time period, and the backslashes
        ' of the config path appear doubled in the JSON.
        AssertMembers(inst(0), "ID", """6f1d2c3b-4a59-4e7d-8c21-0b9a8e7f6d51""", "Interface", """GetHost""", "TypeName", """SamplePlugIns.HostList""",
                      "IPListAllowRecursion", "true", "MaxThreads", "4", "MaxQueue", "20", "Config", """hosts=C:\\Hosts\\list.txt|ttl=300""", "AskDNS", """When""",
                      "AskDNSWhen", "{""Type"":""RuleList"",""MatchAll"":true,""SubRules"":[{""Type"":""QNameIs"",""Domain"":""*.ads.example.net""},{""Type"":""QTypeIs"",""Not"":true,""RRType"":""AAAA""}," &
                                    "{""Type"":""RuleList"",""MatchAll"":false,""SubRules"":[{""Type"":""FromIpInList"",""IPs"":[""10.0.0.0/8"",""192.0.2.77""]},{""Type"":""DateTimeIs"",""Period"":""I;08:00:00;18:00:00;1111100;A""}]}]}")
        ' ConfigFile="true": the config comes from plugin_<ID>.config.
        AssertMembers(inst(1), "Interface", """GetAnswer""", "Config", """\u003cconfig Default=\""192.0.2.80\""\u003e\u003cRegion Code=\""EU\"" Answer=\""192.0.2.81\"" /\u003e\u003c/config\u003e""", "AskDNS", """Always""")
        AssertMembers(inst(2), "Interface", """Skip""", "Config", """\u003cconfig Mode=\""strict\""\u003e\u003cSkip\u003einternal.example.com\u003c/Skip\u003e\u003c/config\u003e""", "AskDNS", """Never""")
    End Sub

    <Fact>
    Public Sub ZoneDefaultsIPBlocksAndZoneGroupsCarryTheirFiles()
        AssertMembers(Setting("zonedefaults"), "SOAEmail", """hostmaster@example.com""", "SOARefresh", "7200", "SOAMinimum", "600",
                      "Secondaries", "[""ns2.example.com"",""ns3.example.net""]", "AllowZT", "{""Match"":""Some"",""Items"":[""192.0.2.2"",""198.51.100.0/24""]}",
                      "NotifyNS", "false", "AlsoNotify", "[""192.0.2.2"",""198.51.100.7""]", "DefaultTTL", "7200")
        ' The rule that expired in 2001 is dropped.
        AssertMembers(Setting("ipblock"), "AutoBlock", "{""Enabled"":true,""MaxReqs"":100,""WithinSecs"":1,""Mode"":""FixedTime"",""FixedTime"":3600}",
                      "Blocked", "[{""Match"":""203.0.113.66"",""Comments"":""abuse source""},{""Match"":""198.51.100.10-198.51.100.20"",""Expires"":""2099-12-31T23:59:59"",""Comments"":""scanner range""}]",
                      "Trusted", "[{""Match"":""10.0.0.0/8"",""Comments"":""LAN""}]")
        ' _zonegroups.xml wins over the groups in editrecs.config.xml.
        Assert.Equal("[{""ID"":1,""Name"":""Customers""},{""ID"":3,""Name"":""Internal""}]", SettingText("zonegroups"))
        ' SettingText returns the stored text itself, so the serial is compared as bare digits
        ' with no JSON quotes.
        Assert.Equal("2024011507", SettingText("masterserial"))
    End Sub

    ''' <summary>
    ''' The JsonMap code rebuilds each object from the JSON text it wrote, and writes it
    ''' again unchanged.
    ''' </summary>
    <Fact>
    Public Sub EachObjectReadsBackFromTheJsonItWrote()
        ' Each kind of setting maps to its own DeSerialize. Zones are checked separately below
        ' because ZoneSettings.DeSerialize also takes the zone name.
        Dim readBack As New Dictionary(Of String, Func(Of JhJson.BaseValue, JhJsonMappable)) From {
            {"options", AddressOf JhJson.DeSerialize(Of SDNSMainOptions)},
            {"plugins", AddressOf JhJson.DeSerialize(Of PlugInsSettings)},
            {"zonedefaults", AddressOf JhJson.DeSerialize(Of ZoneDefaultSettings)},
            {"ipblock", AddressOf JhJson.DeSerialize(Of IPBlockConfig)}}
        For Each kv In readBack
            Dim text = SettingText(kv.Key)
            ' The stored text is parsed by the standard parser, converted to JhJson, rebuilt into
            ' the object and encoded compactly. The result must equal the stored text exactly, so
            ' any member that is dropped, reordered or reformatted fails.
            Assert.Equal(text, kv.Value(ToJhJson(New JavaScriptSerializer().DeserializeObject(text))).Serialize().EncodeJson(True, 0))
        Next
        ' Every zone row goes through the same round trip, with the name column parsed as the
        ' zone's domain.
        For Each row In Query(UpgradedSample(), "SELECT name, settings FROM zone")
            Dim text = CStr(row(1)), obj = DirectCast(ToJhJson(New JavaScriptSerializer().DeserializeObject(text)), JhJson.Object)
            Assert.Equal(text, ZoneSettings.DeSerialize(DomName.Parse(CStr(row(0))), obj).Serialize().EncodeJson(True, 0))
        Next
    End Sub
End Class

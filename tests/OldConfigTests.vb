''' <summary>
''' Loads configuration XML from 5.1 builds through SDNSMainOptions.LoadFromXML and checks how each
''' older layout is converted. The first test covers a b100 file. In it, options whose attributes
''' are absent keep their defaults, old attribute names land in their current members, and plug-in
''' entries are rewritten into the JSON plug-in settings that are then read from
''' Module1.AppPlugInsSettings. The second test covers b111 plug-in ACLs and scheduler periods under
''' a culture whose default calendar is not Gregorian. Both tests read the plug-in settings that the
''' load has just placed in Module1, so each check sees only the document loaded in that test.
''' </summary>
Public Class OldConfigTests
    ''' <summary>
    ''' The version attribute selects the pre-5.2 branches. The two plug-ins cover a rule-based
    ''' entry with Domain and RRTypes and the scheduler entry that is turned into the skip plug-in.
    ''' </summary>
    Private Const OldConfig As String =
        "<config Version=""5.1.100""><General /><DNS>" &
        "<Outbound UDPPortPreAlloc=""true"" UDPPortFirst=""41000"" /><Caching />" &
        "<Forwarding><Forward domain=""old.example"" shadowAA=""2""><ip>10.0.0.9</ip></Forward></Forwarding>" &
        "<DataFiles Path=""D:\Old\Zones"" /><ZoneTransfers><ip>192.0.2.7</ip></ZoneTransfers><NXDomain OnlyNonAA=""true"" />" &
        "<TSIGKeys><Key Name=""old-key.example.com"" Value=""#c2VjcmV0"" /></TSIGKeys><Misc IgnoreRootRequests=""true"" /></DNS>" &
        "<PlugIns><PlugIn ID=""11111111-2222-3333-4444-555555555555"" DLL=""a.dll"" TypeName=""A"" Domain=""ads.example"" RRTypes=""A,AAAA"">" &
        "<Config><x a=""1"" /></Config></PlugIn>" &
        "<PlugIn ID=""66666666-7777-8888-9999-000000000000"" DLL=""SchedulerPlugIn.dll"" TypeName=""SchedulerPlugIn.Scheduler"" PIType=""GetAnswer"">" &
        "<Config>x|cfg|A|I;08:00:00;18:00:00;1111100;A</Config></PlugIn></PlugIns></config>"

    <Fact>
    Public Sub OlderVersionsTakeTheirOwnBranchesAndMissingAttributesKeepDefaults()
        Module1.AppDataDir = IO.Path.GetTempPath()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(OldConfig)
        Dim opts As New SDNSMainOptions
        Assert.True(opts.LoadFromXML(doc, True))
        ' TrayBar and CacheTTLMax come from defaults, because General and Caching carry no
        ' attributes; 604800 is 7 × 86400 seconds.
        Assert.True(opts.TrayBar)
        Assert.Equal(604800, opts.CacheTTLMax)
        ' UDPPortPreAlloc set to true maps to a fixed source port rather than a random one, and
        ' UDPPortFirst becomes that port.
        Assert.False(opts.DNSFromRandomPort)
        Assert.Equal(41000, opts.DNSFromPort)
        ' A shadowAA value of 2 still reads as True.
        Assert.True(opts.Forwarders(DomName.Parse("old.example")).ShadowAA)
        Assert.Equal("D:\Old\Zones", opts.ZoneFilePath_RETRO)
        Assert.Equal("192.0.2.7", opts.ZTAllow.ToString())
        Assert.True(opts.NXDomXAA)
        ' IgnoreRootRequests set to true becomes root-request mode 1.
        Assert.Equal(1, opts.UdpRootProc)
        ' Old update keys carry no AllowUpdate and no domain list: they may update any name.
        Dim key = opts.TSIGUpdateKeys(DomName.Parse("old-key.example.com"))
        ' Keys from the old TSIGKeys list take MD5, and the # prefix is not part of the stored
        ' secret bytes.
        Assert.Equal(TSIGKey.Algo.MD5, key.Algorithm)
        Assert.Equal("secret", Text.Encoding.ASCII.GetString(key.Secret))
        Assert.True(key.MayUpdateName(DomName.Parse("any.example.net")))

        ' Pre-5.2 plug-ins: the Domain and RRTypes attributes become rules, the config is kept as
        ' XML, and the retired scheduler becomes the skip plug-in asked at the scheduled times.
        Assert.Equal("{""First"":true,""Instances"":[" &
            "{""ID"":""11111111-2222-3333-4444-555555555555"",""DisplayName"":"""",""Interface"":""GetHost"",""DLL"":""a.dll"",""TypeName"":""A"",""MaxQueue"":10," &
            """Config"":""<x a=\""1\"" />"",""AskDNS"":""When"",""AskDNSWhen"":{""Type"":""RuleList"",""MatchAll"":true,""SubRules"":[" &
            "{""Type"":""RuleList"",""MatchAll"":false,""SubRules"":[{""Type"":""QNameIs"",""Domain"":""ads.example""},{""Type"":""QNameIs"",""Domain"":""*.ads.example""},{""Type"":""QTypeIs"",""RRType"":""PTR""}]}," &
            "{""Type"":""RuleList"",""MatchAll"":false,""SubRules"":[{""Type"":""QTypeIs"",""RRType"":""A""},{""Type"":""QTypeIs"",""RRType"":""AAAA""}]}]}}," &
            "{""ID"":""66666666-7777-8888-9999-000000000000"",""DisplayName"":"""",""Interface"":""GetAnswer"",""DLL"":""SkipPlugIn.dll"",""TypeName"":""SkipPlugIn"",""MaxQueue"":10," &
            """Config"":""cfg"",""AskDNS"":""When"",""AskDNSWhen"":{""Type"":""RuleList"",""Not"":true,""MatchAll"":false,""SubRules"":[{""Type"":""DateTimeIs"",""Period"":""I;08:00:00;18:00:00;1111100;A""}]}}]}",
            Module1.AppPlugInsSettings.Serialize().EncodeJson(True, 0))
    End Sub

    ''' <summary>
    ''' 5.1 b111 still kept configs as XML; an ACL of none without recursion means never ask; a
    ''' schedule's dates stay Gregorian whatever the culture's calendar.
    ''' </summary>
    <Fact>
    Public Sub Build111ConfigsNeverAskedPlugInsAndScheduleDatesConvert()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<config Version=""5.1.111""><PlugIns>" &
            "<PlugIn ID=""11111111-2222-3333-4444-555555555555"" DLL=""b.dll"" TypeName=""B""><ACL none=""true"" /><Config><y b=""2"" /></Config></PlugIn>" &
            "<PlugIn ID=""66666666-7777-8888-9999-000000000000"" DLL=""SchedulerPlugIn.dll"" TypeName=""SchedulerPlugIn.Scheduler"">" &
            "<Config>x|cfg|B|A;1111111;I;2024-01-01;2024-12-31</Config></PlugIn></PlugIns></config>")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' th-TH defaults to the Buddhist calendar, so a culture-bound parse or format would shift
        ' the years; the Period text must come through unchanged.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
        Try
            Assert.True(New SDNSMainOptions().LoadFromXML(doc, True))
            Dim plugIns = Module1.AppPlugInsSettings.PlugIns
            ' The inner XML of the Config child is kept as the plug-in's data text.
            Assert.Equal("<y b=""2"" />", plugIns(0).Data)
            Assert.Equal(TriState.False, plugIns(0).AskDNS)
            Assert.Contains("""Period"":""A;1111111;I;2024-01-01;2024-12-31""", Module1.AppPlugInsSettings.Serialize().EncodeJson(True, 0))
        Finally
            ' The culture is restored in Finally so that a failed assertion does not leave later
            ' tests running under th-TH.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class

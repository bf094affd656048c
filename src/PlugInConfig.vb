' Holds one plug-in's settings and converts them to and from JSON (through JsonMap) and XML
' (through SaveToXML and LoadFromXML). The JSON and XML paths use the same names for the plug-in
' type and the AskDNS values. LoadFromXML also upgrades older files according to the file version
' it is given. Before 5.2 it builds the AskDNS rules with LoadV51Rules. It then rewrites certain
' older plug-in DLL and type pairs as the skip plug-in with equivalent rules. AskDNS and
' AskDNSWhen are read and written only when the plug-in type is not Base.
Imports JhJson
Imports System.Xml

Class PlugInConfig
    Inherits JhJsonMappable

    Friend ClassID As PlugInClassID

    ''' <summary>
    ''' Each new instance gets a fresh Guid. LoadFromXML replaces it before LoadConfigFile_RETRO
    ''' runs, and that method uses it to build the file name.
    ''' </summary>
    Friend ID As Guid = Guid.NewGuid()
    Friend DisplayName As String

    ''' <summary>
    ''' The plug-in's own settings, held as one opaque string and stored in the Config child
    ''' element.
    ''' </summary>
    Friend Data As String

    Friend IPListAllowRecursion As Boolean
    Friend IPListDNSBLWhiteList As Boolean

    Friend MaxThreads As Int32
    Friend MaxQueue As Int32

    Friend AskDNS As TriState
    ''' <summary>
    ''' The rule list that applies when AskDNS is UseDefault ("When"). A Nothing list and a list
    ''' with no sub-rules are both left out when saving.
    ''' </summary>
    Friend AskDNSWhen As AskDNSRules.Rule_RuleList

    ''' <summary>
    ''' These texts match the ones SaveToXML writes and LoadFromXML reads, so JSON and XML store the
    ''' same words.
    ''' </summary>
    Private Shared AskDnsMap As New EnumMap(Of TriState) From {
        {TriState.True, "Always"},
        {TriState.False, "Never"},
        {TriState.UseDefault, "When"}}

    Public Overrides Sub JsonMap(m As Mapper)
        m.MapString("ID", ID, Function(x) x.ToString, Function(s) New Guid(s))
        m.Map("DisplayName", DisplayName)

        ' The ClassID fields are mapped here, before the Base test further down reads
        ' ClassID.PIType.
        m.MapEnum("Interface", ClassID.PIType, PlugInTypeMap)
        m.Map("DLL", ClassID.DLLFile)
        m.Map("TypeName", ClassID.ClassName)

        ' The defaults False, and 1 for MaxThreads, are the same values LoadFromXML uses when an
        ' attribute is missing.
        m.MapDef(NameOf(IPListAllowRecursion), IPListAllowRecursion, False)
        m.MapDef(NameOf(IPListDNSBLWhiteList), IPListDNSBLWhiteList, False)

        m.MapDef(NameOf(MaxThreads), MaxThreads, 1)
        ' The first lambda never returns True and the second supplies 10, the same default
        ' LoadFromXML uses for MaxQueue.
        m.Map(NameOf(MaxQueue), MaxQueue, Function(v) False, Function() 10)

        m.Map("Config", Data)

        If ClassID.PIType <> PlugInType.Base Then
            m.MapEnum("AskDNS", AskDNS, AskDnsMap)
            ' The empty test treats Nothing and a list with no sub-rules alike, just as SaveToXML
            ' does before writing AskDNSWhen.
            m.MapObject(Of AskDNSRules.Rule_RuleList)("AskDNSWhen", AskDNSWhen,
                        Function(rl) rl.Serialize,
                        Function(o) AskDNSRules.Rule_Base.DeSerialize(o),
                        Function(rl) rl Is Nothing OrElse rl.SubRules.Count = 0,
                        Function() Nothing)
        End If

    End Sub

    Friend Sub SaveToXML(elem As XmlElement)
        elem.SetAttribute("ID", ID.ToString)
        elem.SetAttribute("DisplayName", DisplayName)

        ' A PIType outside these six cases writes no attribute, and LoadFromXML reads a missing
        ' attribute as GetHost.
        Select Case ClassID.PIType
            Case PlugInType.GetHost : elem.SetAttribute("PIType", "GetHost")
            Case PlugInType.GetAnswer : elem.SetAttribute("PIType", "GetAnswer")
            Case PlugInType.Skip : elem.SetAttribute("PIType", "Skip")
            Case PlugInType.Ignore : elem.SetAttribute("PIType", "Ignore")
            Case PlugInType.CloneAnswer : elem.SetAttribute("PIType", "CloneAnswer")
            Case PlugInType.Base : elem.SetAttribute("PIType", "Base")
        End Select

        elem.SetAttribute("DLL", ClassID.DLLFile)
        elem.SetAttribute("TypeName", ClassID.ClassName)

        ' Values equal to the load defaults are omitted, so reloading gives the same result.
        If IPListAllowRecursion Then JHXML.SetAttrBool(elem, "IPListAllowRecursion", IPListAllowRecursion)
        If IPListDNSBLWhiteList Then JHXML.SetAttrBool(elem, "IPListDNSBLWhiteList", IPListDNSBLWhiteList)

        If MaxThreads > 1 Then JHXML.SetAttrInt(elem, "MaxThreads", MaxThreads)
        ' Unlike MaxThreads, MaxQueue is written even when it holds the default of 10.
        JHXML.SetAttrInt(elem, "MaxQueue", MaxQueue)

        ' Written as escaped text. LoadFromXML reads it back with InnerText for files newer than
        ' 5.1 b111.
        JHXML.CreateChildElement(elem, "Config").InnerText = Data

        If ClassID.PIType <> PlugInType.Base Then
            Select Case AskDNS
                Case TriState.True : elem.SetAttribute("AskDNS", "Always")
                Case TriState.False : elem.SetAttribute("AskDNS", "Never")
                Case TriState.UseDefault : elem.SetAttribute("AskDNS", "When")
            End Select
            If AskDNSWhen IsNot Nothing AndAlso AskDNSWhen.SubRules.Count > 0 Then _
                AskDNSWhen.SaveConfig(JHXML.CreateChildElement(elem, "AskDNSWhen"))
        End If
    End Sub

    ''' <summary>
    ''' OptFileVer is the version of the file being read, and it selects which legacy conversions
    ''' run below.
    ''' </summary>
    Friend Sub LoadFromXML(elem As XmlElement, OptFileVer As Version)
        DisplayName = JHXML.GetAttrStr(elem, "DisplayName", "")

        Select Case JHXML.GetAttrStr(elem, "PIType", "")
            Case "GetHost" : ClassID.PIType = PlugInType.GetHost
            ' A missing PIType means GetHost. Any unrecognised text leaves ClassID.PIType
            ' unchanged.
            Case "" : ClassID.PIType = PlugInType.GetHost
            Case "GetAnswer" : ClassID.PIType = PlugInType.GetAnswer
            Case "Skip" : ClassID.PIType = PlugInType.Skip
            Case "Ignore" : ClassID.PIType = PlugInType.Ignore
            Case "CloneAnswer" : ClassID.PIType = PlugInType.CloneAnswer
            Case "Base" : ClassID.PIType = PlugInType.Base
        End Select

        ' If the ID attribute is missing, the empty string reaches the Guid constructor, and it
        ' throws a FormatException.
        ID = New Guid(JHXML.GetAttrStr(elem, "ID", ""))
        ClassID.DLLFile = JHXML.GetAttrStr(elem, "DLL", "")
        ClassID.ClassName = JHXML.GetAttrStr(elem, "TypeName", "")

        IPListAllowRecursion = JHXML.GetAttrBool(elem, "IPListAllowRecursion", False)
        IPListDNSBLWhiteList = JHXML.GetAttrBool(elem, "IPListDNSBLWhiteList", False)

        MaxThreads = JHXML.GetAttrInt(elem, "MaxThreads", 1)
        MaxQueue = JHXML.GetAttrInt(elem, "MaxQueue", 10)

        If JHXML.HasChildElement(elem, "Config") Then
            ' Files up to this version held the plug-in's settings as raw markup inside Config, so
            ' InnerXml keeps that markup. Later files store escaped text.
            If OptFileVer <= New Version(5, 1, 111) Then ' File version 5.1 b111 and before
                Data = elem("Config").InnerXml
            Else
                Data = elem("Config").InnerText
            End If

        ElseIf JHXML.GetAttrBool(elem, "ConfigFile", False) Then
            ' In this older layout the settings live in a separate file, named by ID, which was
            ' already set above.
            LoadConfigFile_RETRO()
        Else
            Data = ""
        End If

        If ClassID.PIType <> PlugInType.Base Then
            ' Files before 5.2 have no AskDNS or AskDNSWhen attributes, so the rules are derived
            ' from the older attributes instead.
            If OptFileVer < New Version(5, 2) Then

                LoadV51Rules(elem)

            Else
                ' A missing or unknown AskDNS value leaves the field as it was.
                Select Case JHXML.GetAttrStr(elem, "AskDNS", "")
                    Case "Always" : AskDNS = TriState.True
                    Case "Never" : AskDNS = TriState.False
                    Case "When" : AskDNS = TriState.UseDefault
                End Select


                If JHXML.HasChildElement(elem, "AskDNSWhen") Then _
                    AskDNSWhen = AskDNSRules.Rule_Base.LoadRule(elem("AskDNSWhen"))
            End If
        End If

        ' The legacy plug-in conversions run after the rules are loaded, because they combine
        ' their own conditions with AskDNSWhen.
        If Not OptFileVer >= New Version(5, 2) Then
            If ClassID.DLLFile = "DynDnsPlugIn.dll" AndAlso ClassID.ClassName = "DynDNSPlugIn" Then
                Dim x As New XmlDocument
                Dim xe As XmlElement
                ' For this plug-in, Data must be XML with a config element. Its Recursion and
                ' DNSBLWhitelist flags move into the IPList fields. A Data string that is not XML
                ' makes LoadXml throw.
                x.LoadXml(Data)
                xe = x.GetElementsByTagName("config").Item(0)
                IPListAllowRecursion = JHXML.GetAttrBool(xe, "Recursion", False)
                IPListDNSBLWhiteList = JHXML.GetAttrBool(xe, "DNSBLWhitelist", False)
            End If

            If ClassID.DLLFile = "SchedulerPlugIn.dll" AndAlso ClassID.ClassName = "SchedulerPlugIn.Scheduler" Then
                ClassID.DLLFile = "SkipPlugIn.dll"
                ClassID.ClassName = "SkipPlugIn"

                ' The old Data is pipe-separated. For example, "x|cfg|A|p1|p2" gives Data "cfg"
                ' and a negative list, because field 2 is "A". Fields p1 and p2 each become one
                ' DateTimeIs rule, and the list matches when any one of them matches.
                Dim vConfig() As String = Data.Split("|"c)
                Dim newRL As AskDNSRules.Rule_RuleList
                Dim oldRL As AskDNSRules.Rule_RuleList
                Dim NewRule As AskDNSRules.Rule_Base

                Data = vConfig(1)

                newRL = New AskDNSRules.Rule_RuleList With {.MatchAll = False}

                newRL.Negative = vConfig(2) = "A"

                For i = 3 To vConfig.Length - 1
                    NewRule = New AskDNSRules.Rule_DateTimeIs
                    DirectCast(NewRule, AskDNSRules.Rule_DateTimeIs).DTPeriod =
                        AskDNSRules.TimePeriod.LoadConfig(vConfig(i))
                    newRL.SubRules.Add(NewRule)
                Next

                ' If a "When" condition already existed, the old list and the schedule list must
                ' both match. Otherwise the schedule alone becomes the condition, and AskDNS is
                ' switched to "When".
                If AskDNS = TriState.UseDefault Then
                    oldRL = AskDNSWhen
                    AskDNSWhen = New AskDNSRules.Rule_RuleList With {.MatchAll = True}
                    AskDNSWhen.SubRules.Add(newRL)
                    AskDNSWhen.SubRules.Add(oldRL)

                Else
                    AskDNS = TriState.UseDefault
                    AskDNSWhen = newRL

                End If

                AskDNSWhen.Flatten()

            End If

            If ClassID.DLLFile = "DWListPlugIn.dll" AndAlso ClassID.ClassName = "DWListPlugIn.WhiteList" Then
                ClassID.DLLFile = "SkipPlugIn.dll"
                ClassID.ClassName = "SkipPlugIn"

                ' After decoding, element 1 becomes the new Data. Elements 2 onward are domain
                ' names gathered into a single DomainInList rule.
                Dim vConfig() As String = modPipeEncoder.PipeDecode(Data)
                Dim newRL As New AskDNSRules.Rule_DomainInList

                Data = vConfig(1)

                For i = 2 To UBound(vConfig)
                    newRL.Add(DomName.Parse(vConfig(i), True))
                Next

                Dim OldRule = AskDNSWhen
                AskDNSWhen = New AskDNSRules.Rule_RuleList With {.MatchAll = True}
                AskDNSWhen.SubRules.Add(newRL)

                ' The earlier rule is kept only under "When". Either way AskDNS ends as
                ' UseDefault, so a previous Always or Never is replaced by the domain condition.
                If AskDNS = TriState.UseDefault Then
                    AskDNSWhen.SubRules.Add(OldRule)
                End If

                AskDNS = TriState.UseDefault
                AskDNSWhen.Flatten()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an all-must-match AskDNSWhen list from the 5.1 attributes Domain, ReverseIPs, RRTypes
    ''' and ACL. Most groups are added as an any-match sub-list.
    ''' </summary>
    Private Sub LoadV51Rules(elem As Xml.XmlElement)
        Dim r As AskDNSRules.Rule_Base
        Dim RL1 As AskDNSRules.Rule_RuleList

        AskDNSWhen = New AskDNSRules.Rule_RuleList
        AskDNS = TriState.UseDefault

        AskDNSWhen.MatchAll = True
        Dim d As DomName = DomName.Parse(JHXML.GetAttrStr(elem, "Domain", "."), True)
        ' For example, Domain "example.com" adds an any-of list with three rules. Two match the
        ' query name example.com or *.example.com. The third, added only for GetHost, matches
        ' record type PTR. The root domain adds nothing.
        If d <> DomName.Root Then
            RL1 = New AskDNSRules.Rule_RuleList
            RL1.MatchAll = False
            r = AskDNSRules.CreateNew(AskDNSRuleType.QNameIs)
            DirectCast(r, AskDNSRules.Rule_DomName).Domain = d
            RL1.SubRules.Add(r)
            r = AskDNSRules.CreateNew(AskDNSRuleType.QNameIs)
            DirectCast(r, AskDNSRules.Rule_DomName).Domain = DomName.Parse("*", True) & d
            RL1.SubRules.Add(r)
            If ClassID.PIType = PlugInType.GetHost Then
                r = AskDNSRules.CreateNew(AskDNSRuleType.QTypeIs)
                DirectCast(r, AskDNSRules.Rule_RecType).RecType = DNSUtil.DNSRecType.PTR
                RL1.SubRules.Add(r)
            End If
            AskDNSWhen.SubRules.Add(RL1)
        End If
        If JHXML.HasChildElement(elem, "ReverseIPs") Then
            With IPACL.FromXML(elem("ReverseIPs"))
                ' If the list is None, the query must not be PTR. If the list is partial, the
                ' query is either not PTR or its reverse IP is in the list. If the list is AllIn,
                ' no condition is added.
                If .None Then
                    r = AskDNSRules.CreateNew(AskDNSRuleType.QTypeIs)
                    DirectCast(r, AskDNSRules.Rule_RecType).RecType = DNSUtil.DNSRecType.PTR
                    r.Negative = True
                    AskDNSWhen.SubRules.Add(r)
                ElseIf Not .AllIn Then
                    RL1 = New AskDNSRules.Rule_RuleList
                    RL1.MatchAll = False
                    r = AskDNSRules.CreateNew(AskDNSRuleType.QTypeIs)
                    DirectCast(r, AskDNSRules.Rule_RecType).RecType = DNSUtil.DNSRecType.PTR
                    r.Negative = True
                    RL1.SubRules.Add(r)
                    r = AskDNSRules.CreateNew(AskDNSRuleType.RevIpInList)
                    DirectCast(r, AskDNSRules.Rule_IpInList).IPList = .Items
                    RL1.SubRules.Add(r)
                    AskDNSWhen.SubRules.Add(RL1)
                End If
            End With
        End If

        If elem.HasAttribute("RRTypes") Then
            ' Each comma-separated type name becomes one QTypeIs alternative. For example, "A,MX"
            ' matches either type.
            Dim vS() As String = JHXML.GetAttrStr(elem, "RRTypes", "").Split(","c)
            Dim ty As DNSUtil.DNSRecType
            RL1 = New AskDNSRules.Rule_RuleList
            RL1.MatchAll = False
            For i = 0 To vS.Length - 1
                DNSUtil.TryParseRecType(vS(i), ty)
                r = AskDNSRules.CreateNew(AskDNSRuleType.QTypeIs)
                DirectCast(r, AskDNSRules.Rule_RecType).RecType = ty
                RL1.SubRules.Add(r)
            Next
            AskDNSWhen.SubRules.Add(RL1)
        End If

        If JHXML.HasChildElement(elem, "ACL") Then
            With IPACL.FromXML(elem("ACL"))
                If Not .AllIn Then
                    RL1 = New AskDNSRules.Rule_RuleList
                    RL1.MatchAll = False
                    ' An IP rule is added unless the ACL state is False, and a recursion rule is
                    ' added when Recur is set. If neither applies, nothing can match, so AskDNS is
                    ' set to Never.
                    If .State <> TriState.False Then
                        r = AskDNSRules.CreateNew(AskDNSRuleType.FromIpInList)
                        DirectCast(r, AskDNSRules.Rule_IpInList).IPList = .Items
                        RL1.SubRules.Add(r)
                    End If
                    If JHXML.GetAttrBool(elem("ACL"), "Recur", False) Then
                        RL1.SubRules.Add(AskDNSRules.CreateNew(AskDNSRuleType.RA))
                    End If
                    If RL1.SubRules.Count > 0 Then
                        AskDNSWhen.SubRules.Add(RL1)
                    Else
                        AskDNS = TriState.False
                    End If
                End If
            End With
        End If

        AskDNSWhen.Flatten()
        ' An empty rule list leaves no condition, so the plug-in is always asked, unless the ACL
        ' above set Never.
        If AskDNS <> TriState.False Then AskDNS = If(AskDNSWhen.SubRules.Count = 0, TriState.True, TriState.UseDefault)
    End Sub

    Friend Sub LoadConfigFile_RETRO()
        Dim filepath As String

        ' The path is built from the application data folder and the ID. Any read failure leaves
        ' Data empty.
        filepath = Module1.AppDataDir & "\plugin_" & ID.ToString & ".config"
        Try
            Data = My.Computer.FileSystem.ReadAllText(filepath)
        Catch ex As Exception
            Data = ""
        End Try

    End Sub
End Class

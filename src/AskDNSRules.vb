' Defines the rule objects that test names, record types, IP addresses, plug-ins and time windows,
' and moves them between two stored forms: a JSON object model and XML elements. A shared factory
' maps each rule type to a concrete class. The base class writes the type and a negation flag,
' then hands the rest to the subclass through paired overridable hooks, so every load or save runs
' base fields first and subclass fields second. A rule list nests other rules recursively and can
' be flattened in place. A separate time-period class holds a time-of-day, weekday and date window
' with its own compact text format, which the date-time rule uses.
Imports System.Xml

Friend Class AskDNSRules

  ''' <summary>
  ''' Several types share one class: the IP-list, IP-address and plug-in-listing classes take three
  ''' or four types each. Any type not listed falls to Rule_NoConfig, which keeps only Type and Not.
  ''' RuleType is assigned again after construction, so the stored type is always tp, even for
  ''' classes whose constructors pass a fixed type.
  ''' </summary>
  Friend Shared Function CreateNew(ByVal tp As AskDNSRuleType) As Rule_Base
    Dim rl As Rule_Base
    Select Case tp
      Case AskDNSRuleType.RuleList
        rl = New Rule_RuleList()
      Case AskDNSRuleType.FromIpInList, AskDNSRuleType.RevIpInList, AskDNSRuleType.DnsBlIpInList
        rl = New Rule_IpInList(tp)
      Case AskDNSRuleType.FromIpIs, AskDNSRuleType.RevIpIs, AskDNSRuleType.DnsBlIpIs
        rl = New Rule_IPAddrIs(tp)
      Case AskDNSRuleType.FromIpInPlugIn, AskDNSRuleType.QNameInPlugIn, AskDNSRuleType.RevIpInPlugIn, AskDNSRuleType.DnsBlIpInPlugIn
        rl = New Rule_ListedInPlugIn(tp)
      Case AskDNSRuleType.QNameIs : rl = New Rule_DomName()
      Case AskDNSRuleType.QNameInList : rl = New Rule_DomainInList()
      Case AskDNSRuleType.QTypeIs : rl = New Rule_RecType()
      Case AskDNSRuleType.DateTimeIs : rl = New Rule_DateTimeIs
      Case AskDNSRuleType.PlugIn : rl = New Rule_PlugIn()
      Case Else : rl = New Rule_NoConfig(tp)
    End Select
    rl.RuleType = tp
    Return rl
  End Function

  ''' <summary>
  ''' Each serializer here writes or reads the common fields and then calls the subclass hook. Each
  ''' hook must read exactly what its counterpart writes.
  ''' </summary>
  Friend MustInherit Class Rule_Base
    Friend RuleType As AskDNSRuleType
    ''' <summary>
    ''' When set, the rule is marked as negated. It is stored as "Not" only when True and read back
    ''' with a False default, so an absent key round-trips to False.
    ''' </summary>
    Friend Negative As Boolean

    Protected Sub New(ByVal tp As AskDNSRuleType)
      Me.RuleType = tp
    End Sub

    Friend Function Serialize() As JhJson.Object
      Dim obj As New JhJson.Object
      ' JSON keeps the type as its name, whereas SaveConfig writes the numeric value into XML.
      obj.Add("Type", AskDNSRuleTypeEnumMap.GetString(Me.RuleType))
      If Me.Negative Then obj.Add("Not", Me.Negative)
      Me.Serialize2(obj)
      Return obj
    End Function
    Protected MustOverride Sub Serialize2(ByVal toObj As JhJson.Object)
    ''' <summary>
    ''' Accepts the type either as a name or as a plain integer, so JSON holding numeric types still
    ''' loads. A "Type" member of any other JSON kind fails the DirectCast with
    ''' InvalidCastException.
    ''' </summary>
    Friend Shared Function DeSerialize(ByVal obj As JhJson.Object) As Rule_Base
      Dim jTp = obj.Members("Type")
      Dim rTp As AskDNSRuleType
      If TypeOf jTp Is JhJson.String Then
        rTp = AskDNSRuleTypeEnumMap.Parse(DirectCast(jTp, JhJson.String).Value)
      Else
        rTp = CType(DirectCast(jTp, JhJson.Integer).Value, AskDNSRuleType)
      End If
      ' Construction goes through the factory so that the subclass hook called below matches the
      ' type.
      Dim rv = CreateNew(rTp)
      rv.Negative = obj.GetBool("Not", False)
      rv.DeSerialize2(obj)
      Return rv
    End Function
    Protected MustOverride Sub DeSerialize2(ByVal obj As JhJson.Object)

    Friend Shared Function LoadRule(ByVal config As XmlElement) As Rule_Base
      ' A missing Type attribute gives enum value 0, which then goes through the same factory
      ' selection.
      Dim rv = CreateNew(CType(GetAttrInt(config, "Type", 0), AskDNSRuleType))
      rv.Negative = GetAttrBool(config, "Not", False)
      rv.LoadConfig(config)
      Return rv
    End Function
    Protected MustOverride Sub LoadConfig(ByVal config As XmlElement)

    Friend Sub SaveConfig(ByVal toElem As XmlElement)
      SetAttrInt(toElem, "Type", CInt(RuleType))
      If Negative Then SetAttrBool(toElem, "Not", Negative)
      SaveConfig2(toElem)
    End Sub
    Protected MustOverride Sub SaveConfig2(ByVal toElem As XmlElement)
  End Class

  Friend Class Rule_RuleList
    Inherits Rule_Base
    Friend MatchAll As Boolean = True
    ''' <summary>
    ''' Child rules in order. Each may itself be a Rule_RuleList, giving a tree that every
    ''' serializer walks recursively.
    ''' </summary>
    Friend SubRules As New Generic.List(Of Rule_Base)
    Friend Sub New()
      MyBase.New(AskDNSRuleType.RuleList)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("MatchAll", MatchAll)
      ' Each child is written by its own Serialize, so nested lists become nested JSON arrays of
      ' objects.
      toObj.Add("SubRules", SubRules.ToJhJsonArray(Function(rl) rl.Serialize))
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      MatchAll = obj.GetBool("MatchAll")
      ' Assigns a new list instead of clearing the old one, so any outside reference to the
      ' previous SubRules keeps the old children. Every array element must be a JSON object, or
      ' Cast throws.
      SubRules = obj.GetArray("SubRules").
        Cast(Of JhJson.Object).
        Select(AddressOf Rule_Base.DeSerialize).
        ToList()
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      MatchAll = GetAttrBool(config, "MatchAll", True)
      ' Cleared first so that loading into an existing rule does not append to old children.
      SubRules.Clear()
      ' Only child elements named Rule are read. Each becomes one sub-rule through LoadRule, which
      ' again picks the class from its own Type attribute.
      For Each elem In GetChildElementsByName(config, "Rule")
        Dim sr = Rule_Base.LoadRule(elem)
        If sr IsNot Nothing Then SubRules.Add(sr)
      Next
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      SetAttrBool(toElem, "MatchAll", MatchAll)
      For Each rl In SubRules
        ' Each child gets its own Rule element under this one, mirroring the loop in LoadConfig.
        rl.SaveConfig(CreateChildElement(toElem, "Rule"))
      Next
    End Sub

    ''' <summary>
    ''' Simplifies the tree in place, depth first. A child list is flattened first. If it ends up
    ''' empty it is dropped, and if it holds one rule, that rule replaces it and takes on the list's
    ''' negation. Example: a child list marked Not holding one un-negated rule R becomes R with
    ''' Negative True.
    ''' </summary>
    Friend Sub Flatten()
      ' Walks from the end so that RemoveAt(i) only shifts entries already visited. The bound is
      ' evaluated once, so a rule appended below is not visited again; it was already flattened by
      ' the recursive call.
      For i = SubRules.Count - 1 To 0 Step -1
        If SubRules(i).RuleType = AskDNSRuleType.RuleList Then
          Dim sr As Rule_RuleList = CType(SubRules(i), Rule_RuleList)
          sr.Flatten()
          If sr.SubRules.Count <= 1 Then
            If sr.SubRules.Count = 0 Then
              SubRules.RemoveAt(i)
            Else
              If sr.Negative Then sr.SubRules(0).Negative = Not sr.SubRules(0).Negative
              ' The lifted rule goes to the end of the list rather than to position i, so child
              ' order can change.
              SubRules.Add(sr.SubRules(0))
              SubRules.RemoveAt(i)
              sr = Nothing
            End If
          End If
        End If
      Next
      ' If only one child list remains, its contents move up into this list. Its MatchAll is
      ' adopted and its negation is XORed into this list's. Only one level is merged here, but
      ' that child was already flattened by the loop above.
      If SubRules.Count = 1 AndAlso SubRules(0).RuleType = AskDNSRuleType.RuleList Then
        With CType(SubRules(0), Rule_RuleList)
          If .Negative Then Me.Negative = Not Me.Negative
          Me.MatchAll = .MatchAll
          SubRules.Clear()
          SubRules.AddRange(.SubRules)
        End With
      End If
    End Sub
  End Class

  ''' <summary>
  ''' Serves rule types that carry no settings of their own. Every hook is empty, so only Type and
  ''' Not are stored.
  ''' </summary>
  Friend Class Rule_NoConfig
    Inherits Rule_Base
    Friend Sub New(ByVal tp As AskDNSRuleType)
      MyBase.New(tp)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
    End Sub
  End Class

  Friend Class Rule_IPAddrIs
    Inherits Rule_Base
    ''' <summary>
    ''' Stored as text in both JSON and XML through ToString and restored with MyIPAddress.Parse. In
    ''' XML a missing attribute passes an empty string to Parse.
    ''' </summary>
    Friend IPAddr As MyIPAddress
    Friend Sub New(ByVal tp As AskDNSRuleType)
      MyBase.New(tp)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("IPAddr", Me.IPAddr.ToString)
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      Me.IPAddr = MyIPAddress.Parse(obj.GetString("IPAddr"))
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      Me.IPAddr = MyIPAddress.Parse(GetAttrStr(config, "IPAddr", ""))
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      toElem.SetAttribute("IPAddr", Me.IPAddr.ToString)
    End Sub
  End Class

  Friend Class Rule_DomName
    Inherits Rule_Base
    ''' <summary>
    ''' Stays the root name until a loader replaces it.
    ''' </summary>
    Friend Domain As DomName = DomName.Root
    ''' <summary>
    ''' These three are caches derived from Domain: whether it is a wildcard, its parent name and
    ''' that parent's segment count. Only DeSerialize2 and LoadConfig set them; assigning Domain
    ''' directly does not.
    ''' </summary>
    Private IsWild As Boolean
    Private WildParent As DomName
    Private WildSegCt As Integer
    Friend Sub New()
      MyBase.New(AskDNSRuleType.QNameIs)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("Domain", Me.Domain.ToString)
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      Me.Domain = DomName.Parse(obj.GetString("Domain"), True)
      Me.IsWild = Me.Domain.IsWildcard
      If Me.IsWild Then
        Me.WildParent = Me.Domain.Parent
        Me.WildSegCt = Me.WildParent.SegmentCount
      End If
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      Me.Domain = DomName.Parse(GetAttrStr(config, "Domain", ""), True)
      Me.IsWild = Me.Domain.IsWildcard
      If Me.IsWild Then
        Me.WildParent = Me.Domain.Parent
        Me.WildSegCt = Me.WildParent.SegmentCount
      End If
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      toElem.SetAttribute("Domain", Me.Domain.ToString)
    End Sub
  End Class

  ''' <summary>
  ''' Splits its names into exact names and wildcard names, storing the latter by their parent.
  ''' Values are always Nothing, so the dictionaries act as sets, and Dictionary.Add throws on a
  ''' duplicate name.
  ''' </summary>
  Friend Class Rule_DomainInList
    Inherits Rule_Base
    Friend LstExact As New Generic.Dictionary(Of DomName, Object)
    Friend LstWild As New Generic.Dictionary(Of DomName, Object)
    ''' <summary>
    ''' Smallest and largest segment count among wildcard entries, counted as one less than the
    ''' wildcard name's own count. The starting values 0 and 999 let the first wildcard set both.
    ''' Example: adding wildcards with counts 3 and 5 gives min 2 and max 4.
    ''' </summary>
    Private WildSegsMax As Integer = 0
    Private WildSegsMin As Integer = 999
    Friend Sub New()
      MyBase.New(AskDNSRuleType.QNameInList)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      ' Writes exact names first, then wildcards with "*." put back in front, as one JSON string
      ' array.
      toObj.Add("Domains",
        LstExact.Keys.
          Select(Function(d) New JhJson.String(d.ToString)).
          Union(LstWild.Keys.
            Select(Function(d) New JhJson.String("*." & d.ToString))).
          ToJhJsonArray())
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      ' Every parsed name goes through Add, so the wildcard split and segment bounds match XML
      ' loading.
      ForEach(obj.GetArrayStrings("Domains").
        Select(Function(s) DomName.Parse(s, True)),
        AddressOf Add)
    End Sub
    Friend Sub Add(ByVal d As DomName)
      If d.IsWildcard Then
        LstWild.Add(d.Parent, Nothing)
        Dim segs = d.SegmentCount - 1
        If WildSegsMax < segs Then WildSegsMax = segs
        If WildSegsMin > segs Then WildSegsMin = segs
      Else
        LstExact.Add(d, Nothing)
      End If
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      LstExact.Clear()
      LstWild.Clear()
      ' XML keeps the list as pipe-separated text in the element body. PipeDecode splits it here,
      ' and PipeEncode escapes each name on save.
      Dim doms = PipeDecode(config.InnerText)
      ' Resets the bounds so values from an earlier load do not carry over.
      WildSegsMax = 0 : WildSegsMin = 999
      For i = 0 To doms.Length - 1
        Add(DomName.Parse(doms(i), True))
      Next
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      Dim str As New Text.StringBuilder
      For Each d In Me.LstExact.Keys
        ' The separator goes before every entry except the very first, across both loops.
        If str.Length > 0 Then str.Append("|"c)
        str.Append(PipeEncode(d.ToString))
      Next
      For Each d In Me.LstWild.Keys
        If str.Length > 0 Then str.Append("|"c)
        str.Append(PipeEncode("*." & d.ToString))
      Next
      toElem.InnerText = str.ToString
    End Sub
  End Class

  Friend Class Rule_RecType
    Inherits Rule_Base
    Friend RecType As DNSUtil.DNSRecType
    Friend Sub New()
      MyBase.New(AskDNSRuleType.QTypeIs)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("RRType", DNSUtil.RecTypeName(RecType))
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      ' JSON loading rejects an unknown record type name with an exception. XML loading below
      ' ignores TryParseRecType's result and carries on.
      If Not DNSUtil.TryParseRecType(obj.GetString("RRType"), Me.RecType) Then
        Throw New Exception("Unknown record type")
      End If
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      DNSUtil.TryParseRecType(GetAttrStr(config, "RRType", ""), Me.RecType)
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      toElem.SetAttribute("RRType", DNSUtil.RecTypeName(Me.RecType))
    End Sub
  End Class

  Friend Class Rule_IpInList
    Inherits Rule_Base
    Friend IPList As IPRangeList
    Friend Sub New(ByVal tp As AskDNSRuleType)
      MyBase.New(tp)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("IPs", IPList.Serialize)
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      Me.IPList = IPRangeList.DeSerialize(obj.GetArray("IPs"))
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      ' XML goes through IPACL. Loading keeps only its Items, and saving wraps the list in a new
      ' IPACL with State set to Some.
      Me.IPList = IPACL.FromXML(config).Items
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      Dim acl = New IPACL()
      acl.Items = Me.IPList : acl.State = IPACL.StateEnum.Some
      acl.SaveToXML(toElem)
    End Sub
  End Class

  Friend Class Rule_DateTimeIs
    Inherits Rule_Base
    Friend DTPeriod As TimePeriod
    Friend Sub New()
      MyBase.New(AskDNSRuleType.DateTimeIs)
      ' Gives the rule a default period, so DTPeriod is never Nothing before loading.
      Me.DTPeriod = New TimePeriod
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("Period", Me.DTPeriod.SaveConfig)
    End Sub
    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      ' The period text uses the compact format of TimePeriod.SaveConfig, the same in JSON and in
      ' XML.
      Me.DTPeriod = TimePeriod.LoadConfig(obj.GetString("Period"))
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      toElem.SetAttribute("Period", Me.DTPeriod.SaveConfig)
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      Me.DTPeriod = TimePeriod.LoadConfig(GetAttrStr(config, "Period", ""))
    End Sub
  End Class

  Friend Class Rule_PlugIn
    Inherits Rule_Base
    Friend PlugInID As Guid
    Friend QuestionID As Integer
    Friend QuestionCfgStr As String
    Private QuestionCfgObj As Object
    Private QuestionCfgObjLoaded As Boolean

    Friend Sub New()
      MyBase.New(AskDNSRuleType.PlugIn)
    End Sub

    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("PlugInID", PlugInID.ToString)
      toObj.Add("QuestionID", QuestionID)
      toObj.Add("QuestionConfig", QuestionCfgStr)
    End Sub

    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      ' New Guid throws FormatException when the text is not a valid GUID, including an empty XML
      ' attribute.
      PlugInID = New Guid(obj.GetString("PlugInID"))
      QuestionID = obj.GetInt("QuestionID")
      QuestionCfgStr = obj.GetString("QuestionConfig")
    End Sub

    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      PlugInID = New Guid(config.GetAttribute("PlugInID"))
      QuestionID = GetAttrInt(config, "QuestionID", 0)
      ' The question's configuration is kept as opaque text in the element body.
      QuestionCfgStr = config.InnerText
    End Sub

    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      toElem.SetAttribute("PlugInID", PlugInID.ToString)
      SetAttrInt(toElem, "QuestionID", QuestionID)
      toElem.InnerText = QuestionCfgStr
    End Sub

  End Class

  ''' <summary>
  ''' One class serves four listing types. Only the plug-in id is stored here, because the base
  ''' keeps the type.
  ''' </summary>
  Friend Class Rule_ListedInPlugIn : Inherits Rule_Base
    Friend PlugInID As Guid
    Private RuleCfgObj As Object
    Private RuleCfgObjLoaded As Boolean
    Friend Sub New(ByVal tp As AskDNSRuleType)
      MyBase.New(tp)
    End Sub
    Protected Overrides Sub Serialize2(ByVal toObj As JhJson.Object)
      toObj.Add("PlugInID", PlugInID.ToString)
    End Sub

    Protected Overrides Sub DeSerialize2(ByVal obj As JhJson.Object)
      Me.PlugInID = New Guid(obj.GetString("PlugInID"))
    End Sub
    Protected Overrides Sub LoadConfig(ByVal config As XmlElement)
      Me.PlugInID = New Guid(config.GetAttribute("PlugInID"))
    End Sub
    Protected Overrides Sub SaveConfig2(ByVal toElem As XmlElement)
      toElem.SetAttribute("PlugInID", Me.PlugInID.ToString)
    End Sub
  End Class

  Friend Class TimePeriod
    Public TimeAny As Boolean
    ''' <summary>
    ''' Seconds since midnight.
    ''' </summary>
    Public TimeFrom, TimeTo As Integer
    ''' <summary>
    ''' Indexed Monday 0 to Sunday 6, matching DayStr and MyDayOfWeek.
    ''' </summary>
    Public Days(6) As Boolean
    Public DateAny As Boolean
    Public DateFrom As Date
    Public DateTo As Date
    Private Shared DayStr() As String = {"Mon", "Tue", "Wed", "Thu", "Fri", "Sat", "Sun"}

    ''' <summary>
    ''' The defaults leave every part unrestricted. The 09:00–17:00 times and the 30-day range from
    ''' today only take effect once TimeAny or DateAny is cleared.
    ''' </summary>
    Public Sub New()
      TimeAny = True
      TimeFrom = 9 * 3600
      TimeTo = 17 * 3600
      For i = 0 To 6 : Days(i) = True : Next
      DateAny = True
      DateFrom = Now.Date
      DateTo = DateFrom.AddDays(30)
    End Sub
    Public Function DaysAny() As Boolean
      Return Days(0) AndAlso Days(1) AndAlso Days(2) AndAlso Days(3) AndAlso Days(4) AndAlso Days(5) AndAlso Days(6)
    End Function
    ''' <summary>
    ''' Uses culture-dependent short time and date formats, unlike SaveConfig. Each unrestricted
    ''' part is skipped, giving "Always" when none is restricted.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim str As String = ""
      If Not TimeAny Then
        str = New Date(2000, 1, 1).AddSeconds(TimeFrom).ToString("t") _
          & "-" & New Date(2000, 1, 1).AddSeconds(TimeTo).ToString("t")
      End If
      If Not DaysAny() Then
        If str.Length > 0 Then str &= ", "
        str &= DaysToString()
      End If
      If Not DateAny Then
        If str.Length > 0 Then str &= ", "
        str &= DateFrom.ToString("d") & "-" & DateTo.ToString("d")
      End If
      If str.Length > 0 Then
        Return str
      Else
        Return "Always"
      End If
    End Function
    ''' <summary>
    ''' State machine over the seven days: 0 means no day seen yet, 1 inside the first run, 2 after
    ''' that run ended, 3 a second run began. One run gives a range; more than one falls back to a
    ''' comma list. Examples: 1111100 gives "Mon-Fri", 1010000 reaches state 3 and gives "Mon,Wed",
    ''' and 0000011 stays in state 1 from Sat and gives "Sat-Sun".
    ''' </summary>
    Private Function DaysToString() As String
      Dim state As Integer = 0
      Dim first As Integer, last As Integer
      For i = 0 To 6
        Select Case state
          Case 0 : If Days(i) Then first = i : state = 1
          Case 1 : If Not Days(i) Then last = i - 1 : state = 2
          Case 2 : If Days(i) Then state = 3
        End Select
      Next
      Select Case state
        Case 0 : Return ""
        Case 1
          ' A run from Monday through Sunday means every day, which ToString already omits.
          If first = 0 Then Return ""
          If first = 6 Then Return DayStr(6)
          Return DayStr(first) & "-" & DayStr(6)
        Case 2
          If first = last Then Return DayStr(first)
          Return DayStr(first) & "-" & DayStr(last)
        Case 3
          Dim str As String = ""
          For i = 0 To 6
            If Days(i) Then str &= "," & DayStr(i)
          Next
          Return str.Substring(1)
        Case Else : Return "dummy"
      End Select
    End Function
    Public Function IncludesNow() As Boolean
      Dim dtNow As Date = Now
      If Not TimeAny Then
        ' Time bounds are inclusive at both ends. With 09:00–17:00, 17:00:00 (61200) still matches
        ' and 17:00:01 does not.
        Dim t As Integer = CInt(dtNow.TimeOfDay.TotalSeconds)
        If t < TimeFrom OrElse t > TimeTo Then Return False
      End If
      If Not Days(MyDayOfWeek(dtNow)) Then Return False
      If Not DateAny Then
        ' DateTo.AddDays(1) makes the whole last day match, up to the following midnight.
        If dtNow < DateFrom OrElse dtNow >= DateTo.AddDays(1) Then Return False
      End If
      Return True
    End Function
    Private Function MyDayOfWeek(ByVal d As Date) As Integer
      ' DayOfWeek numbers Sunday as 0. This shifts the values so Monday is 0 and Sunday is 6.
      Dim dw As Integer = CInt(d.DayOfWeek)
      If dw > 0 Then Return dw - 1
      Return 6
    End Function
    ''' <summary>
    ''' Compares only fields in effect: times are skipped when both have TimeAny, and dates when
    ''' both have DateAny. So periods that differ only in unused defaults are equal.
    ''' </summary>
    Public Shared Operator =(ByVal p1 As TimePeriod, ByVal p2 As TimePeriod) As Boolean
      If p1.TimeAny <> p2.TimeAny Then Return False
      If Not p1.TimeAny _
        AndAlso (p1.TimeFrom <> p2.TimeFrom OrElse p1.TimeTo <> p2.TimeTo) _
        Then Return False
      For i = 0 To 6
        If p1.Days(i) <> p2.Days(i) Then Return False
      Next
      If p1.DateAny <> p2.DateAny Then Return False
      If Not p1.DateAny _
        AndAlso (p1.DateFrom <> p2.DateFrom OrElse p1.DateTo <> p2.DateTo) _
        Then Return False
      Return True
    End Operator
    Public Shared Operator <>(ByVal p1 As TimePeriod, ByVal p2 As TimePeriod) As Boolean
      Return Not p1 = p2
    End Operator

    ''' <summary>
    ''' Gives strings like "I;09:00:00;17:00:00;1111100;A" (09:00 to 17:00, Mon to Fri, any date) or
    ''' "A;1111111;A". Times and dates use the invariant culture, so the text does not depend on locale.
    ''' </summary>
    Friend Function SaveConfig() As String
      ' Seconds become a clock time by adding them to a fixed base date, so 61200 is written as
      ' "17:00:00".
      Dim pfx As String = If(Me.TimeAny, "A", "I")
      If Not Me.TimeAny Then _
        pfx &= ";" & New Date(2000, 1, 1).AddSeconds(Me.TimeFrom).ToString("HH:mm:ss",
          System.Globalization.CultureInfo.InvariantCulture) _
        & ";" & New Date(2000, 1, 1).AddSeconds(Me.TimeTo).ToString("HH:mm:ss",
          System.Globalization.CultureInfo.InvariantCulture)
      pfx &= ";"
      For d = 0 To 6 : pfx &= If(Me.Days(d), "1", "0") : Next
      pfx &= ";" & If(Me.DateAny, "A", "I")
      If Not Me.DateAny Then pfx &= ";" _
        & Me.DateFrom.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) _
        & ";" & Me.DateTo.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
      Return pfx
    End Function

    ''' <summary>
    ''' Walks the semicolon-separated parts with index i, consuming two extra parts only when a flag
    ''' is "I". Example: "I;09:00:00;17:00:00;1111100;A" gives TimeFrom 32400, TimeTo 61200, Monday
    ''' to Friday and any date. Fields absent from the text keep constructor defaults. Short or
    ''' malformed text throws from the indexing or from Integer.Parse.
    ''' </summary>
    Friend Shared Function LoadConfig(ByVal s As String) As TimePeriod
      Dim rv As New TimePeriod()
      Dim t() = s.Split(";"c)
      Dim i = 0
      rv.TimeAny = (t(i) = "A") : i += 1
      If Not rv.TimeAny Then
        rv.TimeFrom = ParseCfgTime(t(i))
        rv.TimeTo = ParseCfgTime(t(i + 1))
        i += 2
      End If
      ' Each of the seven characters of the day part is tested for "1"; any other character clears
      ' that day.
      For d = 0 To 6 : rv.Days(d) = t(i)(d) = "1"c : Next : i += 1
      rv.DateAny = (t(i) = "A") : i += 1
      If Not rv.DateAny Then
        rv.DateFrom = ParseCfgDate(t(i))
        rv.DateTo = ParseCfgDate(t(i + 1)) : i += 2
      End If
      Return rv
    End Function

    ''' <summary>
    ''' Reads fixed positions, so "09:30:15" gives 9*3600 + 30*60 + 15 = 34215.
    ''' </summary>
    Private Shared Function ParseCfgTime(ByVal s As String) As Integer
      'hh:mm:ss
      Return Integer.Parse(s.Substring(0, 2)) * 3600 + Integer.Parse(s.Substring(3, 2)) * 60 + Integer.Parse(s.Substring(6, 2))
    End Function
    ''' <summary>
    ''' Reads fixed positions of yyyy-MM-dd. The Date constructor throws on a month or day out of
    ''' range.
    ''' </summary>
    Private Shared Function ParseCfgDate(ByVal s As String) As Date
      'yyyy-MM-dd
      Return New Date(Integer.Parse(s.Substring(0, 4)), Integer.Parse(s.Substring(5, 2)), Integer.Parse(s.Substring(8, 2)))
    End Function
  End Class

End Class

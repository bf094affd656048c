' Holds zone default values (SOA timers and contact, default TTL, zone transfer ACL, secondaries
' and notify targets) and stores them as JSON under the database setting "zonedefaults". MakeSOA
' builds an SOA record for a given name from these values, and Load_RETRO builds the same settings
' from the older XML config file.
Option Explicit On

Imports System.Xml

Class ZoneDefaultSettings
  Inherits JhJsonMappable
  Friend SOAEmail As DomName = DomName.Parse("nobody.invalid", True)
  Friend SOARefresh As Integer = 10800
  Friend SOARetry As Integer = 3600
  Friend SOAExpire As Integer = 1209600
  Friend SOAMinimum As Integer = 3600
  Friend ZTACL As New IPACL
  Friend DefaultTTL As Integer = 10800
  Friend Secondaries As New List(Of DomName)
  Friend NotifyNS As Boolean = True
  Friend AlsoNotify As New List(Of MyIPAddress)
  Public Overrides Sub JsonMap(m As JhJson.Mapper)
    ' The SOA contact is stored in mailbox form, converted with ToEmail and ParseEmail rather than
    ' as a plain domain name.
    m.MapString(Of DomName)("SOAEmail", SOAEmail, Function(d) d.ToEmail(False), Function(s) DomName.ParseEmail(s, True))
    m.Map("SOARefresh", SOARefresh)
    m.Map("SOARetry", SOARetry)
    m.Map("SOAExpire", SOAExpire)
    m.Map("SOAMinimum", SOAMinimum)
    m.MapStringArray(Of List(Of DomName))("Secondaries", Secondaries, Function(lst) lst.Select(Function(d) d.ToString(False)), Function(arr) arr.Select(Function(v) DomName.Parse(v, True)).ToList)
    m.Map(Of IPACL)("AllowZT", ZTACL)
    m.Map("NotifyNS", NotifyNS)
    ' The list is written as it is, but on reading each string is parsed with MyIPAddress.Parse.
    m.MapStringArray(Of List(Of MyIPAddress))("AlsoNotify", AlsoNotify, Function(lst) lst, Function(arr) arr.Select(Function(s) MyIPAddress.Parse(s)).ToList)
    m.Map("DefaultTTL", DefaultTTL)
  End Sub
  Public Function MakeSOA(name As DomName) As DNSRec_SOA
    Dim nowdt As DateTime = Now
    ' The serial is the local date as YYYYMMDD followed by 01, since month*10000, day*100 and the
    ' final 1 each fill their own two-digit places after the year.
    Return New DNSRec_SOA(name, Me.DefaultTTL, AppOptions.ServerName, Me.SOAEmail, New ZoneSerial(nowdt.Year * 1000000 + nowdt.Month * 10000 + nowdt.Day * 100 + 1), Me.SOARefresh, Me.SOARetry, Me.SOAExpire, Me.SOAMinimum, "")
  End Function
  Friend Sub SaveToDB()
    MyDatabase.UpdateSetting("zonedefaults", JhJson.Serialize(Of ZoneDefaultSettings)(Me))
  End Sub
  ''' <summary>
  ''' An unreadable or missing file gives plain defaults; absent elements keep the defaults, and
  ''' each attribute lookup falls back to the current value.
  ''' </summary>
  Friend Shared Function Load_RETRO() As ZoneDefaultSettings
    Dim Doc As New XmlDocument
    Try
      Doc.Load(AppDataDir & "\editrecs.config.xml")
    Catch
      Return New ZoneDefaultSettings
    End Try
    Dim cfg As XmlElement = DirectCast(Doc.GetElementsByTagName("config")(0), XmlElement)
    Dim defs As XmlElement = cfg("DefaultZone")
    Dim RET As New ZoneDefaultSettings
    Dim tmp As XmlElement
    tmp = defs("SOA")
    If tmp IsNot Nothing Then
      RET.SOAEmail = DomName.ParseEmail(GetAttrStr(tmp, "Email", RET.SOAEmail.ToEmail(False)), True)
      RET.SOARefresh = GetAttrInt(tmp, "Refresh", RET.SOARefresh)
      RET.SOARetry = GetAttrInt(tmp, "Retry", RET.SOARetry)
      RET.SOAExpire = GetAttrInt(tmp, "Expire", RET.SOAExpire)
      RET.SOAMinimum = GetAttrInt(tmp, "Minimum", RET.SOAMinimum)
    End If
    tmp = defs("Secondaries")
    If tmp IsNot Nothing Then
      For Each tmpssrv As XmlElement In tmp.GetElementsByTagName("server")
        RET.Secondaries.Add(DomName.Parse(tmpssrv.InnerText, True))
      Next
    End If
    tmp = defs("AllowZoneTransfer")
    If tmp IsNot Nothing Then RET.ZTACL = IPACL.FromXML(tmp)
    tmp = defs("Notify")
    If tmp IsNot Nothing Then
      RET.NotifyNS = GetAttrBool(tmp, "NS", True)
      ' A missing Also attribute parses "!" as the ACL text; only an ACL in state Some adds
      ' addresses, one per item, taken from its first IP.
      Dim acl As IPACL = IPACL.FromString(GetAttrStr(tmp, "Also", "!"))
      If acl.State = IPACL.StateEnum.Some Then
        acl.Items.ForEach(Sub(iai) RET.AlsoNotify.Add(iai.FirstIP))
      End If
    End If
    tmp = defs("DefaultTTL")
    If tmp IsNot Nothing Then
      RET.DefaultTTL = GetAttrInt(tmp, "ttl", RET.DefaultTTL)
    End If
    Return RET
  End Function
End Class

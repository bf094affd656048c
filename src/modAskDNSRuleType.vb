' Holds the table that pairs each AskDNSRuleType value with its JSON text.
Option Explicit On

Module modAskDNSRuleType
  ''' <summary>
  ''' Every text equals its enum member name, so values round-trip under the same names; a member
  ''' added to AskDNSRuleType has no JSON text in this map until it is listed here.
  ''' </summary>
  Public AskDNSRuleTypeEnumMap As New JhJson.EnumMap(Of AskDNSRuleType) From {
    {AskDNSRuleType.None, "None"},
    {AskDNSRuleType.RuleList, "RuleList"},
    {AskDNSRuleType.FromIpIs, "FromIpIs"},
    {AskDNSRuleType.FromIpV4, "FromIpV4"},
    {AskDNSRuleType.FromIpV6, "FromIpV6"},
    {AskDNSRuleType.FromIpInList, "FromIpInList"},
    {AskDNSRuleType.FromIpInPlugIn, "FromIpInPlugIn"},
    {AskDNSRuleType.QNameIs, "QNameIs"},
    {AskDNSRuleType.QNameInList, "QNameInList"},
    {AskDNSRuleType.QNameInPlugIn, "QNameInPlugIn"},
    {AskDNSRuleType.QTypeIs, "QTypeIs"},
    {AskDNSRuleType.RevIpIs, "RevIpIs"},
    {AskDNSRuleType.RevIpV4, "RevIpV4"},
    {AskDNSRuleType.RevIpV6, "RevIpV6"},
    {AskDNSRuleType.RevIpInList, "RevIpInList"},
    {AskDNSRuleType.RevIpInPlugIn, "RevIpInPlugIn"},
    {AskDNSRuleType.DnsBlIpIs, "DnsBlIpIs"},
    {AskDNSRuleType.DnsBlIpInList, "DnsBlIpInList"},
    {AskDNSRuleType.DnsBlIpInPlugIn, "DnsBlIpInPlugIn"},
    {AskDNSRuleType.IsDNSBL, "IsDNSBL"},
    {AskDNSRuleType.RA, "RA"},
    {AskDNSRuleType.RD, "RD"},
    {AskDNSRuleType.DateTimeIs, "DateTimeIs"},
    {AskDNSRuleType.PlugIn, "PlugIn"}
    }
End Module

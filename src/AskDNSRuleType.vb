''' <summary>
''' Values are grouped in blocks of ten per category: 10s source IP, 20s query name, 40s reverse IP,
''' 50s DNSBL. New members should stay inside their block.
''' </summary>
Friend Enum AskDNSRuleType As Integer
    None = 0
    RuleList = 1

    ' DOMAIN RULES
    '=====================================
    FromIpIs = 10
    FromIpV4 = 11
    FromIpV6 = 12
    FromIpInList = 13
    FromIpInPlugIn = 14

    ' Get answer to this question if this
    ' is a dnsbl or type a is a lookup for
    ' the parent domain.
    ' These type of queries also need you to check
    ' if this is proper DNSBL client before answering
    QNameIs = 20
    QNameInList = 21
    QNameInPlugIn = 22

    QTypeIs = 30

    ' REVIP QUERIES
    '=====================================
    RevIpIs = 40
    RevIpV4 = 41
    RevIpV6 = 42
    RevIpInList = 43
    RevIpInPlugIn = 44

    ' This is a bit special, we check if this
    ' IP is listed within a ReadOnlyHashList
    ' and is so, we match it.
    ' The list we want to check is "DnsBlAntispam"
    ' in Globals.vb.
    ' Keep in mind that we also need to have
    ' a real rule AFTER this rule that checks
    ' if this IP should get an reply and if there
    ' is a translated answer in a reply.
    ' We check against a ReadOnlyHashList
    DnsBlIpIs = 50
    ''' <summary>
    ''' 51 and 52 are unused, so the InList and InPlugIn members keep offsets 3 and 4, as in the
    ''' other blocks.
    ''' </summary>
    DnsBlIpInList = 53
    DnsBlIpInPlugIn = 54
    IsDNSBL = 55

    ' Recursion Available
    RA = 60

    ' Recursion Desired
    RD = 61

    ' Simple Date/Time checks
    DateTimeIs = 70

    PlugIn = 99
End Enum

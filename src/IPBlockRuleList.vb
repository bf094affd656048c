' Wraps the list of IPBlockRule entries for one side of the blocking settings. Serialize and
' DeSerialize convert the whole list to and from a JSON array element by element. Load_RETRO
' builds a list from XML item elements, skipping items with no type attribute and rules whose
' expiry has already passed.
Imports System.Xml

Class IPBlockRuleList
    Friend Rules As New List(Of IPBlockRule)
    Private IPv4Ranges As RangeList2(Of UInt32, String)
    Private IPv6Ranges As RangeList2(Of UInt128, String)

    Friend Function Serialize() As JhJson.Array
        Return Rules.ToJhJsonArray(AddressOf JhJson.Serialize(Of IPBlockRule))
    End Function
    Friend Shared Function DeSerialize(arr As JhJson.Array) As IPBlockRuleList
        Dim ipr = New IPBlockRuleList
        ipr.Rules = arr.Select(AddressOf JhJson.DeSerialize(Of IPBlockRule)).ToList
        Return ipr
    End Function
    Friend Sub Add(rule As IPBlockRule)
        Rules.Add(rule)
    End Sub
    Friend Shared Function Load_RETRO(elem As XmlElement) As IPBlockRuleList
        Dim rl = New IPBlockRuleList
        For Each iel In JHXML.GetChildElementsByName(elem, "item")
            If Not iel.HasAttribute("type") Then Continue For
            Dim rule = New IPBlockRule
            Select Case iel.GetAttribute("type")
                Case "ip"
                    rule.Match = New IPRange(MyIPAddress.Parse(iel.GetAttribute("ip")))
                Case "range"
                    rule.Match = New IPRange(MyIPAddress.Parse(iel.GetAttribute("from")), MyIPAddress.Parse(iel.GetAttribute("to")))
                Case "subnet"
                    ' A missing masksize attribute gives a mask length of 0.
                    rule.Match = New IPRange(MyIPAddress.Parse(iel.GetAttribute("ip")), CByte(JHXML.GetAttrInt(iel, "masksize", 0)))
            End Select
            ' Only the exact text never marks a permanent rule; any other value is read as a date.
            If iel.GetAttribute("expires") = "never" Then
                rule.NeverExpires = True
            Else
                rule.NeverExpires = False
                ' The fallback is Now, which the following check treats as already expired, so
                ' such a rule is dropped.
                rule.Expires = JHXML.GetAttrDateTime(iel, "expires", Now)
                If rule.Expires <= Now Then Continue For
            End If
            rule.Comments = JHXML.GetAttrStr(iel, "comments", "")
            rl.Rules.Add(rule)
        Next
        Return rl
    End Function
End Class

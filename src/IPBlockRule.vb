''' <summary>
''' Pairs an IPRange with an optional expiry and comments. In JSON, a missing Expires member means
''' the rule never expires. When present, Expires is read by fixed positions: the year at 0–3, then
''' two-digit month, day, hour, minute and second fields at 5, 8, 11, 14 and 17.
''' </summary>
Class IPBlockRule
    Inherits JhJsonMappable
    Friend Match As IPRange
    Friend Expires As DateTime
    Friend NeverExpires As Boolean
    Friend Comments As String = ""
    Public Overrides Sub JsonMap(m As JhJson.Mapper)
        m.MapString(Of IPRange)("Match", Match, Function(mt) mt.ToString, Function(s) IPRange.Parse(s))
        If Not m.DeSerialize Then
            If Not NeverExpires Then m.obj.Add("Expires", Expires)
        Else
            If m.obj.HasMember("Expires") Then
                NeverExpires = False
                Dim s = m.obj.GetString("Expires")
                Expires = New DateTime(Integer.Parse(s.Substring(0, 4)), Integer.Parse(s.Substring(5, 2)), Integer.Parse(s.Substring(8, 2)), Integer.Parse(s.Substring(11, 2)), Integer.Parse(s.Substring(14, 2)), Integer.Parse(s.Substring(17, 2)))
            Else
                NeverExpires = True
            End If
        End If
        m.MapDef("Comments", Comments, "")
    End Sub
End Class

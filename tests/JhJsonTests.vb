Imports System.Web.Script.Serialization

Public Class JhJsonTests
    <Fact>
    Public Sub EncodeJsonGivesTextThatAStandardParserReads()
        ' The key and value carry quotes, a backslash, CR LF, a tab, a control character and a
        ' non-ASCII letter, and all of them must survive escaping.
        Dim inner As New JhJson.Object From {{"quote""back\slash", "line" & vbCrLf & "tab" & vbTab & ChrW(1) & "é"}}
        inner.Add("when", New Date(2031, 2, 3, 4, 5, 6))
        Dim o As New JhJson.Object
        ' A value beyond the 32-bit range checks that large integers are written in full.
        o.Add("list", New JhJson.Array({New JhJson.Integer(-5000000000L), inner, New JhJson.Array()}))
        o.Add("flag", False)
        o.Add("empty", New JhJson.Object)
        ' Compact and indented output must both parse to the same values.
        For Each compact In {True, False}
            Dim parsed = DirectCast(New JavaScriptSerializer().DeserializeObject(o.EncodeJson(compact, 0)), Dictionary(Of String, Object))
            Dim list = DirectCast(parsed("list"), Object())
            Assert.Equal(-5000000000L, CLng(list(0)))
            Dim innerParsed = DirectCast(list(1), Dictionary(Of String, Object))
            Assert.Equal("line" & vbCrLf & "tab" & vbTab & ChrW(1) & "é", innerParsed("quote""back\slash"))
            ' Dates come out as text with no offset, which the parser returns as a plain string.
            Assert.Equal("2031-02-03T04:05:06", innerParsed("when"))
            Assert.Empty(DirectCast(list(2), Object()))
            Assert.Equal(False, parsed("flag"))
            Assert.Empty(DirectCast(parsed("empty"), Dictionary(Of String, Object)))
        Next
    End Sub

    <Fact>
    Public Sub MissingMembersReadAsTheirDefaults()
        Dim pi = JhJson.DeSerialize(Of PlugInConfig)(New JhJson.Object From {
            {"ID", "0f8b7d2e-1c55-4e0a-9d0c-123456789abc"}, {"Interface", "GetHost"}, {"DLL", "x.dll"}, {"TypeName", "X"}})
        Assert.Equal(New Guid("0f8b7d2e-1c55-4e0a-9d0c-123456789abc"), pi.ID)
        Assert.Equal(10, pi.MaxQueue)
        Assert.Equal(1, pi.MaxThreads)
        Assert.Equal(TriState.False, pi.AskDNS)
        Assert.Null(pi.AskDNSWhen)
        ' Serialize writes no member outside these names, so the defaulted MaxThreads and the null
        ' AskDNSWhen are left out.
        Assert.Empty(pi.Serialize().Members.Keys.Except({"ID", "Interface", "DLL", "TypeName", "MaxQueue", "AskDNS"}))
        Dim ms = JhJson.DeSerialize(Of SDNSMainOptions.MasterServer)(New JhJson.Object From {{"IP", "192.0.2.9"}})
        Assert.Equal("192.0.2.9", ms.IPAddr.ToString())
        ' A master server with no key member reads back with Key as Nothing.
        Assert.Null(ms.Key)
    End Sub
End Class

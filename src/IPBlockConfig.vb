' Holds the IP blocking settings: the automatic blocking thresholds and mode, plus the Blocked and
' Trusted rule lists. JsonMap reads and writes the JSON form through one mapper. When reading, it
' accepts either a nested AutoBlock object or a flat set of fields. SaveToDB stores that JSON
' under the ipblock setting. Load_RETRO builds the same settings from an XML file in the app data
' folder and passes its Blocked and Trusted elements to IPBlockRuleList.
Imports System.Xml

Class IPBlockConfig
    Inherits JhJsonMappable
    Friend AutoBlock As Boolean = False
    Friend AutoBlockReqs As Integer = 250
    Friend AutoBlockSecs As Integer = 5
    Friend AutoBlockMode As ABMode = ABMode.RateLimit
    Friend AutoBlockTTL As Integer = 86400

    Friend Blocked As New IPBlockRuleList
    Friend Trusted As New IPBlockRuleList

    Friend Enum ABMode
        RateLimit = 1
        FixedTime = 2
        Forever = 3
    End Enum

    ''' <summary>
    ''' Converts modes to and from the names stored in the JSON Mode field, in both directions.
    ''' </summary>
    Private Shared ABModeMap As New JhJson.EnumMap(Of ABMode) From {{ABMode.RateLimit, "RateLimit"}, {ABMode.FixedTime, "FixedTime"}, {ABMode.Forever, "Forever"}}
    Public Overrides Sub JsonMap(m As JhJson.Mapper)
        If m.DeSerialize Then
            If m.obj.HasMember("AutoBlock") Then
                Dim ab = m.obj.GetObject("AutoBlock")
                AutoBlock = ab.GetBool("Enabled")
                AutoBlockReqs = ab.GetInt("MaxReqs")
                AutoBlockSecs = ab.GetInt("WithinSecs")
                AutoBlockMode = ABModeMap.Parse(ab.GetString("Mode"))
                ' Only FixedTime has a fallback of 86400 here when the member is absent.
                AutoBlockTTL = ab.GetInt("FixedTime", 86400)
            Else
                ' In the flat form, AutoThreshold becomes the request cap over a 1-second window.
                ' An AutoDuration of 0 means Forever, and the TTL is then put back to 86400 so the
                ' written FixedTime field is not 0.
                AutoBlock = m.obj.GetBool("AutoEnabled")
                AutoBlockReqs = m.obj.GetInt("AutoThreshold")
                AutoBlockSecs = 1
                AutoBlockTTL = m.obj.GetInt("AutoDuration")
                If AutoBlockTTL = 0 Then
                    AutoBlockMode = ABMode.Forever
                    AutoBlockTTL = 86400
                Else
                    AutoBlockMode = ABMode.FixedTime
                End If
            End If
        Else
            ' Writing always produces the nested form, so settings read from flat fields are saved
            ' back nested.
            Dim ab = New JhJson.Object
            ab.Add("Enabled", AutoBlock)
            ab.Add("MaxReqs", AutoBlockReqs)
            ab.Add("WithinSecs", AutoBlockSecs)
            ab.Add("Mode", ABModeMap.GetString(AutoBlockMode))
            ab.Add("FixedTime", AutoBlockTTL)
            m.obj.Add("AutoBlock", ab)
        End If
        ' Both rule lists are mapped whichever auto-block form was read.
        m.MapArray(Of IPBlockRuleList)("Blocked", Blocked, Function(bl) bl.Serialize, AddressOf IPBlockRuleList.DeSerialize)
        m.MapArray(Of IPBlockRuleList)("Trusted", Trusted, Function(bl) bl.Serialize, AddressOf IPBlockRuleList.DeSerialize)
    End Sub
    Friend Sub SaveToDB()
        MyDatabase.UpdateSetting("ipblock", JhJson.Serialize(Me))
    End Sub

    ''' <summary>
    ''' Any failure to load the file, or to index its config element, returns the defaults.
    ''' </summary>
    Friend Shared Function Load_RETRO() As IPBlockConfig
        Dim ibc = New IPBlockConfig
        Dim xdoc As New XmlDocument
        Try
            xdoc.Load(AppDataDir & "\ip_blocking.config.xml")
        Catch ex As Exception
            Return ibc
        End Try
        Dim el As XmlElement
        Try
            el = xdoc("config")
        Catch ex As Exception
            Return ibc
        End Try

        Dim iel = el("AutoBlock")
        If iel IsNot Nothing Then
            ibc.AutoBlock = JHXML.GetAttrBool(iel, "Enabled", False)
            ibc.AutoBlockReqs = JHXML.GetAttrInt(iel, "MaxReqSec", ibc.AutoBlockReqs)
            ' MaxReqSec is a per-second count, so the window is fixed at 1 second. A Time of 0
            ' means Forever, as in the flat JSON form.
            ibc.AutoBlockSecs = 1
            ibc.AutoBlockTTL = JHXML.GetAttrInt(iel, "Time", ibc.AutoBlockTTL)
            If ibc.AutoBlockTTL = 0 Then
                ibc.AutoBlockMode = ABMode.Forever
                ibc.AutoBlockTTL = 86400
            Else
                ibc.AutoBlockMode = ABMode.FixedTime
            End If
        End If
        iel = el("Blocked")
        ' A missing Blocked or Trusted element leaves the empty list created with the object.
        If iel IsNot Nothing Then ibc.Blocked = IPBlockRuleList.Load_RETRO(iel)
        iel = el("Trusted")
        If iel IsNot Nothing Then ibc.Trusted = IPBlockRuleList.Load_RETRO(iel)
        Return ibc
    End Function
End Class

''' <summary>
''' Holds one DNS zone's configuration and converts it two ways: to and from JSON through the single
''' JsonMap method, and to and from the ";$Keyword value" comment headers of zone master-file text
''' through RenderRetroMFHeaders and ParseRetroMFHeaders. A null PrimaryIP marks a primary zone and
''' a set one marks a secondary, and that choice decides which keys JsonMap writes or reads. The
''' constructor derives the reverse subnet from the zone name and locks it, so DeSerialize builds
''' the object first and maps the JSON second. DNSZones holds the shared table of loaded zones and
''' the next database id counter.
''' </summary>
Friend Class ZoneSettings
    Inherits JhJsonMappable

#Region "Common Settings"
    Friend GroupID As Integer = 0

    Friend Suspended As Boolean = False

    Friend AllowZT As New IPACL
    ''' <summary>
    ''' Left Nothing instead of empty. ParseRetroMFHeaders creates it when the first key arrives,
    ''' and JsonMap treats Nothing and empty alike as nothing to write.
    ''' </summary>
    Friend AllowZTKeys As Dictionary(Of DomName, TSIGKey) = Nothing

    Friend Comments As String = ""
    Friend Account As String = ""
#End Region

#Region "Zone Type"
    Friend PrimaryIP As MyIPAddress = Nothing
    Public ReadOnly Property IsPrimary As Boolean
        Get
            Return (PrimaryIP Is Nothing)
        End Get
    End Property
    Public ReadOnly Property IsSecondary As Boolean
        Get
            Return (PrimaryIP IsNot Nothing)
        End Get
    End Property
#End Region

#Region "Primary Zones"

#Region "ZoneTransfer"
    Friend ZTTSigKey As TSIGKey = Nothing
#End Region

#Region "Notifications"
    Friend NotifyNS As Boolean = True
    Friend AlsoNotify As New List(Of MyIPAddress)
#End Region

#Region "AllowUpdate"
    Friend DefaultTTL As Integer = 3600
    Friend AllowUpdate As New IPACL

    Private _ReverseSN As IPRange = Nothing
    ''' <summary>
    ''' Set only by the constructor. When the zone name already yields a subnet, the ReverseSN
    ''' setter drops every later assignment, so a "ReverseSN" value read from JSON cannot replace
    ''' the derived one.
    ''' </summary>
    Private ReadOnly _ReverseSNLock As Boolean
    Friend Property ReverseSN As IPRange
        Get
            Return _ReverseSN
        End Get
        Set(value As IPRange)
            If Not _ReverseSNLock Then
                _ReverseSN = value
            End If
        End Set
    End Property

    Public ReadOnly Property IsReverse As Boolean
        Get
            Return (ReverseSN IsNot Nothing)
        End Get
    End Property
#End Region

#Region "Auto Sign"
    Friend AutoSign As Boolean
    Friend AutoSignRepeatDays As Integer = 15, AutoSignValidDays As Integer = 45
    Friend GenZSK As Boolean
    Friend GenZSKDays As Integer = 30
    Friend GenZSKAlgo As DnsSec.Algo = DnsSec.Algo.RSASHA256, GenZSKKeySize As Integer = 1024
    Friend GenZSKRemoveDays As Integer = 15
    Friend NSEC3 As Boolean, NSEC3SaltLength As Integer = 8, NSEC3Iterations As Integer = 0
    Friend DNSSECKeyFile As String = Nothing
    Friend DefaultKskDays As Integer = 180, DefaultZskDays As Integer = 45
#End Region

#End Region

    Friend Sub New(zoneName As DomName)
        _ReverseSN = DNSUtil.ReverseSubnetFromZoneName(zoneName)
        _ReverseSNLock = _ReverseSN IsNot Nothing
    End Sub

    ''' <summary>
    ''' Constructing first puts the reverse-subnet lock in place before JsonMap runs in read mode.
    ''' </summary>
    Friend Shared Function DeSerialize(zoneName As DomName, obj As JhJson.Object) As ZoneSettings
        Dim rv As New ZoneSettings(zoneName)
        rv.JsonMap(New JhJson.Mapper With {.DeSerialize = True, .obj = obj})
        Return rv
    End Function

    Public Overrides Sub JsonMap(m As JhJson.Mapper)
        ' Local copy mapped by reference. When writing, it carries the current type. When reading,
        ' MapString overwrites it from "Type", and the branch below then reads only that type's
        ' keys. PrimaryIP itself is not assigned until the secondary branch maps it.
        Dim secondary As Boolean = Me.IsSecondary

        m.MapString(Of Boolean)("Type",
                                secondary,
                                Function(v As Boolean) As String
                                    Return If(v, "Secondary", "Primary")
                                End Function,
                                Function(s As String) As Boolean
                                    ' Lower-casing makes the match case-insensitive. Any other
                                    ' text throws, which aborts the whole deserialization.
                                    s = s.ToLower()
                                    If s = "secondary" Then
                                        Return True
                                    ElseIf s = "primary" Then
                                        Return False
                                    Else
                                        Throw New Exception("Invalid Type value")
                                    End If
                                End Function,
                                Function(v As Boolean) As Boolean
                                    Return False
                                End Function,
                                Function() As Boolean
                                    ' Checks the JSON object for a PrimaryIP member, linking the
                                    ' secondary type to that key's presence.
                                    Return m.obj.Members.ContainsKey("PrimaryIP")
                                End Function
                                )

        ' Secondary zones map only PrimaryIP and ZTKey. All primary-only settings are neither
        ' written nor read for them, so after DeSerialize those fields keep their initial values.
        If secondary Then
            m.Map("PrimaryIP", PrimaryIP)
            m.MapDefNull("ZTKey", ZTTSigKey)
        Else
            m.MapDef("DefaultTTL", DefaultTTL, 3600)
            m.Map("AllowUpdate", AllowUpdate, Function(v As IPACL) v.None, Function() New IPACL)
            m.MapDef("NotifyNS", NotifyNS, True)
            m.MapStringArray(Of List(Of MyIPAddress))("AlsoNotify",
                                                      AlsoNotify,
                                                      Function(v As List(Of MyIPAddress)) As IEnumerable
                                                          Return v
                                                      End Function,
                                                      Function(arr As IEnumerable(Of String)) As List(Of MyIPAddress)
                                                          Return New List(Of MyIPAddress)(arr.Select(AddressOf MyIPAddress.Parse))
                                                      End Function,
                                                      Function(v As List(Of MyIPAddress)) (v.Count = 0),
                                                      Function() New List(Of MyIPAddress))
            m.MapStringDefNull(Of IPRange)("ReverseSN",
                                           ReverseSN,
                                           Function(v As IPRange)
                                               Return v.ToString()
                                           End Function,
                                                  Function(v As String)
                                                      Return IPRange.Parse(v)
                                                  End Function
                                                  )

            m.MapDef("AutoSign", AutoSign, False)
            ' AutoSign is mapped before this test, so on reading the test sees the JSON value. The
            ' nested settings use Map rather than MapDef and exist only while the switch is on.
            ' GenZSK works the same way one level down.
            If AutoSign Then
                m.Map("AutoSignRepeatDays", AutoSignRepeatDays)
                m.Map("AutoSignValidDays", AutoSignValidDays)
                m.MapDef("GenZSK", GenZSK, False)
                If GenZSK Then
                    m.Map("GenZSKDays", GenZSKDays)
                    m.MapString("GenZSKAlgo", GenZSKAlgo, AddressOf DnsSec_Algo_Extensions.ToConfig, AddressOf DnsSec.AlgoParse)
                    m.Map("GenZSKKeySize", GenZSKKeySize)
                    m.Map("GenZSKRemoveDays", GenZSKRemoveDays)
                End If
            End If
            m.MapDef("NSEC3", NSEC3, False)
            If NSEC3 Then
                m.Map("NSEC3SaltLength", NSEC3SaltLength)
                m.Map("NSEC3Iterations", NSEC3Iterations)
            End If
            ' Null and empty file names both count as the default, which is Nothing.
            m.Map("DNSSECKeyFile", DNSSECKeyFile, Function(v As String) String.IsNullOrEmpty(v), Function() CType(Nothing, String))
            m.MapDef("DefaultKSKDays", DefaultKskDays, 180)
            m.MapDef("DefaultZSKDays", DefaultZskDays, 45)
        End If

        ' These settings apply to both zone types, so they are mapped outside the branch.
        m.MapDef("Group", GroupID, 0)
        m.MapDef("Suspended", Suspended, False)
        m.Map("AllowZT", AllowZT, Function(v As IPACL) v.None, Function() New IPACL)
        ' Each key's Name becomes its dictionary key when reading.
        m.Map(Of DomName, TSIGKey)("AllowZTKeys", AllowZTKeys, Function(k As TSIGKey) k.Name, Function(v As Dictionary(Of DomName, TSIGKey)) (v Is Nothing) OrElse (v.Count = 0), Function() CType(Nothing, Dictionary(Of DomName, TSIGKey)))
        m.MapDef("Comments", Comments, "")
        m.MapDef("Account", Account, "")
    End Sub

    ''' <summary>
    ''' Writes the settings as master-file comment lines in the form ParseRetroMFHeaders reads back.
    ''' Free-text comments come first, then one ";$Keyword" line for each setting that differs from
    ''' its default.
    ''' </summary>
    Public Sub RenderRetroMFHeaders(toStrm As IO.TextWriter)
        Dim strTmp As String = Me.Comments
        Dim i As Integer
        While strTmp.Length > 0
            ' Splits on CRLF and drops empty lines. For "a" CRLF CRLF "b": i=1 writes "; a", then
            ' i=0 writes nothing, then i=-1 becomes 1 and writes "; b".
            i = strTmp.IndexOf(vbCrLf)

            If i < 0 Then i = strTmp.Length

            If i > 0 Then
                toStrm.WriteLine("; " & strTmp.Substring(0, i))
            End If
            If i < strTmp.Length Then
                strTmp = strTmp.Substring(i + 2)
            Else
                strTmp = ""
            End If
        End While

        If Not Me.AllowZT.None Then
            toStrm.WriteLine(";$AllowZT " & Me.AllowZT.ToString)
        End If

        If Me.AllowZTKeys IsNot Nothing Then
            For Each tk As TSIGKey In Me.AllowZTKeys.Values
                toStrm.WriteLine(";$AllowZTKey " & tk.ToMFHeader())
            Next
        End If

        If Not Me.AllowUpdate.None Then
            toStrm.WriteLine(";$AllowUpdate " & Me.AllowUpdate.ToString)
        End If

        If Not Me.NotifyNS Then
            toStrm.WriteLine(";$NoNotify")
        End If

        If Me.AlsoNotify.Count > 0 Then
            ' The addresses go through an IPACL so the text matches IPACL.FromString in the
            ' parser, which takes back each item's FirstIP.
            Dim al As New IPACL

            Me.AlsoNotify.ForEach(Sub(ip) al.Add(ip))

            toStrm.WriteLine(";$AlsoNotify " & al.ToString)
        End If

        If Not String.IsNullOrEmpty(Me.DNSSECKeyFile) Then
            toStrm.WriteLine(";$DNSSECKeyFile " & Me.DNSSECKeyFile)
        End If

        ' A transfer key is written only for secondary zones.
        If (PrimaryIP IsNot Nothing) AndAlso (Me.ZTTSigKey IsNot Nothing) Then
            toStrm.WriteLine(";$ZTKey " & Me.ZTTSigKey.ToMFHeader)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the header-backed settings from master-file text. These fields are reset first, so
    ''' a header missing from the text clears the old value. GroupID, Suspended, Account, PrimaryIP
    ''' and the DNSSEC signing options are left untouched.
    ''' </summary>
    Friend Sub ParseRetroMFHeaders(fileContent As String)
        Dim ttl As Integer
        Dim tk As TSIGKey

        Me.ZTTSigKey = Nothing
        Me.NotifyNS = True
        Me.AlsoNotify = New List(Of MyIPAddress)
        Me.DNSSECKeyFile = Nothing
        Me.AllowUpdate = New IPACL
        Me.AllowZT = New IPACL
        Me.AllowZTKeys = Nothing
        Me.Comments = ""
        Me.DefaultTTL = 3600

        Dim strLine, strValue As String, i As Integer

        Dim strmRdr As New IO.StringReader(fileContent)
        While True
            strLine = strmRdr.ReadLine
            If strLine Is Nothing Then Exit While
            strLine = strLine.Trim

            ' A trailing ";" comment after the TTL is cut off. An unparsable TTL leaves the reset
            ' value of 3600.
            If strLine.StartsWith("$TTL ", StringComparison.InvariantCultureIgnoreCase) Then
                strLine = strLine.Substring(5).Trim
                i = strLine.IndexOf(";")
                If i >= 0 Then strLine = strLine.Substring(0, i).Trim
                If DNSUtil.TryParseTTL(strLine, ttl) = True Then
                    Me.DefaultTTL = ttl
                End If

            ElseIf strLine.Length < 2 Then
                ' Ignore
            ElseIf (strLine.StartsWith(";")) Then
                strLine = strLine.Substring(1).Trim

                ' Safe to index here. The line was trimmed and has at least two characters, so
                ' something other than whitespace follows the ";".
                If strLine.Chars(0) = "$"c Then
                    ' The keyword ends at the first space. A bare ";$NoNotify" sets i to the line
                    ' length, leaving an empty value.
                    i = strLine.IndexOf(" "c)
                    If i < 0 Then i = strLine.Length

                    If i < strLine.Length Then
                        strValue = strLine.Substring(i + 1).Trim
                    Else
                        strValue = ""
                    End If

                    ' Keywords match case-insensitively. Unknown keywords fall through the Select
                    ' and are ignored.
                    Select Case strLine.Substring(1, i - 1).ToUpperInvariant
                        Case "ALLOWZT" : If strValue.Length > 0 Then Me.AllowZT = IPACL.FromString(strValue)
                        Case "ALLOWZTKEY"
                            If TSIGKey.TryParseMF(strValue, tk) Then
                                If Me.AllowZTKeys Is Nothing Then
                                    Me.AllowZTKeys = New Dictionary(Of DomName, TSIGKey)
                                End If
                                ' A second key with the same name makes Dictionary.Add throw.
                                Me.AllowZTKeys.Add(tk.Name, tk)
                            End If
                        Case "NONOTIFY" : Me.NotifyNS = False
                        Case "ALSONOTIFY"
                            If strValue.Length > 0 Then
                                Dim acl As IPACL = IPACL.FromString(strValue)
                                ' Only an ACL in the Some state contributes addresses, one FirstIP
                                ' per item.
                                If acl.State = IPACL.StateEnum.Some Then
                                    acl.Items.ForEach(Sub(iai) Me.AlsoNotify.Add(iai.FirstIP))
                                End If
                            End If
                        Case "ALLOWUPDATE" : If strValue.Length > 0 Then Me.AllowUpdate = IPACL.FromString(strValue)
                        Case "DNSSECKEYFILE" : If strValue.Length > 0 Then Me.DNSSECKeyFile = strValue
                        Case "ZTKEY" : TSIGKey.TryParseMF(strValue, Me.ZTTSigKey)
                    End Select
                Else
                    ' Plain comment lines are joined with CRLF, the reverse of the splitting in
                    ' RenderRetroMFHeaders. Blank or one-character comment lines were already
                    ' skipped, so they are lost.
                    Comments &= If(Me.Comments.Length > 0, vbCrLf, "") & strLine
                End If
            End If
        End While
    End Sub
End Class

Friend Class DNSZones
    ''' <summary>
    ''' Shared by every caller and keyed by zone name. NextZoneDbID starts at 1.
    ''' </summary>
    Friend Shared Zones As Dictionary(Of DomName, DNSZone)
    Friend Shared NextZoneDbID As Integer = 1
End Class

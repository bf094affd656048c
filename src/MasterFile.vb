' Reads and writes DNS zone data in master-file text form. Parse takes logical lines from GetLine,
' which folds bracketed and quoted continuations into one string. It then tokenises each line
' through a Line object, whose TryGet methods consume parts left to right and capture any trailing
' ";" comment. Records outside the zone, records of other classes and records before the apex SOA
' are dropped, and the SOA can supply the default TTL. SaveRecords goes the other way: it
' optionally sorts with RecComparer, picks a $TTL and writes each record in a form Parse reads
' back, while SaveComments emits ";" lines.
Option Explicit On
Option Strict On
Option Infer Off

Friend Class MasterFile

  ''' <summary>
  ''' Characters GetLine must inspect to decide whether a physical line continues: escapes, quotes,
  ''' brackets and comment starts.
  ''' </summary>
  Private Shared LineJoinChars() As Char = {"\"c, """"c, "("c, ")"c, ";"c}

  ''' <summary>
  ''' Owner names are resolved against Origin, which starts as the zone name and changes with
  ''' $ORIGIN. lastName carries the previous owner for lines that begin with a blank. With SkipSOA
  ''' the SOA wait is skipped and every SOA is dropped, and without $TTL the default TTL stays 0.
  ''' </summary>
  Friend Shared Function Parse(ByVal mfData As String, ByVal zoneName As DomName, Optional ByVal SkipSOA As Boolean = False) As DnsRecStoreZoneWC
    Dim mfStrRdr As New IO.StringReader(mfData)
    Dim soaDone As Boolean = SkipSOA 'Als SkipSOA true ist, nicht warten
    Dim haveDefaultTTL As Boolean = False
    Dim DefaultTTL As Integer
    Dim havePerRecTTL As Boolean
    Dim RecTTL As Integer
    Dim Origin As DomName = zoneName
    Dim lastName As DomName = zoneName
    Dim RecType As DNSUtil.DNSRecType
    Dim Rec As DNSRecord
    Dim str As String
    Dim curLine As Line

    Dim resultZone As New DnsRecStoreZoneWC(zoneName)

    Dim curComments As String = ""

    Do
      ' Nothing means the reader is exhausted, so the zone built so far is returned, even if no
      ' SOA was found.
      curLine = GetLine(mfStrRdr)
      If curLine Is Nothing Then Return resultZone
      ' A line is at EOL right after construction only when it is empty or starts with ";"; before
      ' the SOA, such comment lines are gathered.
      If Not soaDone AndAlso curLine.EOL() Then
        'Leerzeile, $-Direktive, Zeile, die nur Kommentare enthaelt behandeln
        str = curLine.Comment()
        If str.Length = 0 Then Continue Do
        If str(0) = "$"c Then Continue Do
        curComments &= str & vbNewLine
        Continue Do
      End If
      ' The first part is "" when the line starts with a blank or tab, meaning the owner is
      ' omitted and lastName is reused.
      If Not curLine.TryGetPart(str) Then Continue Do
      ' $TTL and $ORIGIN change state for later lines only, and nothing else on the line is read.
      ' Origin is passed as both base and target, so a relative $ORIGIN is resolved against the
      ' current one.
      If str.Length > 0 AndAlso str(0) = "$"c Then
        Select Case str
          Case "$TTL"
            If curLine.TryGetTTL(DefaultTTL) Then haveDefaultTTL = True Else Continue Do
          Case "$ORIGIN"
            If Not curLine.TryGetDomName(Origin, Origin) Then Continue Do
          Case Else
            Continue Do
        End Select
      Else
        ' Every owner, given or inherited, must end with the zone name, and records for names
        ' outside the zone are skipped.
        If str.Length > 0 Then
          'Name ist angegeben
          If DomName.TryParseMFString(str, Origin, lastName) Then
            'Name ist gueltig
            If Not lastName.EndsWith(zoneName) Then Continue Do
          Else
            Continue Do
          End If
        Else
          'Name ist nicht angegeben
          If Not lastName.EndsWith(zoneName) Then Continue Do
        End If
        ' Master files allow TTL and class in either order, so the class test runs both before and
        ' after the optional TTL. Only IN or CLASS1 is kept; CH, HS or any other CLASSn drops the
        ' line.
        If Not curLine.TryGetPart(str) Then Continue Do
        str = str.ToUpperInvariant()
        'str enthaelt Class oder TTL
        If str = "IN" OrElse str = "CLASS1" Then
          If Not curLine.TryGetPart(str) Then Continue Do
          str = str.ToUpperInvariant()
        ElseIf str = "CH" Then
          Continue Do
        ElseIf str = "HS" Then
          Continue Do
        ElseIf Left(str, 5) = "CLASS" Then
          Continue Do
        End If
        'str enthaelt die TTL oder den Typ
        If str(0) >= "0" And str(0) <= "9" Then
          'str enthaelt die TTL
          If Not DNSUtil.TryParseTTL(str, RecTTL) Then Continue Do
          ' havePerRecTTL remembers whether this record named its own TTL, so the SOA branch knows
          ' whether to override it.
          havePerRecTTL = True
          'naechster Part kommt
          If Not curLine.TryGetPart(str) Then Continue Do
          str = str.ToUpperInvariant()
        Else
          'str enthaelt den Typ
          RecTTL = DefaultTTL
          ' Without its own TTL the record takes the current default, which for the SOA may still
          ' be 0 until its minimum field is applied below.
          havePerRecTTL = False
        End If
        'str kann IN oder CLASS enthalten
        If str = "IN" OrElse str = "CLASS1" Then
          If Not curLine.TryGetPart(str) Then Continue Do
          str = str.ToUpperInvariant()
        ElseIf str = "CH" Then
          Continue Do
        ElseIf str = "HS" Then
          Continue Do
        ElseIf Left(str, 5) = "CLASS" Then
          Continue Do
        End If
        'str enthaelt den Typ
        If DNSUtil.TryParseRecType(str, RecType) Then
          ' NULL records and type codes 248 through 255 are not loaded.
          If RecType <> DNSUtil.DNSRecType.NULL Then
            If RecType < 248 OrElse RecType > 255 Then
              Dim RecLen As Integer
              ' The generic form is "\#", then a length, then hex. Example: "\# 4 0A 00 00 01"
              ' reads length 4 and gives recHex "0A000001", four bytes. Hex decoding to fewer
              ' bytes than the length drops the line, and length 0 needs no hex.
              If curLine.PeekUnknownDataToken() Then
                If Not curLine.TryGetInt(RecLen) Then Continue Do
                Dim recBytes() As Byte
                If RecLen = 0 Then
                  recBytes = {}
                Else
                  Dim recHex As String = curLine.GetUnknownData().Replace(" ", "").Replace(vbTab, "")
                  If Not DNSUtil.TryParseHex(recHex, recBytes) Then Continue Do
                  If recBytes.Length < RecLen Then Continue Do
                End If
                Rec = DNSRecord.FromRdr(lastName, RecType, RecTTL, New DNSPacketReader(recBytes, RecLen, 0), curLine.Comment())
              Else
                ' Otherwise the record type's own parser consumes the remaining parts, with Origin
                ' for relative names.
                Rec = DNSRecord.FromMF(lastName, RecType, RecTTL, curLine, Origin)
              End If
              ' Nothing signals data the type's parser rejected.
              If Rec Is Nothing Then Continue Do
              ' Until the SOA arrives every other record is discarded, and the SOA must sit at the
              ' zone name itself.
              If Not soaDone Then
                If Rec.Type <> DNSUtil.DNSRecType.SOA Then Continue Do
                If Not (Rec.Name = zoneName) Then Continue Do
                ' Without $TTL the SOA minimum becomes the default for later records, and the SOA
                ' itself is cloned with it unless it named its own TTL. Example: no $TTL and a
                ' minimum of 3600 give the SOA and every later TTL-less record a TTL of 3600.
                If Not haveDefaultTTL Then
                  DefaultTTL = DirectCast(Rec, DNSRec_SOA).Data_Minimum
                  If Not havePerRecTTL Then
                    Rec = Rec.Clone(Rec.Name, DefaultTTL)
                  End If
                End If
                soaDone = True
              Else
                ' Once the SOA is set, any further SOA is ignored.
                If Rec.Type = DNSUtil.DNSRecType.SOA Then Continue Do
              End If
              resultZone.Add(Rec, True)
            End If
          End If
        End If
      End If
    Loop
  End Function

  ''' <summary>
  ''' Lines are joined while a "(" or a quote is open, and the scan resumes at the join point. A "("
  ''' or its closing ")" outside quotes becomes a blank, so the parts stay separated. Example: "@ IN
  ''' SOA a b ( 1 ; serial" plus "2 3 4 5 )" becomes one line with "; serial" dropped and 1 to 5 as
  ''' parts.
  ''' </summary>
  Private Shared Function GetLine(ByVal txtRdr As IO.TextReader) As Line
    Dim str As String = txtRdr.ReadLine()
    If str Is Nothing Then Return Nothing
    Dim openQ As Boolean = False
    Dim openBR As Boolean = False
    Dim i As Integer = 0
    Do
      i = str.IndexOfAny(LineJoinChars, i)
      If i >= 0 Then
        Select Case str(i)
          Case "\"c
            ' A backslash at the very end is removed and the position is held so the scan stops
            ' there. Any other backslash skips the escaped character, so an escaped quote, bracket
            ' or ";" is not treated as syntax.
            If i = str.Length - 1 Then
              str = str.Substring(0, str.Length - 1)
              i -= 1
            Else
              i += 1
            End If
          Case """"c
            ' Brackets and ";" inside quotes are ordinary text.
            openQ = Not openQ
          Case "("c
            If Not openQ Then
              ' Only one level is tracked: a second "(" leaves openBR set, the first ")" closes
              ' it, and a ")" with none open stays in the text.
              openBR = True
              str = str.Substring(0, i) & " " & str.Substring(i + 1)
            End If
          Case ")"c
            If Not openQ Then
              If openBR Then
                openBR = False
                str = str.Substring(0, i) & " " & str.Substring(i + 1)
              End If
            End If
          Case ";"c
            If Not openQ Then
              ' Inside brackets the comment is cut off so the next line can be appended, and i is
              ' stepped back so the increment lands on the end. On a single line the comment stays
              ' for Line to extract, and moving i past the end stops the scan.
              If openBR Then
                str = str.Substring(0, i) 'Trim( statt SubString( waere auch ok
                i -= 1
              Else
                i = str.Length
              End If
            End If
        End Select
        i += 1
        If i < str.Length Then Continue Do
      End If
      If Not (openBR Or openQ) Then Exit Do
      Dim nextLine As String = txtRdr.ReadLine()
      ' End of input with brackets or quotes still open returns what was gathered.
      If nextLine Is Nothing Then Exit Do
      ' Scanning restarts where the appended text begins, so already scanned characters are not
      ' toggled twice. Inside a quote the newline is kept; otherwise a blank joins the lines.
      i = str.Length
      If openQ Then
        str &= vbNewLine & nextLine
      Else
        str &= " " & nextLine
      End If
    Loop
    Return New Line(str)
  End Function

  ''' <summary>
  ''' Tokeniser over one logical line. MFLPos points at the next unread part or at the end, and the
  ''' last trailing comment met is kept for Comment().
  ''' </summary>
  Public Class Line

    Friend Sub New(ByVal initStr As String)
      MFLStr = initStr
      MFLPos = 0
      _Comment = ""
      ' A line starting with ";" is all comment and has no parts.
      If MFLStr.Length > 0 AndAlso MFLStr(0) = ";"c Then
        _Comment = MFLStr.Substring(1).Trim()
        MFLPos = MFLStr.Length
      End If
    End Sub

    Private MFLStr As String
    Private MFLPos As Integer
    Private _Comment As String

    ''' <summary>
    ''' An unquoted part ends at a blank, a quote or a ";" comment start.
    ''' </summary>
    Private Shared MFLSep() As Char = {" "c, ControlChars.Tab, """"c, ";"c}

    Friend Function Comment() As String
      Return _Comment
    End Function
    Friend Function EOL() As Boolean
      Return MFLPos >= MFLStr.Length
    End Function

    Friend Function TryGetPart(ByRef ToStr As String) As Boolean
      If MFLPos >= MFLStr.Length Then Return False 'Kein naechstes Teil mehr vorhanden
      Dim SepPos As Integer
      Select Case MFLStr(MFLPos)
        ' Only the first call can land on whitespace, since each call moves past blanks
        ' afterwards; the empty part reports an omitted owner name.
        Case " "c, ControlChars.Tab
          MFLPos += 1
          ToStr = ""        'Leeres Teil, weil nur ein Leerzeichen da ist
        Case """"c
          'String in Anfuehrungszeichen, Backslashes muessen noch ersetzt werden
          SepPos = MFLStr.IndexOf(""""c, MFLPos + 1)
          If SepPos < 0 Then SepPos = MFLStr.Length
          Dim backSlashPos As Integer = MFLStr.IndexOf("\"c, MFLPos + 1)
          If backSlashPos < 0 Then backSlashPos = MFLStr.Length
          Do While backSlashPos < SepPos And backSlashPos < MFLStr.Length - 1
            SepPos = MFLStr.IndexOf(""""c, backSlashPos + 2) : If SepPos < 0 Then SepPos = MFLStr.Length
            backSlashPos = MFLStr.IndexOf("\"c, backSlashPos + 2) : If backSlashPos < 0 Then backSlashPos = MFLStr.Length
          Loop
          ToStr = MFLStr.Substring(MFLPos + 1, SepPos - MFLPos - 1)
          MFLPos = SepPos + 1
        Case Else
          ' The search starts one past the current character, so the first character always
          ' belongs to the part.
          SepPos = MFLStr.IndexOfAny(MFLSep, MFLPos + 1)
          If SepPos < 0 Then SepPos = MFLStr.Length
          ToStr = MFLStr.Substring(MFLPos, SepPos - MFLPos)
          MFLPos = SepPos
      End Select
      MovePosToNextPart()
      Return True
    End Function

    ''' <summary>
    ''' Reads one key or key=value item, with keys lowercased. A character other than a letter,
    ''' digit, "-" or "=" before a separator returns False and leaves the position unchanged. The
    ''' value is the next part, so it may be quoted. A blank after "=" yields an empty value and
    ''' leaves the following text as the next item.
    ''' </summary>
    Friend Function TryGetKV(ByRef kv As KeyValuePair(Of String, String)) As Boolean
      If MFLPos >= MFLStr.Length Then Return False 'Kein naechstes Teil mehr vorhanden
      Dim cntr As Integer = 0
      Do
        'Laenge des Keys cntr bestimmen
        If MFLPos + cntr >= MFLStr.Length Then
          'EOL
          kv = New KeyValuePair(Of String, String)(MFLStr.Substring(MFLPos, cntr).ToLower(), "")
          MFLPos += cntr
          Return True
        End If
        Dim c As Char = MFLStr(MFLPos + cntr)
        If cntr > 0 AndAlso c = ";" Then
          'It a comment
          kv = New KeyValuePair(Of String, String)(MFLStr.Substring(MFLPos, cntr).ToLower(), "")
          ' A ";" ends a bare key, and the rest of the line becomes the comment.
          _Comment = MFLStr.Substring(MFLPos + cntr + 1).Trim()
          MFLPos = MFLStr.Length
          Return True
        End If
        ' So does a bare key followed by a blank, as DataToMF writes one before further keys.
        If cntr > 0 AndAlso (c = " "c OrElse c = ControlChars.Tab) Then
          kv = New KeyValuePair(Of String, String)(MFLStr.Substring(MFLPos, cntr).ToLower(), "")
          MFLPos += cntr
          MovePosToNextPart()
          Return True
        End If
        If cntr > 0 AndAlso c = "="c Then
          'It's a kv separator
          Dim k As String = MFLStr.Substring(MFLPos, cntr).ToLower()
          MFLPos += cntr + 1
          Dim v As String = Nothing
          If Not TryGetPart(v) Then v = ""
          kv = New KeyValuePair(Of String, String)(k, v)
          Return True
        End If
        If (c < "a"c OrElse c > "z") AndAlso (c < "A"c OrElse c > "Z") AndAlso (c < "0"c OrElse c > "9"c) AndAlso c <> "="c AndAlso c <> "-"c Then
          Return False
        End If
        cntr += 1
      Loop
    End Function

    ''' <summary>
    ''' Called after every consumed part so MFLPos never rests on blanks; a ";" there turns the
    ''' remainder into the comment and ends the line.
    ''' </summary>
    Private Sub MovePosToNextPart()
      'Weiterschalten bis zum naechsten Teil
      Do While MFLPos < MFLStr.Length AndAlso (MFLStr(MFLPos) = " "c OrElse MFLStr(MFLPos) = ControlChars.Tab) 'Leerzeichen muessen nicht mehr geprueft werden
        MFLPos += 1
      Loop
      If MFLPos < MFLStr.Length AndAlso MFLStr(MFLPos) = ";"c Then
        'Rest war Kommentar
        _Comment = MFLStr.Substring(MFLPos + 1).Trim()
        MFLPos = MFLStr.Length
      End If
    End Sub

    Friend Function TryGetDomName(ByVal Origin As DomName, ByRef ToName As DomName) As Boolean
      Dim str As String
      If Not TryGetPart(str) Then Return False
      ' An empty part comes only from a leading blank or an empty quoted string, neither of which
      ' is a name.
      If str.Length = 0 Then Return False 'LeerString
      Return DomName.TryParseMFString(str, Origin, ToName)
    End Function

    Friend Function TryGetCharStr(ByRef ToCharStr As DNSCharStr, ByVal acceptTooLong As Boolean) As Boolean
      Dim str As String
      If Not TryGetPart(str) Then Return False
      ' Unlike the other getters, an empty part is passed on here, so an empty quoted string
      ' reaches the parser.
      Return DNSCharStr.TryParseMFString(str, ToCharStr, acceptTooLong)
    End Function

    Friend Function TryGetTTL(ByRef ToTTL As Integer) As Boolean
      Dim str As String
      If Not TryGetPart(str) Then Return False
      If str.Length = 0 Then Return False 'LeerString
      Return DNSUtil.TryParseTTL(str, ToTTL)
    End Function

    Friend Function TryGetInt(ByRef ToInt As Integer) As Boolean
      Dim str As String
      If Not TryGetPart(str) Then Return False
      If str.Length = 0 Then Return False 'LeerString
      If Not Integer.TryParse(str, ToInt) Then Return False 'keine gueltige Zahl
      ' A negative number fails, but ToInt already holds it.
      Return ToInt >= 0
    End Function

    Friend Function PeekUnknownDataToken() As Boolean
      ' Needs "\#" plus a blank or tab, so at least three characters must remain; the position
      ' moves only on a match.
      If MFLPos > MFLStr.Length - 3 Then Return False
      If MFLStr(MFLPos) <> "\"c OrElse MFLStr(MFLPos + 1) <> "#"c Then Return False
      If MFLStr(MFLPos + 2) <> " " AndAlso MFLStr(MFLPos + 2) <> ControlChars.Tab Then Return False
      MFLPos += 3
      MovePosToNextPart()
      Return True
    End Function

    ''' <summary>
    ''' All remaining parts are concatenated, so hex split by blanks or spread over bracketed lines
    ''' arrives as one string, up to any comment.
    ''' </summary>
    Friend Function GetUnknownData() As String
      If MFLPos >= MFLStr.Length Then Return ""
      Dim ret As New Text.StringBuilder()
      Dim s As String
      Do While TryGetPart(s)
        ret.Append(s)
      Loop
      Return ret.ToString()
    End Function

  End Class

  Friend Class RecComparer
    Implements IComparer(Of DNSRecord)

    Private Function IComparerT_Compare(ByVal RecX As DNSRecord, ByVal RecY As DNSRecord) As Integer Implements IComparer(Of DNSRecord).Compare
      Dim i As Integer = RecX.Name.SegmentCount().CompareTo(RecY.Name.SegmentCount()) 'Mehr Teile sollen ganz unten stehen
      If i <> 0 Then Return i
      i = RecX.Name.CompareTo(RecY.Name)
      If i <> 0 Then Return i
      If RecX.Type = RecY.Type Then Return 0 'RecX = RecY, also keine Rangunterschied
      If RecX.Type = DNSUtil.DNSRecType.SOA Then Return -1 'SOA immer ganz nach oben, egal was bei RecY ist, aber nur, wenn sonst gleich
      If RecY.Type = DNSUtil.DNSRecType.SOA Then Return 1  'SOA immer ganz nach oben, egal was bei RecX ist, aber nur, wenn sonst gleich
      Return RecX.Type.CompareTo(RecY.Type)
    End Function
  End Class

  ''' <summary>
  ''' Splits on vbNewLine and writes each line after "; ", dropping lines of fewer than two
  ''' characters.
  ''' </summary>
  Friend Shared Sub SaveComments(ByVal comments As String, ByVal toStrm As IO.TextWriter)
    Do Until comments.Length = 0
      Dim i As Integer = comments.IndexOf(vbNewLine)
      If i < 0 Then i = comments.Length
      If i > 1 Then toStrm.WriteLine("; " & comments.Substring(0, i))
      If i < comments.Length Then
        ' The two characters of vbNewLine are skipped.
        comments = comments.Substring(i + 2)
      Else
        comments = ""
      End If
    Loop
  End Sub

  Friend Shared Sub SaveRecords(ByVal zoneName As DomName, ByVal records As IEnumerable(Of DNSRecord), ByVal preserveOrder As Boolean, ByVal toStrm As IO.TextWriter, Optional ByVal forceDefaultTTL As Integer = -1)
    Dim recList As New List(Of DNSRecord)(records)
    ' An empty sequence writes nothing at all, not even $TTL.
    If recList.Count = 0 Then Return 'keine Daten
    If Not preserveOrder Then recList.Sort(New RecComparer())
    Dim defaultTTL As Integer
    If forceDefaultTTL <> -1 Then
      defaultTTL = forceDefaultTTL
    Else
      ' Unless forced, the default is the most common TTL, and on a tie the first key the
      ' dictionary enumerates wins. Example: TTLs 3600, 3600 and 300 give "$TTL 3600", and only
      ' the 300 record writes its TTL.
      Dim ttlCount As New Dictionary(Of Integer, Integer)
      Dim c As Integer
      For Each rcs As DNSRecord In recList
        If ttlCount.TryGetValue(rcs.TTL, c) Then
          ttlCount(rcs.TTL) = c + 1
        Else
          ttlCount.Add(rcs.TTL, 1)
        End If
      Next
      c = -1
      For Each kvp As KeyValuePair(Of Integer, Integer) In ttlCount
        If kvp.Value > c Then
          defaultTTL = kvp.Key
          c = kvp.Value
        End If
      Next
    End If
    toStrm.WriteLine("$TTL " & defaultTTL)
    Dim prevRcs As DNSRecord = Nothing
    For Each rcs As DNSRecord In recList
      Select Case rcs.Type
        ' Skipped NULL and OPT records never become prevRcs, so name omission compares only
        ' written records.
        Case DNSUtil.DNSRecType.NULL
          'ignorieren
          Continue For
        Case DNSUtil.DNSRecType.OPT
          'ignorieren
          Continue For
        Case DNSUtil.DNSRecType.SOA
          ' The SOA is always written as the apex "@" in bracketed multi-line form. Parse's
          ' GetLine joins these lines and drops the field comments.
          toStrm.Write("@" & vbTab)
          If rcs.TTL <> defaultTTL Then toStrm.Write(rcs.TTL)
          toStrm.Write(ControlChars.Tab)
          toStrm.Write("IN SOA" & vbTab)
          With DirectCast(rcs, DNSRec_SOA)
            toStrm.WriteLine("( " & .Data_MName.ToMFRecData() & " ; Primary DNS server")
            toStrm.WriteLine(vbTab & vbTab & vbTab & "  " & .Data_RName.ToMFRecData() & " ; Responsible person")
            toStrm.WriteLine(vbTab & vbTab & vbTab & "  " & .Data_Serial.ToString().PadRight(13) & "; Serial number")
            toStrm.WriteLine(vbTab & vbTab & vbTab & "  " & .Data_Refresh.ToString().PadRight(13) & "; Refresh")
            toStrm.WriteLine(vbTab & vbTab & vbTab & "  " & .Data_Retry.ToString().PadRight(13) & "; Retry")
            toStrm.WriteLine(vbTab & vbTab & vbTab & "  " & .Data_Expire.ToString().PadRight(13) & "; Expire")
            ' Minimum is padded two less to make room for ") ", so its comment lines up with the
            ' others.
            toStrm.WriteLine(vbTab & vbTab & vbTab & "  " & .Data_Minimum.ToString().PadRight(11) & ") ; Minimum TTL")
          End With
        Case Else
          ' A name equal to the previous written record's is left out, so the line starts with a
          ' tab and the reader reuses lastName.
          If prevRcs Is Nothing OrElse rcs.Name <> prevRcs.Name Then toStrm.Write(rcs.Name.ToMFRecName(zoneName))
          toStrm.Write(vbTab)
          ' The reader gives a record without a TTL the $TTL default, so every other TTL is written.
          If rcs.TTL <> defaultTTL Then toStrm.Write(rcs.TTL)
          toStrm.Write(vbTab)
          toStrm.Write(DNSUtil.RecTypeName(rcs.Type))
          toStrm.Write(vbTab)
          ' A CNAME pointing at the zone name is written as "@", which the reader resolves back
          ' through the origin.
          If rcs.Type = DNSUtil.DNSRecType.CNAME AndAlso DirectCast(rcs, DNSRec_like_NS).Data_Dom = zoneName Then
            toStrm.Write("@")
          Else
            toStrm.Write(rcs.DataToMF())
          End If
          ' Record comments follow " ;" and are read back into Line.Comment().
          If rcs.Comments.Length > 0 Then toStrm.Write(" ;" & rcs.Comments)
          toStrm.WriteLine()
      End Select
      prevRcs = rcs
    Next
  End Sub

End Class

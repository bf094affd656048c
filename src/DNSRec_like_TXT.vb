' Holds record types whose data is a run of length-prefixed character strings, each a length byte
' followed by that many bytes, stored as one binary block in the base class. The constructors
' build that block from raw bytes, from one or more DNSCharStr values, or from a plain string.
' TxtCount, Data_CharStr, DataToListFormat and DataToMF all walk it by jumping from one length
' byte to the next. _FromRdr and _FromMF apply the same count rules: exactly one string for X25,
' exactly two for HINFO and ISDN, and at least one for any other type.
Imports System.Text

Friend Class DNSRec_like_TXT
	Inherits DNSRec_BinData
	Friend Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal data As ByteString, Optional ByVal comments As String = "")
		MyBase.New(name, type, ttl, data, comments)
	End Sub
	Friend Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal str As DNSCharStr, Optional ByVal comments As String = "")
		MyBase.New(name, type, ttl, New ByteString(str.GetLenAndBytes), comments)
	End Sub
	Friend Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal strs As DNSCharStr(), Optional ByVal comments As String = "")
		MyBase.New(name, type, ttl, CharStrArrToBytes(strs), comments)
	End Sub
	Friend Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal data As String, Optional ByVal comments As String = "")
		MyBase.New(name, type, ttl, MakeData(data), comments)
	End Sub

	Private Shared Function MakeData(ByVal x As String) As Byte()
		' The ASCII encoding replaces any character outside its range with '?', so such text is
		' not kept as written.
		Dim bData As Byte() = System.Text.Encoding.ASCII.GetBytes(x)
		' Text is cut into 255-byte pieces, each with its own length byte, so piece i starts at i
		' * 256. For example, 600 characters give (600 + 254) \ 255 = 3 pieces of 255, 255 and 90
		' bytes, 603 bytes in all. Empty text still gives one empty piece.
		Dim iSplitCount As Integer = Math.Max((bData.Length + 254) \ 255, 1)
		Dim bRet(0 To bData.Length + iSplitCount - 1) As Byte
		For i As Integer = 0 To iSplitCount - 1
			Dim l As Integer = Math.Min(bData.Length - (i * 255), 255)
			bRet(i * 256) = CByte(l)
			Array.Copy(bData, i * 255, bRet, (i * 256) + 1, l)
		Next
		Return bRet
	End Function

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		Return New DNSRec_like_TXT(newName, Type, newTTL, Data, newComments)
	End Function

	Friend Shared Function CharStrArrToBytes(ByVal strs As DNSCharStr()) As Byte()
		Dim iSize As Integer = 0
		' Each string needs its length plus one prefix byte; strings of 3 and 0 bytes need 5 bytes
		' in all.
		For i As Integer = 0 To strs.Length - 1
			iSize += strs(i).Length + 1
		Next
		Dim bRet(0 To iSize - 1) As Byte
		iSize = 0
		For i As Integer = 0 To strs.Length - 1
			bRet(iSize) = CByte(strs(i).Length)
			strs(i).CopyBytes(bRet, iSize + 1)
			iSize += strs(i).Length + 1
		Next
		Return bRet
	End Function

	Friend Function TxtCount() As Integer
		Dim iPos As Integer = 0, iRecs As Integer = 0
		' Each step jumps past one length byte and its string; the data 3, a, b, c, 0 counts as
		' two strings.
		Do While iPos < Data.Length
			iPos += Data(iPos) + 1
			iRecs += 1
		Loop
		Return iRecs
	End Function

	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		Dim iPos As Integer = 0
		Dim sRet As String = ""
		Do While iPos < Data.Length
			If sRet.Length > 0 Then sRet &= " "
			sRet &= """" & DNSCharStr.FromByteString(Data, iPos + 1, Data(iPos)).ToString & """"
			iPos += Data(iPos) + 1
		Loop
		Return sRet
	End Function

	Public Function Data_CharStr(ByVal Index As Integer) As DNSCharStr
		Dim iRecNum As Integer = 0, iPos As Integer = 0
		' Skips Index strings from the start, so index 0 is the first string.
		Do While iRecNum < Index
			iPos += Data(iPos) + 1
			iRecNum += 1
		Loop
		Return DNSCharStr.FromByteString(Me.Data, iPos + 1, Data(iPos))
	End Function

	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_like_TXT
		Dim iStart As Integer = rdr.CurPos
		Dim iCounter As Integer = 0 'Number of character strings in data
		Dim bLen As Integer 'Length of current character string
		' This pass only checks that each length fits in the remaining bytes and counts the
		' strings; nothing is kept yet.
		Do While rdr.Remaining > 0
			bLen = rdr.ReadByte
			If bLen > rdr.Remaining Then Return Nothing
			rdr.Skip(bLen)
			iCounter += 1
		Loop

		Select Case type
			Case DNSUtil.DNSRecType.X25
				If iCounter <> 1 Then Return Nothing
			Case DNSUtil.DNSRecType.HINFO, DNSUtil.DNSRecType.ISDN
				If iCounter <> 2 Then Return Nothing
			Case Else
				If iCounter = 0 Then Return Nothing
		End Select

		' Rewinds to the start so the whole checked block can be read in one piece.
		rdr.CurPos = iStart '[Restore CurPos]
		Return New DNSRec_like_TXT(name, type, ttl, rdr.ReadByteString(rdr.Remaining), comments)
	End Function

	Friend Overrides Function DataToMF() As String
		Dim sb As New System.Text.StringBuilder
		Dim i As Integer = 0
		' The body runs once before the test, so the first string is read even before the length
		' is checked.
		Do
			If i > 0 Then sb.Append(" ")
			DNSCharStr.FromByteString(Me.Data, i + 1, Me.Data(i)).ToMF(sb)
			i += Data(i) + 1
		Loop While i < Data.Length
		Return sb.ToString
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal MFL As MasterFile.Line) As DNSRec_like_TXT
		Dim iCount As Integer = 0
		Dim bab As New BABuilder
		Dim data As DNSCharStr = Nothing
		' Each parsed string is appended with its length byte, which builds the same layout the
		' readers expect.
		Do While MFL.TryGetCharStr(data, True)
			data.AppendToBABuilder(bab)
			iCount += 1
		Loop
		Select Case type
			Case DNSUtil.DNSRecType.X25
				If iCount <> 1 Then Return Nothing
			Case DNSUtil.DNSRecType.HINFO, DNSUtil.DNSRecType.ISDN
				If iCount <> 2 Then Return Nothing
			Case Else
				If iCount = 0 Then Return Nothing
		End Select
		Return New DNSRec_like_TXT(name, type, ttl, New ByteString(bab.ToBytes), MFL.Comment)
	End Function
End Class

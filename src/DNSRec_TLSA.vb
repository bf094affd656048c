''' <summary>
''' Holds a binary record of at least three bytes: three single-byte fields followed by free-length
''' data that is shown as hex. Both constructors throw on fewer than three bytes, after the base
''' class has already stored the data.
''' </summary>
Friend Class DNSRec_TLSA
	Inherits DNSRec_BinData
	Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal data As Byte(), ByVal comments As String)
		MyBase.New(name, DNSUtil.DNSRecType.TLSA, ttl, data, comments)
		If data.Length < 3 Then Throw New Exception("Bad data length")
	End Sub
	Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal data As ByteString, ByVal comments As String)
		MyBase.New(name, DNSUtil.DNSRecType.TLSA, ttl, data, comments)
		If data.Length < 3 Then Throw New Exception("Bad data length")
	End Sub

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		Return New DNSRec_TLSA(newName, newTTL, Data, newComments)
	End Function

	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		Return DataToMF()
	End Function

	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_TLSA
		If rdr.Remaining < 3 Then Return Nothing
		' Takes every remaining byte of the record data as the payload.
		Dim bData As Byte() = rdr.ReadBytes(rdr.Remaining)

		Return New DNSRec_TLSA(name, ttl, bData, comments)
	End Function

	Friend Overrides Function DataToMF() As String
		' The three header bytes are written as decimal numbers, then the rest as lowercase hex.
		Return Me.Data(0) & " " & Me.Data(1) & " " & Me.Data(2) & " " & Me.Data.ToHex(3, Me.Data.Length - 3).ToLower
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal ttl As Integer, ByVal MFL As MasterFile.Line) As DNSRec_TLSA
		Dim sPart As String = Nothing
		Dim bData(0 To 2) As Byte
		' Each of the first three parts must parse as a single byte, from 0 to 255.
		For i As Integer = 0 To 2
			If Not MFL.TryGetPart(sPart) Then Return Nothing
			Dim bPart As Byte
			If Not Byte.TryParse(sPart, bPart) Then Return Nothing
			bData(i) = bPart
		Next
		Do While MFL.TryGetPart(sPart)
			Dim bPart As Byte() = Nothing
			If Not DNSUtil.TryParseHex(sPart, bPart) Then Return Nothing
			' Grows the array by the new part's length and copies the part to its end; with the
			' three header bytes and a part of two bytes, the array grows to five and the part
			' starts at index 3.
			ReDim Preserve bData(0 To bData.Length + bPart.Length - 1)
			Array.Copy(bPart, 0, bData, bData.Length - bPart.Length, bPart.Length)
		Loop
		Return New DNSRec_TLSA(name, ttl, bData, MFL.Comment)
	End Function

End Class

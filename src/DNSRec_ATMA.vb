'****************
''' <summary>ATMA resource record. Could be for an ATM End System Address (AESA) or an E.164.
''' </summary>
''' <remarks></remarks>
Friend Class DNSRec_ATMA : Inherits DNSRec_BinData
	Public Sub New(name As DomName, ttl As Integer, data As ByteString, Optional comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.ATMA, ttl, data, comments)
	End Sub

	Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
		Return New DNSRec_ATMA(newName, newTTL, Data, newComments)
	End Function

	Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
		' Only bit 0 of the format byte picks the display: even shows a hex NSAP, odd shows E.164
		' text. The format byte itself is never shown.
		If (Data(0) And 1) = 0 Then
			Return "[NSAP] " & Data.ToHex(1, Data.Length - 1)
		Else
			Return "[E.164] " & System.Text.Encoding.ASCII.GetString(Data.ToBytes(), 1, Data.Length - 1)
		End If
	End Function

	Public ReadOnly Property Data_Format As Byte
		Get
			Return Data(0)
		End Get
	End Property

	Public ReadOnly Property Data_Address As String
		Get
			If Data(0) = 0 Then
				Return Data.ToHex(1, Data.Length - 1)
			Else
				Return System.Text.Encoding.ASCII.GetString(Data.ToBytes(), 1, Data.Length - 1)
			End If
		End Get
	End Property

	Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_ATMA
		If rdr.Remaining() < 1 Then Return Nothing
		Dim b() As Byte = rdr.ReadBytes(rdr.Remaining)	' Copy so we can modify
		' Any format byte is folded to its low bit, so a record read from a packet always has
		' format 0 or 1.
		b(0) = b(0) And CByte(1)	' clear all but LSB
		Return New DNSRec_ATMA(name, ttl, New ByteString(b), comments)
  End Function

	''' <summary> Factory method to create a DNSRec_ATMA record from a master file line.
	''' </summary>
	''' <param name="name">The name for the record</param>
	''' <param name="ttl">The TTL value for the record</param>
	''' <param name="MFL">The MasterFile object, pointing to the first field of the data</param>
	''' <returns>A DNSRec_ATMA record, or Nothing if the record contains incoherent data.</returns>
	''' <remarks>Master file line fields:
	''' [Leading "+", meaning a human-readable AESA, or compliant to NSAP-DCC-E.164 for NSAP,
	'''  or compliant to ISDN-Address E.164 for E.164. Otherwise, a hexadecimal AESA]
	''' (remaining fields ignored)
	''' </remarks>
	Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_ATMA
		Dim AESA As String = Nothing
		If Not MFL.TryGetPart(AESA) Then Return Nothing
		' An empty field gives no record, so records built here always have at least the format
		' byte.
		If AESA.Length = 0 Then Return Nothing
		Dim lead As Byte
		Dim b() As Byte = Nothing
		' A leading "+" stores format 1 with the rest as ASCII text; anything else must parse as
		' hex and stores format 0.
		If AESA(0) = "+"c Then
			lead = 1
			b = System.Text.Encoding.ASCII.GetBytes(AESA.Substring(1))
		Else
			lead = 0
			If Not DNSUtil.TryParseHex(AESA, b) Then Return Nothing
		End If
		' VB sizes arrays by upper bound, so this holds b.Length + 1 bytes: the format byte, then
		' the address.
		Dim data(b.Length) As Byte
		data(0) = lead
		Array.Copy(b, 0, data, 1, b.Length)
		Return New DNSRec_ATMA(name, ttl, New ByteString(data), MFL.Comment)
	End Function

	Friend Overrides Function DataToMF() As String
		If Data(0) = 0 Then
			' AESA is a hex string
			Return Data.ToHex(1, Data.Length - 1)
		Else
			' AESA is a string
			Return "+" & System.Text.Encoding.ASCII.GetString(Data.ToBytes(), 1, Data.Length - 1)
		End If
	End Function
End Class

'****************

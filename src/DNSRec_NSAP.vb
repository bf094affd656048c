'****************
''' <summary>NSAP resource record.
''' </summary>
''' <remarks></remarks>
Friend Class DNSRec_NSAP : Inherits DNSRec_BinData
	Friend Sub New(name As DomName, ttl As Integer, data As ByteString, Optional comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.NSAP, ttl, data, comments)
	End Sub

	Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
		Return New DNSRec_NSAP(newName, newTTL, Data, newComments)
	End Function

	Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
		Return Data.ToHex()
	End Function

	Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader,
	 comments As String) As DNSRec_NSAP
		' Empty RDATA gives no record, so a record read from a packet holds at least one byte.
		If rdr.Remaining() <= 0 Then Return Nothing
		Return New DNSRec_NSAP(name, ttl, rdr.ReadByteString(rdr.Remaining), comments)
  End Function


	''' <summary> Factory method to create a DNSRec_NSAP record from a master file line.
	''' </summary>
	''' <param name="name">The name for the record</param>
	''' <param name="ttl">The TTL value for the record</param>
	''' <param name="MFL">The MasterFile object, pointing to the first field of the data</param>
	''' <returns>A DNSRec_NSAP record, or Nothing if the record contains incoherent data.</returns>
	''' <remarks>Master file line fields:
	''' Hexadecimal string
	''' </remarks>
	Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_NSAP
		Dim hex As String = Nothing
		Dim data() As Byte = Nothing
		If Not MFL.TryGetPart(hex) Then Return Nothing
		' Only this one field is read; invalid hex gives no record.
		If Not DNSUtil.TryParseHex(hex, data) Then Return Nothing
		Return New DNSRec_NSAP(name, ttl, New ByteString(data), MFL.Comment)
	End Function

	Friend Overrides Function DataToMF() As String
		' The list form shows bare hex, but the file form adds "0x"; _FromMF reads it back through
		' TryParseHex.
		Return "0x" & Me.Data.ToHex
	End Function
End Class

'****************

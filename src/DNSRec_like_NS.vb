''' <summary>
''' Holds any record type whose data is a single domain name. The stored type decides how the name
''' is listed: MG and MR as mail addresses, every other type as a plain name. Equality and the hash
''' code both use only the name, so records that compare equal also hash alike.
''' </summary>
Friend Class DNSRec_like_NS
	Inherits DNSRecord
	Friend ReadOnly Data_Dom As DomName
	Friend Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal data As DomName, Optional ByVal comments As String = "")
		MyBase.New(name, type, ttl, comments)
		Me.Data_Dom = data
	End Sub

	Friend Overrides Function DataLength() As Integer
		Return Data_Dom.Length
	End Function

	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		Select Case MyBase.Type
			Case DNSUtil.DNSRecType.MG, DNSUtil.DNSRecType.MR : Return Data_Dom.ToEmail(IDNAware)
			Case Else : Return Data_Dom.ToString(IDNAware)
		End Select
	End Function

	Protected Overrides Function DataEquals(ByVal other As DNSRecord) As Boolean
		Return Me.Data_Dom = DirectCast(other, DNSRec_like_NS).Data_Dom
	End Function

	Friend Overrides Function GetDataHashCode() As Integer
		Return Me.Data_Dom.GetHashCode
	End Function

	Friend Overrides Function GetDataCanonical() As Byte()
		' The canonical form is only the name's bytes, with no length prefix or other fields.
		Return Me.Data_Dom.GetBytes
	End Function

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		Return New DNSRec_like_NS(newName, MyBase.Type, newTTL, Me.Data_Dom, newComments)
	End Function

	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_like_NS
		' Empty record data is rejected before any name is read.
		If rdr.Remaining <= 0 Then Return Nothing
		Dim data As DomName = Nothing
		If Not rdr.TryReadDomain(data, False) Then Return Nothing
		Return New DNSRec_like_NS(name, type, ttl, data, comments)
	End Function

	Friend Overrides Function PackData(ByVal packer As IDNSDataPacker) As Boolean
		' Passes True as the second argument only for type codes below 17.
		Return packer.AppendDomain(Data_Dom, MyBase.Type < 17)
	End Function

	Friend Overrides Function DataToMF() As String
		Return Me.Data_Dom.ToMFRecData
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal MFL As MasterFile.Line, ByVal origin As DomName) As DNSRec_like_NS
		Dim data As DomName = Nothing
		If Not MFL.TryGetDomName(origin, data) Then Return Nothing
		Return New DNSRec_like_NS(name, type, ttl, data, MFL.Comment)
	End Function
End Class

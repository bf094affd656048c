''' <summary>
''' Holds a record that points one record type at another domain name: its data is a 16-bit type
''' code followed by a target name. Instances come from the wire through _FromRdr or from a
''' master-file line through _FromMF, and both reject ALIAS, CNAME and SOA as the target type; the
''' constructor itself does not check this. PackData, GetDataCanonical and DataLength all assume the
''' same layout, so a change to one needs the same change in the others.
''' </summary>
Friend Class DNSRec_ALIAS
	Inherits DNSRecord
	Friend ReadOnly ForType As DNSUtil.DNSRecType
	Friend ReadOnly ForName As DomName

	Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal forType As DNSUtil.DNSRecType, ByVal forName As DomName, Optional ByVal comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.ALIAS, ttl, comments)
		Me.ForType = forType
		Me.ForName = forName
	End Sub

	Protected Overrides Function DataEquals(ByVal other As DNSRecord) As Boolean
		Dim o As DNSRec_ALIAS = other
		If o.ForType <> Me.ForType Then Return False
		Return o.ForName = Me.ForName
	End Function

	Friend Overrides Function DataLength() As Integer
		' Two bytes for the type code plus the name's encoded length.
		Return 2 + ForName.Length
	End Function

	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		Return DataToMF()
	End Function

	Friend Overrides Function GetDataCanonical() As Byte()
		' The upper bound 1 + length gives length + 2 bytes; for a 5-byte name the array has 7
		' bytes, with the type in 0–1 and the name in 2–6.
		Dim bRet(0 To 1 + ForName.Length) As Byte
		bRet.SetInt(0, CUShort(ForType))
		ForName.CopyBytesTo(bRet, 2)
		Return bRet
	End Function

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		Return New DNSRec_ALIAS(newName, newTTL, ForType, ForName, newComments)
	End Function

	Friend Overrides Function PackData(ByVal packer As IDNSDataPacker) As Boolean
		If Not packer.AppendUInt16(CUShort(ForType)) Then Return False
		Return packer.AppendDomain(ForName, False)
	End Function

	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_ALIAS
		' Three bytes is the least that can be valid: two for the type code and one for the
		' shortest name.
		If rdr.Remaining < 3 Then Return Nothing
		Dim tForType As DNSUtil.DNSRecType = rdr.ReadUInt16
		Select Case tForType
			Case DNSUtil.DNSRecType.ALIAS, DNSUtil.DNSRecType.CNAME, DNSUtil.DNSRecType.SOA
				Return Nothing
		End Select
		Dim forName As DomName = Nothing
		If Not rdr.TryReadDomain(forName, False) Then Return Nothing

		Return New DNSRec_ALIAS(name, ttl, tForType, forName, comments)
	End Function

	Friend Overrides Function DataToMF() As String
		Return DNSUtil.RecTypeName(ForType) & " " & ForName.ToMFRecData
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal ttl As Integer, ByVal MFL As MasterFile.Line, ByVal origin As DomName) As DNSRec_ALIAS
		Dim sForType As String = Nothing
		If Not MFL.TryGetPart(sForType) Then Return Nothing
		Dim tForType As DNSUtil.DNSRecType = Nothing
		If Not DNSUtil.TryParseRecType(sForType, tForType) Then Return Nothing
		Select Case tForType
			Case DNSUtil.DNSRecType.ALIAS, DNSUtil.DNSRecType.CNAME, DNSUtil.DNSRecType.SOA
				Return Nothing
		End Select
		Dim forName As DomName = Nothing
		If Not MFL.TryGetDomName(origin, forName) Then Return Nothing
		Return New DNSRec_ALIAS(name, ttl, tForType, forName, MFL.Comment)
	End Function

End Class

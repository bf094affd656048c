''' <summary>
''' Holds any record type whose data is a 16-bit preference followed by one domain name. The type is
''' passed in and kept, so Clone and both readers carry it through unchanged.
''' </summary>
Friend Class DNSRec_like_MX
	Inherits DNSRecord
	Friend ReadOnly Data_Pref As UShort,
									Data_Dom As DomName
	Friend Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal data_pref As UShort, ByVal data_dom As DomName, Optional ByVal comments As String = "")
		MyBase.New(name, type, ttl, comments)
		Me.Data_Pref = data_pref
		Me.Data_Dom = data_dom
	End Sub

	Friend Overrides Function DataLength() As Integer
		' Two bytes of preference plus the name's encoded length.
		Return Data_Dom.Length + 2
	End Function

	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		Return "[" & Me.Data_Pref & "] " & Me.Data_Dom.ToString(IDNAware)
	End Function

	Protected Overrides Function DataEquals(ByVal other As DNSRecord) As Boolean
		Dim o As DNSRec_like_MX = other
		If Me.Data_Pref <> o.Data_Pref Then Return False
		Return Me.Data_Dom = o.Data_Dom
	End Function

	Friend Overrides Function GetDataCanonical() As Byte()
		' The upper bound length + 1 gives length + 2 bytes: the preference in 0–1 and the name
		' from offset 2.
		Dim bRet(0 To Data_Dom.Length + 1) As Byte
		bRet.SetInt(0, Data_Pref)
		Data_Dom.CopyBytesTo(bRet, 2)
		Return bRet
	End Function

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		Return New DNSRec_like_MX(newName, Type, newTTL, Data_Pref, Data_Dom, newComments)
	End Function

	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_like_MX
		' Three bytes is the least that can be valid: two for the preference and one for the
		' shortest name.
		If rdr.Remaining < 3 Then Return Nothing
		Dim pref As UShort = rdr.ReadUInt16
		Dim data_dom As DomName = Nothing
		If Not rdr.TryReadDomain(data_dom, False) Then Return Nothing
		Return New DNSRec_like_MX(name, type, ttl, pref, data_dom, comments)
	End Function

	Friend Overrides Function PackData(ByVal packer As IDNSDataPacker) As Boolean
		If Not packer.AppendUInt16(Me.Data_Pref) Then Return False
		' The second argument is True only when the numeric type code is below 17, as in the other
		' multi-type records here.
		Return packer.AppendDomain(Data_Dom, MyBase.Type < 17)
	End Function

	Friend Overrides Function DataToMF() As String
		Return Me.Data_Pref.ToString & " " & Me.Data_Dom.ToMFRecData
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal MFL As MasterFile.Line, ByVal origin As DomName) As DNSRec_like_MX
		Dim iPref As Integer = Nothing
		If Not MFL.TryGetInt(iPref) Then Return Nothing
		' Values above 65535 are rejected before the conversion to UShort.
		If iPref > UShort.MaxValue Then Return Nothing
		Dim data_pref As UShort = iPref

		Dim data_dom As DomName = Nothing
		If Not MFL.TryGetDomName(origin, data_dom) Then Return Nothing

		Return New DNSRec_like_MX(name, type, ttl, data_pref, data_dom, MFL.Comment)
	End Function

End Class

''' <summary>
''' Holds any record type whose data is two domain names, one after the other. The readers,
''' PackData, GetDataCanonical and DataLength all keep the first name before the second, and
''' DataToListFormat shows the first name as a mail address.
''' </summary>
Friend Class DNSRec_like_RP
	Inherits DNSRecord
	Friend ReadOnly Data_Dom1 As DomName, Data_Dom2 As DomName
	Friend Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal data_dom1 As DomName, ByVal data_dom2 As DomName, Optional ByVal comments As String = "")
		MyBase.New(name, type, ttl, comments)
		Me.Data_Dom1 = data_dom1
		Me.Data_Dom2 = data_dom2
	End Sub

	Friend Overrides Function DataLength() As Integer
		Return Data_Dom1.Length + Data_Dom2.Length
	End Function

	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		' For RP the second name is shown as a plain name and for other types as a mail address;
		' in both cases a root second name is left out.
		If Type = DNSUtil.DNSRecType.RP Then
			Return Data_Dom1.ToEmail(IDNAware) & If(Data_Dom2.IsRoot, "", " " & Data_Dom2.ToString(IDNAware))
		Else
			Return Data_Dom1.ToEmail(IDNAware) & If(Data_Dom2.IsRoot, "", " " & Data_Dom2.ToEmail(IDNAware))
		End If
	End Function

	Protected Overrides Function DataEquals(ByVal other As DNSRecord) As Boolean
		Dim o As DNSRec_like_RP = other
		If Me.Data_Dom1 <> o.Data_Dom1 Then Return False
		Return Me.Data_Dom2 = o.Data_Dom2
	End Function

	Friend Overrides Function GetDataCanonical() As Byte()
		' The upper bound is both lengths minus one, so the array holds exactly the two names,
		' with the second starting at the first name's length.
		Dim bRet(0 To Data_Dom1.Length + Data_Dom2.Length - 1) As Byte
		Me.Data_Dom1.CopyBytesTo(bRet, 0)
		Me.Data_Dom2.CopyBytesTo(bRet, Me.Data_Dom1.Length)
		Return bRet
	End Function

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		Return New DNSRec_like_RP(newName, Type, newTTL, Me.Data_Dom1, Me.Data_Dom2, newComments)
	End Function

	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_like_RP
		' There is no length check first; a failed read of either name returns Nothing.
		Dim data_dom1 As DomName = Nothing
		If Not rdr.TryReadDomain(data_dom1, False) Then Return Nothing
		Dim data_dom2 As DomName = Nothing
		If Not rdr.TryReadDomain(data_dom2, False) Then Return Nothing
		Return New DNSRec_like_RP(name, type, ttl, data_dom1, data_dom2, comments)
	End Function

	Friend Overrides Function PackData(ByVal packer As IDNSDataPacker) As Boolean
		' Both names get True as the second argument only when the type code is below 17.
		If Not packer.AppendDomain(Data_Dom1, MyBase.Type < 17) Then Return False
		Return packer.AppendDomain(Data_Dom2, MyBase.Type < 17)
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal MFL As MasterFile.Line, ByVal origin As DomName) As DNSRec_like_RP
		' Both names are resolved against the same origin, in order.
		Dim data_dom1 As DomName = Nothing, data_dom2 As DomName = Nothing
		If Not MFL.TryGetDomName(origin, data_dom1) Then Return Nothing
		If Not MFL.TryGetDomName(origin, data_dom2) Then Return Nothing
		Return New DNSRec_like_RP(name, type, ttl, data_dom1, data_dom2, MFL.Comment)
	End Function

	Friend Overrides Function DataToMF() As String
		Return Me.Data_Dom1.ToMFRecData & " " & Me.Data_Dom2.ToMFRecData
	End Function
End Class

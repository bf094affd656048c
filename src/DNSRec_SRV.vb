''' <summary>
''' Holds a service record: priority, weight and port as 16-bit values followed by a target name.
''' _FromRdr and _FromMF read the fields in that order, and PackData and GetDataCanonical write them
''' the same way, six bytes of numbers and then the name.
''' </summary>
Friend Class DNSRec_SRV
	Inherits DNSRecord
	Friend ReadOnly Data_Priority As UShort, Data_Weight As UShort, Data_Port As UShort, Data_Target As DomName
	Friend Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal priority As UShort, ByVal weight As UShort, ByVal port As UShort, ByVal target As DomName, Optional ByVal comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.SRV, ttl, comments)
		Me.Data_Priority = priority
		Me.Data_Weight = weight
		Me.Data_Port = port
		Me.Data_Target = target
	End Sub

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		Return New DNSRec_SRV(newName, newTTL, Data_Priority, Data_Weight, Data_Port, Data_Target, newComments)
	End Function


	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		' Shown as "[priority, weight, port] target", for example "[10, 5, 443]" followed by the
		' target name.
		Return "[" & Data_Priority & ", " & Data_Weight & ", " & Data_Port & "] " & Data_Target.ToString(IDNAware)
	End Function

	Friend Overrides Function DataLength() As Integer
		Return Data_Target.Length + 6
	End Function

	Friend Overrides Function GetDataCanonical() As Byte()
		' The upper bound length + 5 gives six bytes for the three numbers plus the name's bytes.
		Dim bRet(0 To Data_Target.Length + 5) As Byte
		bRet.SetInt(0, Data_Priority)
		bRet.SetInt(2, Data_Weight)
		bRet.SetInt(4, Data_Port)
		Data_Target.CopyBytesTo(bRet, 6)
		Return bRet
	End Function

	Protected Overrides Function DataEquals(ByVal other As DNSRecord) As Boolean
		Dim o As DNSRec_SRV = other
		If Me.Data_Priority <> o.Data_Priority Then Return False
		If Me.Data_Weight <> o.Data_Weight Then Return False
		If Me.Data_Port <> o.Data_Port Then Return False
		Return Me.Data_Target = o.Data_Target
	End Function

	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_SRV
		' Seven bytes is the least that can be valid: six for the numbers and one for the shortest
		' name.
		If rdr.Remaining < 7 Then Return Nothing
		Dim iVals(0 To 2) As UShort
		' Reads priority, weight and port in wire order; the length check above guarantees that
		' all three are present.
		For i As Integer = 0 To 2
			iVals(i) = rdr.ReadUInt16
		Next
		Dim tgt As DomName = Nothing
		If Not rdr.TryReadDomain(tgt, False) Then Return Nothing

		Return New DNSRec_SRV(name, ttl, iVals(0), iVals(1), iVals(2), tgt, comments)
	End Function

	Friend Overrides Function PackData(ByVal packer As IDNSDataPacker) As Boolean
		If Not packer.AppendUInt16(Data_Priority) Then Return False
		If Not packer.AppendUInt16(Data_Weight) Then Return False
		If Not packer.AppendUInt16(Data_Port) Then Return False
		Return packer.AppendDomain(Data_Target, False)
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal ttl As Integer, ByVal MFL As MasterFile.Line, ByVal origin As DomName) As DNSRec_SRV
		Dim vals(0 To 2) As Integer
		For i As Integer = 0 To 2
			If Not MFL.TryGetInt(vals(i)) Then Return Nothing
			' Each number must lie between 0 and 65535, so the later conversion of these Integer
			' values to UShort cannot overflow.
			If vals(i) < 0 OrElse vals(i) > UShort.MaxValue Then Return Nothing
		Next
		Dim tgt As DomName = Nothing
		If Not MFL.TryGetDomName(origin, tgt) Then Return Nothing
		Return New DNSRec_SRV(name, ttl, vals(0), vals(1), vals(2), tgt, MFL.Comment)

	End Function

	Friend Overrides Function DataToMF() As String
		Return Data_Priority & " " & Data_Weight & " " & Me.Data_Port & " " & Data_Target.ToMFRecData
	End Function
End Class

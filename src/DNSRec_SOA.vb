''' <summary>
''' Holds a start-of-authority record: two domain names plus a fixed 20-byte block kept as one
''' ByteString, with the serial at offset 0 and the refresh, retry, expire and minimum values at 4,
''' 8, 12 and 16. The first constructor builds that block from separate values; the other two take a
''' ready block and throw unless it is exactly 20 bytes. The Data_ properties, DataEquals, DataToMF
''' and the serializers all read that block by fixed offsets, so its layout must not change.
''' </summary>
Friend Class DNSRec_SOA
	Inherits DNSRecord
	Friend ReadOnly Data_MName As DomName,
									Data_RName As DomName
	''' <summary>
	''' Always exactly 20 bytes, since each constructor either builds it at that size or throws on
	''' any other length.
	''' </summary>
	Private ReadOnly mData As ByteString
	Friend Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal mName As DomName, ByVal rName As DomName, ByVal serial As ZoneSerial, ByVal refresh As Integer, ByVal retry As Integer, ByVal expire As Integer, ByVal minimum As Integer, Optional ByVal comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.SOA, ttl, comments)
		Me.Data_MName = mName
		Me.Data_RName = rName
		Dim bData(0 To 19) As Byte
		serial.CopyBytesTo(bData, 0)
		bData.SetInt(4, refresh)
		bData.SetInt(8, retry)
		bData.SetInt(12, expire)
		bData.SetInt(16, minimum)
		mData = New ByteString(bData)
	End Sub
	Friend Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal mName As DomName, ByVal rName As DomName, ByVal data As Byte(), Optional ByVal comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.SOA, ttl, comments)
		Me.Data_MName = mName
		Me.Data_RName = rName
		If data.Length <> 20 Then Throw New Exception("Invalid data length")
		mData = New ByteString(data)
	End Sub
	Friend Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal mName As DomName, ByVal rName As DomName, ByVal data As ByteString, Optional ByVal comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.SOA, ttl, comments)
		Me.Data_MName = mName
		Me.Data_RName = rName
		If data.Length <> 20 Then Throw New Exception("Invalid data length")
		mData = data
	End Sub

	Friend Overrides Function Clone(ByVal newName As DomName, ByVal newTTL As Integer, ByVal newComments As String) As DNSRecord
		' Goes through the ByteString constructor, which stores the block as given, so the clone
		' shares it with this record.
		Return New DNSRec_SOA(newName, newTTL, Data_MName, Data_RName, mData, newComments)
	End Function

	Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
		Return Data_MName.ToString(IDNAware) & " [" & mData.GetUInt32(0) & "]"
	End Function

	Protected Overrides Function DataEquals(ByVal other As DNSRecord) As Boolean
		Dim o As DNSRec_SOA = other
		If Me.Data_MName <> o.Data_MName Then Return False
		If Me.Data_RName <> o.Data_RName Then Return False
		For i As Integer = 0 To 19
			If Me.mData(i) <> o.mData(i) Then Return False
		Next
		Return True
	End Function

	Public ReadOnly Property Data_Serial() As ZoneSerial
		Get
			Return New ZoneSerial(mData.GetUInt32(0))
		End Get
	End Property
	Public ReadOnly Property Data_Refresh() As Integer
		Get
			Return mData.GetInt32(4)
		End Get
	End Property
	Public ReadOnly Property Data_Retry() As Integer
		Get
			Return mData.GetInt32(8)
		End Get
	End Property
	Public ReadOnly Property Data_Expire() As Integer
		Get
			Return mData.GetInt32(12)
		End Get
	End Property
	Public ReadOnly Property Data_Minimum() As Integer
		Get
			Return mData.GetInt32(16)
		End Get
	End Property

	Friend Overrides Function DataLength() As Integer
		Return Data_MName.Length + Data_RName.Length + 20
	End Function

	Friend Overrides Function GetDataCanonical() As Byte()
		' The upper bound is the two name lengths plus 19, leaving room for both names and the
		' 20-byte block; with names of 10 and 12 bytes the block starts at offset 22.
		Dim bData(0 To Data_MName.Length + Data_RName.Length + 19) As Byte
		Data_MName.CopyBytesTo(bData, 0)
		Data_RName.CopyBytesTo(bData, Data_MName.Length)
		mData.CopyTo(bData, Data_MName.Length + Data_RName.Length)
		Return bData
	End Function

	Friend Overrides Function PackData(ByVal packer As IDNSDataPacker) As Boolean
		If Not packer.AppendDomain(Data_MName, True) Then Return False
		If Not packer.AppendDomain(Data_RName, True) Then Return False
		Return packer.AppendByteString(mData)
	End Function
	Friend Shared Function _FromRdr(ByVal name As DomName, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_SOA
		' 22 is the least that can be valid: one byte for each of two shortest names plus the
		' 20-byte block; the check is repeated after the names because they may take more.
		If rdr.Remaining < 22 Then Return Nothing
		Dim pr As DomName = Nothing
		If Not rdr.TryReadDomain(pr, False) Then Return Nothing
		Dim rn As DomName = Nothing
		If Not rdr.TryReadDomain(rn, False) Then Return Nothing
		If rdr.Remaining < 20 Then Return Nothing
		Return New DNSRec_SOA(name, ttl, pr, rn, rdr.ReadBytes(20), comments)
	End Function

	Friend Overrides Function DataToMF() As String
		Dim sRet As String = Data_MName.ToMFRecData & " " & Data_RName.ToMFRecData & " " & mData.GetUInt32(0)
		' The serial at offset 0 is written above as unsigned; the other four values are written
		' as signed 32-bit numbers from offsets 4, 8, 12 and 16.
		For i As Integer = 4 To 19 Step 4
			sRet &= " " & mData.GetInt32(i)
		Next
		Return sRet
	End Function

	Friend Shared Function _FromMF(ByVal name As DomName, ByVal ttl As Integer, ByVal MFL As MasterFile.Line, ByVal origin As DomName) As DNSRec_SOA
		Dim mn As DomName = Nothing
		If Not MFL.TryGetDomName(origin, mn) Then Return Nothing
		Dim rn As DomName = Nothing
		If Not MFL.TryGetDomName(origin, rn) Then Return Nothing
		Dim sPart As String = Nothing
		If Not MFL.TryGetPart(sPart) Then Return Nothing
		Dim iTemp As Integer, uSerial As UInteger
		Dim serial As ZoneSerial
		' A serial too large for UInteger makes the checked arithmetic throw, and the catch turns
		' that into Nothing.
		Try
			' Builds the serial from its decimal digits by hand: "407" gives 4, then 40, then 407;
			' any non-digit character rejects the line.
			For i As Integer = 0 To sPart.Length - 1
				If sPart.Chars(i) < "0"c Or sPart.Chars(i) > "9"c Then Return Nothing
				uSerial = (uSerial * 10) + AscW(sPart.Chars(i)) - 48
			Next
			serial = New ZoneSerial(uSerial)
		Catch ex As Exception
			Return Nothing
		End Try
		Dim iVals(0 To 3) As Integer
		' The remaining four values are read with the same parser used for TTLs, in the order
		' refresh, retry, expire, minimum.
		For i As Integer = 1 To 4
			If Not MFL.TryGetTTL(iTemp) Then Return Nothing
			iVals(i - 1) = iTemp
		Next
		Return New DNSRec_SOA(name, ttl, mn, rn, serial, iVals(0), iVals(1), iVals(2), iVals(3), MFL.Comment)
	End Function
End Class

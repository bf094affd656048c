'****************
''' <summary>NAPTR resource record.
''' </summary>
''' <remarks></remarks>
Friend Class DNSRec_NAPTR : Inherits DNSRecord
	' Data only:
	Friend ReadOnly Data_Order As UInt16
	Friend ReadOnly Data_Preference As UInt16
	Friend ReadOnly Data_Flags As DNSCharStr	' One group of letters, digits, and hyphens
	Friend ReadOnly Data_Services As DNSCharStr ' Case-insensitive, [A-Z]+ by RFC 3403
	Friend ReadOnly Data_RegExp As DNSCharStr
	Friend ReadOnly Data_Replacement As DomName

	Public Sub New(name As DomName, ttl As Integer, order As UInt16, preference As UInt16,
	 flags As DNSCharStr, services As DNSCharStr, regexp As DNSCharStr, replacement As DomName,
	 Optional comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.NAPTR, ttl, comments)
		Data_Order = order
		Data_Preference = preference
		Data_Flags = flags
		Data_Services = services
		Data_RegExp = regexp
		Data_Replacement = replacement
	End Sub

	Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
		Return New DNSRec_NAPTR(newName, newTTL, Data_Order, Data_Preference, Data_Flags, Data_Services,
		 Data_RegExp, Data_Replacement, newComments)
	End Function

	Friend Overrides Function DataLength() As Integer
		' The two 16-bit fields take 4 bytes, and each of the three character strings adds one
		' length byte ahead of its contents.
		Return 4 + 3 + Data_Flags.Length() + Data_Services.Length() + Data_RegExp.Length() + Data_Replacement.Length() ' 3: len bytes
	End Function

	Protected Overrides Function DataEquals(other As DNSRecord) As Boolean
		' Assumes other is a DNSRec_NAPTR; any other type throws InvalidCastException.
		With DirectCast(other, DNSRec_NAPTR)
			Return Me.Data_Order = .Data_Order AndAlso
			 Me.Data_Preference = .Data_Preference AndAlso
			 Me.Data_Flags = .Data_Flags AndAlso
			 Me.Data_Services = .Data_Services AndAlso
			 Me.Data_RegExp = .Data_RegExp AndAlso
			 Me.Data_Replacement = .Data_Replacement
		End With
	End Function

	Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
		Dim RR As String = Me.Data_Order.ToString & ", " & Me.Data_Preference.ToString & ", """ &
		 Me.Data_Flags.ToString & """, """ & Me.Data_Services.ToString & """, """ & Me.Data_RegExp.ToString & """"
		' The replacement is listed only when the regular expression is empty.
		If Me.Data_RegExp.Length = 0 Then RR = RR & ", " & Me.Data_Replacement.ToString(IDNAware)
		Return RR
	End Function

	Friend Overrides Function GetDataCanonical() As Byte()
		' The bound is the last index, so the length is 7 plus the string and name lengths,
		' matching DataLength.
		Dim data(6 + Me.Data_Flags.Length + Me.Data_Services.Length + Me.Data_RegExp.Length + Me.Data_Replacement.Length) As Byte
		data.SetInt(0, Me.Data_Order)
		data.SetInt(2, Me.Data_Preference)
		Dim ofs As Integer = 4
		' CopyLenAndBytes writes a length byte and then the bytes, hence the +1 when the offset
		' advances.
		Me.Data_Flags.CopyLenAndBytes(data, ofs)
		ofs += Me.Data_Flags.Length + 1
		Me.Data_Services.CopyLenAndBytes(data, ofs)
		ofs += Me.Data_Services.Length + 1
		Me.Data_RegExp.CopyLenAndBytes(data, ofs)
		ofs += Me.Data_RegExp.Length + 1
		Me.Data_Replacement.CopyBytesTo(data, ofs)
		Return data
	End Function

	Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_NAPTR
		' Only the two 16-bit fields are covered here; each character string is checked as it is
		' read.
		If rdr.Remaining < 4 Then Return Nothing	' RDLENGTH < minimum fixed part
		Dim i16(1) As UInt16
		Dim charStrs(2) As DNSCharStr
		Dim cLen As Integer
		For i As Integer = 0 To 1
			i16(i) = rdr.ReadUInt16()
		Next i
		For i As Integer = 0 To 2
			If rdr.Remaining < 1 Then Return Nothing	' RDLENGTH < minimum fixed part
			cLen = rdr.ReadByte()
			' A length byte claiming more bytes than remain rejects the record rather than reading
			' past the RDATA.
			If rdr.Remaining < cLen Then Return Nothing
			charStrs(i) = DNSCharStr.FromBytes(rdr.ReadBytes(cLen))
		Next i
		Dim replacement As DomName = Nothing
		If Not rdr.TryReadDomain(replacement, False) Then Return Nothing
		Return New DNSRec_NAPTR(name, ttl, i16(0), i16(1), charStrs(0), charStrs(1), charStrs(2), replacement, comments)
	End Function

	Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
		' Packs exactly the bytes GetDataCanonical builds.
		Return packer.AppendBytes(Me.GetDataCanonical)
	End Function

	''' <summary> Factory method to create a DNSRec_NAPTR record from a master file line.
	''' </summary>
	''' <param name="name">The name for the record</param>
	''' <param name="ttl">The TTL value for the record</param>
	''' <param name="MFL">The MasterFile object, pointing to the first field of the data</param>
	''' <param name="origin">The origin for converting a relative domain to absolute</param>
	''' <returns>A DNSRec_NAPTR record, or Nothing if the record contains incoherent data.</returns>
	''' <remarks>Master file line fields:
	''' Order (0-65535)
	''' Preference (0-65535)
	''' Flags (character-string literal)
	''' Services (character-string literal)
	''' Regular Expressions (character-string literal)
	''' Replacement (relative or absolute domain name)
	''' </remarks>
	Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line,
	 origin As DomName) As DNSRec_NAPTR
		Dim I32(1) As Integer
		For i As Integer = 0 To 1
			If Not MFL.TryGetInt(I32(i)) Then Return Nothing
			' Out-of-range values are rejected before the narrowing CType below, so that
			' conversion cannot overflow.
			If I32(i) < 0 Or I32(i) > 65535 Then Return Nothing
		Next i
		Dim CS(2) As DNSCharStr
		For i As Integer = 0 To 2
			' Read in the order flags, services, regexp, the same order the constructor takes
			' them.
			If Not MFL.TryGetCharStr(CS(i), False) Then Return Nothing	' Flags, Services, RegExp
		Next i
		Dim d As DomName = Nothing
		If Not MFL.TryGetDomName(origin, d) Then Return Nothing
		Return New DNSRec_NAPTR(name, ttl, CType(I32(0), UInt16), CType(I32(1), UInt16), CS(0), CS(1), CS(2), d,
		 MFL.Comment)
	End Function

	Friend Overrides Function DataToMF() As String
		Return CStr(Me.Data_Order) & " " & Me.Data_Preference & " " & Me.Data_Flags.ToMFString &
		 " " & Me.Data_Services.ToMFString & " " & Me.Data_RegExp.ToMFString & " " & Me.Data_Replacement.ToMFRecData
	End Function

End Class

'****************

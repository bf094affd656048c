'****************
''' <summary>DNSKEY resource record, for DNSSEC. See RFC 4034. Data contains RDATA; RDLEN is implicit.
''' </summary>
''' <remarks></remarks>
Friend Class DNSRec_DNSKEY : Inherits DNSRec_BinData
	Public Sub New(name As DomName, ttl As Integer, data As ByteString, Optional comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.DNSKEY, ttl, data, comments)
	End Sub

	Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
		Return New DNSRec_DNSKEY(newName, newTTL, Data, newComments)
	End Function

	' Use this to create DNSKEY record (uses data init)
	Public Sub New(name As DomName, ttl As Integer,
	 flags As UInt16, protocol As Byte, algo As DnsSec.Algo, pubkey() As Byte,
	 Optional comments As String = "")
		' Packs flags, protocol, algorithm and key into one RDATA buffer through MakeData before
		' the base constructor runs, so this form and the ByteString form store the same layout.
		MyBase.New(name, DNSUtil.DNSRecType.DNSKEY, ttl, MakeData(flags, protocol, algo, pubkey), comments)
	End Sub

	Private Shared Function MakeData(flags As UInt16, protocol As Byte, algo As DnsSec.Algo, pubkey() As Byte) As Byte()
		' The upper bound pubkey.Length + 3 gives pubkey.Length + 4 bytes: two for flags, one for
		' protocol, one for algorithm, then the key from offset 4. A 32-byte key gives a 36-byte
		' buffer.
		Dim k(pubkey.Length + 2 + 1 + 1 - 1) As Byte
		k.SetInt(0, flags)
		k(2) = protocol
		k(3) = CByte(algo)
		Array.Copy(pubkey, 0, k, 2 + 1 + 1, pubkey.Length)
		Return k
	End Function

	Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
		Return CType(Me.Data(3), DnsSec.Algo).ToDisplay() & " public key"
	End Function

	'''<summary>SEP = Secure Entry Point</summary>
	Friend ReadOnly Property SEP As Boolean
		Get
			' Tests the lowest bit of byte 1, which is bit 0 of the flags word. Flags 257 (bytes
			' 1, 1) give True; flags 256 (bytes 1, 0) give False.
			Return (Me.Data(1) And CByte(1)) = 1
		End Get
	End Property

	Friend ReadOnly Property Data_Flags As UInt16
		Get
			' Reads byte 0 as the high byte. Bytes 1 and 1 give 256 + 1 = 257.
			Return CUShort(Me.Data(0)) << 8 Or Me.Data(1)
		End Get
	End Property

	Friend ReadOnly Property Data_Protocol As Byte
		Get
			Return Me.Data(2)
		End Get
	End Property

	Friend ReadOnly Property Data_Algorithm As DnsSec.Algo
		Get
			Return CType(Me.Data(3), DnsSec.Algo)
		End Get
	End Property

	Friend ReadOnly Property Data_PublicKey As Byte()
		Get
			' An upper bound of Length - 5 makes an array of Length - 4 bytes, which is everything
			' from offset 4 to the end.
			Dim b(Me.Data.Length - 5) As Byte
			Me.Data.CopySub(4, b, 0, Me.Data.Length - 4)
			Return b
		End Get
	End Property

	Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_DNSKEY
		' Five bytes is the fixed 4-byte header plus at least one key byte.
		If rdr.Remaining < 5 Then Return Nothing ' b0:Flags(2), b2:Proto(1), b3:Algo(1), b4...:(1.. PublicKey)
		Dim d As ByteString = rdr.ReadByteString(rdr.Remaining) ' Copy from rdr to d, RDLENGTH bytes
		' The whole RDATA has already been read at this point, so a record with a protocol other
		' than 3 is consumed and still rejected.
		If d(2) <> 3 Then Return Nothing ' Proto must be = 3
		Return New DNSRec_DNSKEY(name, ttl, d, comments)
	End Function

	Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_DNSKEY
		Dim part As String = Nothing
		If Not MFL.TryGetPart(part) Then Return Nothing
		Dim flags As UInt16
		If Not UInt16.TryParse(part, flags) Then Return Nothing
		If Not MFL.TryGetPart(part) Then Return Nothing
		Dim proto As Byte
		' Or evaluates both sides. A failed parse leaves proto at 0, which also fails the test for
		' 3.
		If Not Byte.TryParse(part, proto) Or proto <> 3 Then Return Nothing
		If Not MFL.TryGetPart(part) Then Return Nothing
		Dim algo As DnsSec.Algo
		If Not DnsSec.AlgoTryParse(part, algo) Then Return Nothing
		If Not MFL.TryGetPart(part) Then Return Nothing
		Dim b As String = part
		' Every remaining field is joined into one string, so a Base64 key split by whitespace
		' over several fields decodes as a single key.
		While MFL.TryGetPart(part)
			b &= part
		End While
		Dim pubKey() As Byte
		Try
			' Text that is not valid Base64 throws here, and the record is rejected.
			pubKey = Convert.FromBase64String(b)
		Catch ex As Exception
			Return Nothing
		End Try
		Return New DNSRec_DNSKEY(name, ttl, flags, proto, algo, pubKey, MFL.Comment)
	End Function

	Friend Overrides Function DataToMF() As String
		' Writes the algorithm as its number rather than its display name. DataToListFormat is
		' where the display name is used.
		Return Me.Data_Flags.ToString() & " " & Me.Data(2).ToString() & " " &
		 Me.Data(3).ToString() & " " & Me.Data.ToBase64(4, Me.Data.Length - 4)
	End Function
End Class

'****************

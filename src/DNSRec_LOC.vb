'****************
''' <summary>LOC resource record. All latitude, longitude, and altitude values
''' are saved in stardard (implied) units:
''' degree-1000... = hours/minutes/seconds/<1000th> of sec
''' size, precision, meters = cm
''' </summary>
''' <remarks></remarks>
Friend Class DNSRec_LOC : Inherits DNSRec_BinData

	Friend Sub New(name As DomName, ttl As Integer, data As ByteString, Optional comments As String = "")
		MyBase.New(name, DNSUtil.DNSRecType.LOC, ttl, data, comments)
	End Sub

	Friend Sub New(name As DomName, ttl As Integer,
	 latitude As Integer, longitude As Integer,
	 altitude As Long, size As Long,
	 horPrec As Long, verPrec As Long,
	 Optional comments As String = "")
		' Latitude and longitude are in thousandths of an arc-second, with south and west
		' negative. Altitude, size and both precisions are in centimetres.
		MyBase.New(name, DNSUtil.DNSRecType.LOC, ttl, MakeData(latitude, longitude, altitude, size, horPrec, verPrec), comments)
	End Sub

	Public Shared Function MakeData(latitude As Integer, longitude As Integer,
	 altitude As Long, size As Long,
	 horPrec As Long, verPrec As Long) As ByteString
		' Uses the fixed 16-byte version-0 layout: version, size, horizontal precision, vertical
		' precision, then latitude, longitude and altitude as 32-bit values.
		Dim data(15) As Byte
		data(0) = 0
		data(1) = ByteSize(size)
		data(2) = ByteSize(horPrec)
		data(3) = ByteSize(verPrec)
		' Adding 2^31 stores the equator as 2147483648. One degree north (3600000) is stored as
		' 2151083648.
		data.SetInt(4, CUInt(2147483648 + latitude))
		data.SetInt(8, CUInt(2147483648 + longitude))
		' The 10,000,000 cm offset lets altitudes down to 100,000 m below zero fit an unsigned
		' field. An altitude of 0 is stored as 10000000.
		data.SetInt(12, CUInt(altitude + 10000000))
		Return New ByteString(data)
	End Function

	Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
		Return New DNSRec_LOC(newName, newTTL, Data, newComments)
	End Function

	Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
		Dim sb As New System.Text.StringBuilder
		DataToMF2(sb)
		Return sb.ToString
	End Function

	Public ReadOnly Property Data_Version As Byte
		Get
			Return Me.Data(0)
		End Get
	End Property

	Public ReadOnly Property Data_Latitude As Integer
		Get
			' Removes the 2^31 offset added by MakeData to get back the signed value.
			Return CInt(Me.Data.GetUInt32(4) - 2147483648UL)
		End Get
	End Property

	Public ReadOnly Property Data_Longitude As Integer
		Get
			Return CInt(Me.Data.GetUInt32(8) - 2147483648UL)
		End Get
	End Property

	' Altitude is in cm
	Public ReadOnly Property Data_Altitude As Long
		Get
			' Removes the 10,000,000 cm offset added by MakeData.
			Return Me.Data.GetUInt32(12) - 10000000L
		End Get
	End Property

	' Size for SIZE field. Size is in cm
	Public ReadOnly Property Data_Size As Long
		Get
			' The high nibble is the mantissa and the low nibble is the power of ten. For example,
			' 0x12 decodes to 1 × 10^2 = 100 cm. The power is computed as a Double before CLng
			' converts it.
			Return CLng((CInt(Me.Data(1)) >> 4) * 10 ^ (Me.Data(1) And CInt(&HF)))
		End Get
	End Property

	' Horizontal Precision. Values in cm
	Public ReadOnly Property Data_HorPrec As Long
		Get
			Return CLng((CInt(Me.Data(2)) >> 4) * 10 ^ (Me.Data(2) And CInt(&HF)))
		End Get
	End Property

	' Vertical Precision. Values in cm
	Public ReadOnly Property Data_VerPrec As Long
		Get
			Return CLng((CInt(Me.Data(3)) >> 4) * 10 ^ (Me.Data(3) And CInt(&HF)))
		End Get
	End Property

	Private Shared Function GetStrPart(ByRef s As String) As String
		' Returns the text before the first space and leaves the trimmed rest in s. When there is
		' no space, it returns the whole string and s becomes empty.
		Dim n As Integer = s.IndexOf(" "c)
		If n < 0 Then n = s.Length
		GetStrPart = s.Substring(0, n)
		s = s.Substring(n).Trim
	End Function

	''' <summary>
	''' Reverses the nibble encoding by keeping one significant digit, truncated. For example, 1234
	''' cm becomes (1234 \ 1000) × 16 + 3 = 0x13, which reads back as 1000. Negative values, and
	''' values of 10^10 or more, become 0.
	''' </summary>
	Private Shared Function ByteSize(value As Long) As Byte
		If value >= 10000000000L Then
			Return 0
		ElseIf value >= 1000000000L Then
			Return CByte((value \ 1000000000L) * 16 + 9)
		ElseIf value >= 100000000L Then
			Return CByte((value \ 100000000L) * 16 + 8)
		ElseIf value >= 10000000L Then
			Return CByte((value \ 10000000L) * 16 + 7)
		ElseIf value >= 1000000L Then
			Return CByte((value \ 1000000L) * 16 + 6)
		ElseIf value >= 100000L Then
			Return CByte((value \ 100000L) * 16 + 5)
		ElseIf value >= 10000L Then
			Return CByte((value \ 10000L) * 16 + 4)
		ElseIf value >= 1000L Then
			Return CByte((value \ 1000L) * 16 + 3)
		ElseIf value >= 100L Then
			Return CByte((value \ 100L) * 16 + 2)
		ElseIf value >= 10L Then
			Return CByte((value \ 10L) * 16 + 1)
		ElseIf value >= 0 Then
			' Values from 0 to 9 are stored as the mantissa with exponent 0.
			Return CByte(value << 4)
		Else
			Return 0
		End If
	End Function

	Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_LOC
		If rdr.Remaining() < 1 Then Return Nothing
		' A version other than 0 is kept as raw bytes. Version 0 requires 16 bytes and reads only
		' those 16.
		If rdr.PeekByte(0) > 0 Then
			' Unparsed type
			Return New DNSRec_LOC(name, ttl, rdr.ReadByteString(rdr.Remaining), comments)
		Else
			If rdr.Remaining() < 16 Then Return Nothing
			Return New DNSRec_LOC(name, ttl, rdr.ReadByteString(16), comments)
		End If
	End Function

	' https://tools.ietf.org/html/rfc1876 section 3
	' <d1> [<m1> [<s1>]] {"N"|"S"}  <d2> [<m2> [<s2>]] {"E"|"W"}  <alt>["m"]  [<siz>["m"]  [<hp>["m"]  [<vp>["m"]]]]
	' Where
	' d1   [0 . . 90]            (degrees latitude)
	' d2   [0 . . 180]           (degrees longitude)
	' m1,m2   [0 .. 59]          (minutes latitude/longitude)
	' s1,s2   [0 .. 59.999]      (seconds latitude/longitude)
	' alt    [-100000.00  . . 42849672.95] BY .01      (altitude in meters)
	' siz,hp,vp   [0 .. 90000000.00 ] BY .01           (size/precision in meters)

	''' <summary> Factory method to create a DNSRec_LOC record from a master file line.
	''' </summary>
	''' <param name="name">The name for the record</param>
	''' <param name="ttl">The TTL value for the record</param>
	''' <param name="MFL">The MasterFile object, pointing to the first field of the data</param>
	''' <returns>A DNSRec_LOC record, or Nothing if the record contains incoherent data.</returns>
	''' <remarks>Master file line fields:
	''' [Omitted, default 0.00]
	''' [Omitted, default 1.00]
	''' [Omitted, default 10000.00]
	''' [Omitted, default 10.00]</remarks>
	Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_LOC
		' The defaults, in centimetres, are altitude 0, size 1 m, horizontal precision 10000 m and
		' vertical precision 10 m. DataToMF2 compares against these same values.
		Dim latit As Integer, longit As Integer
		Dim altit As Long = 0
		Dim size As Long = 100
		Dim horp As Long = 1000000
		Dim verp As Long = 1000
		Dim part As String = Nothing
		If Not TryParseMFDegree(MFL, True, latit) Then Return Nothing
		If Not TryParseMFDegree(MFL, False, longit) Then Return Nothing
		' The optional fields are positional, so each one is read only when the one before it was
		' present.
		If MFL.TryGetPart(part) Then
			Try
				' Val reads the leading number and stops at a trailing "m", so "12.5m" gives 1250
				' cm. The Catch covers a CLng overflow.
				altit = CLng(Val(part) * 100)
			Catch ex As Exception
				Return Nothing
			End Try
			If MFL.TryGetPart(part) Then
				Try
					size = CLng(Val(part) * 100)
				Catch ex As Exception
					Return Nothing
				End Try
				If MFL.TryGetPart(part) Then
					Try
						horp = CLng(Val(part) * 100)
					Catch ex As Exception
						Return Nothing
					End Try
					If MFL.TryGetPart(part) Then
						Try
							verp = CLng(Val(part) * 100)
						Catch ex As Exception
							Return Nothing
						End Try
					End If
				End If
			End If
		End If
		Return New DNSRec_LOC(name, ttl, latit, longit, altit, size, horp, verp, MFL.Comment)
	End Function

	' Parse one degree for latitude or longit(ude)
	Private Shared Function TryParseMFDegree(MFL As MasterFile.Line, Latitude As Boolean, ByRef ToVal As Integer) As Boolean
		Dim part As String = ""
		Dim field As String = Nothing
		' Collects fields until one is a single N, S, E or W letter, joined with spaces.
		' TryParseDegree then checks that the letter suits the axis.
		Do
			If Not MFL.TryGetPart(field) Then Return False
			part &= field & " "
		Loop While field.Length <> 1 OrElse "NSEW".IndexOf(field) < 0
		Return TryParseDegree(part, Latitude, ToVal)
	End Function

	' Format: d1 [m1 [s1]] {"N"|"S"|"E"|"W"}
	Private Shared Function TryParseDegree(s As String, Latitude As Boolean, ByRef ToVal As Integer) As Boolean
		Dim mDeg, mMin As Integer
		Dim mSec As Double
		Dim space As String
		Dim NSEW As String
		Dim maxDeg As Integer
		mMin = 0
		mSec = 0
		If Latitude Then
			NSEW = "NS"
			maxDeg = 90
		Else
			NSEW = "EW"
			maxDeg = 180
		End If
		s = s.Trim
		' Degrees
		space = GetStrPart(s)
		If Not Integer.TryParse(space, mDeg) Then Return False
		If mDeg < 0 Or mDeg > maxDeg Then Return False
		space = GetStrPart(s)
		If space.Length = 0 Then Return False
		' A token that is not a hemisphere letter for this axis is taken as minutes, and the same
		' test at the next level takes it as seconds.
		If space.Length <> 1 OrElse NSEW.IndexOf(space) < 0 Then
			' Minutes
			If Not Integer.TryParse(space, mMin) Then Return False
			If mMin < 0 Or mMin > 59 Then Return False
			space = GetStrPart(s)
			If space.Length = 0 Then Return False
			If space.Length <> 1 OrElse NSEW.IndexOf(space) < 0 Then
				' Seconds
				If Not Double.TryParse(space, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, mSec) Then Return False
				If mSec < 0 Or mSec > 59.999 Then Return False
				' Get NSEW
				space = GetStrPart(s)
				If space.Length = 0 Then Return False
			End If
		End If
		Select Case space
			Case NSEW(0)
				' For example, 42 21 54.000 N gives 54000 + 21 × 60000 + 42 × 3600000 = 152514000.
				' The second letter (S or W) negates the result.
				ToVal = CInt(mSec * 1000) + mMin * 60000 + mDeg * 3600000
				Return True
			Case NSEW(1)
				ToVal = -(CInt(mSec * 1000) + mMin * 60000 + mDeg * 3600000)
				Return True
			Case Else
				Return False
		End Select
	End Function

	Private Sub DataToMF2(ToSB As System.Text.StringBuilder)
		If Me.Data(0) > 0 Then
			' Non-zero versions are written in the generic "\# length hex" form, because only
			' version 0 can be decoded.
			ToSB.Append("\# ")
			ToSB.Append(Me.Data.Length)
			ToSB.Append(" ")
			ToSB.Append(Me.Data.ToHex())
		Else
			ToSB.Append(MFDegree(Data_Latitude, True))
			ToSB.Append(" ")
			ToSB.Append(MFDegree(Data_Longitude, False))
			ToSB.Append(" ")
			ToSB.Append((Me.Data_Altitude / 100).ToString("##############0.00'm'", System.Globalization.CultureInfo.InvariantCulture))
			' Size is written whenever it or any later field differs from its default. Because the
			' fields are positional, a non-default precision forces the earlier ones to be written
			' too.
			If Me.Data_Size <> 100 OrElse Me.Data_HorPrec <> 1000000 OrElse Me.Data_VerPrec <> 1000 Then
				ToSB.Append(" ")
				ToSB.Append((Me.Data_Size / 100).ToString("##############0.00'm'", System.Globalization.CultureInfo.InvariantCulture))
				If Me.Data_HorPrec <> 1000000 OrElse Me.Data_VerPrec <> 1000 Then
					ToSB.Append(" ")
					ToSB.Append((Me.Data_HorPrec / 100).ToString("##############0.00'm'", System.Globalization.CultureInfo.InvariantCulture))
					If Me.Data_VerPrec <> 1000 Then
						ToSB.Append(" ")
						ToSB.Append((Me.Data_VerPrec / 100).ToString("##############0.00'm'", System.Globalization.CultureInfo.InvariantCulture))
					End If
				End If
			End If
		End If
	End Sub

	Friend Shared Function MFDegree(Degree As Integer, Latitude As Boolean) As String
		Dim sb As New System.Text.StringBuilder
		Dim x As Integer
		Dim NSEW As String
		x = Degree
		If x < 0 Then x = -x
		' Tracing 152514000 gives 42 degrees and a remainder of 1314000, then 21 minutes and
		' 54000, then 54.000 seconds, so the output is "42 21 54.000 N". Minutes and seconds are
		' left out when the remainder is zero.
		Dim Deg As Integer = x \ 3600000
		If Latitude Then
			NSEW = "NS"
		Else
			NSEW = "EW"
		End If
		sb.Append(Deg)
		sb.Append(" ")
		x -= Deg * 3600000
		If x <> 0 Then
			Deg = x \ 60000
			sb.Append(Deg.ToString("00 ", System.Globalization.CultureInfo.InvariantCulture))
			x -= Deg * 60000
			If x <> 0 Then
				sb.Append((x / 1000).ToString("00.000 ", System.Globalization.CultureInfo.InvariantCulture))
			End If
		End If
		' Zero counts as north or east, so the value 0 prints as "0 N" or "0 E".
		If Degree >= 0 Then
			sb.Append(NSEW(0))
		Else
			sb.Append(NSEW(1))
		End If
		Return sb.ToString()
	End Function

	''' <summary>
	''' Shares DataToMF2 with DataToListFormat, so the list view and the master-file text are
	''' identical.
	''' </summary>
	Friend Overrides Function DataToMF() As String
		Dim sb As New System.Text.StringBuilder
		DataToMF2(sb)
		Return sb.ToString()
	End Function
End Class

'****************

' Defines DNS record types whose data is either stored as packed bytes (RRSIG, the DS-like types,
' DHCID) or as parsed fields (NSEC, NSEC3, NSEC3PARAM), each as a subclass of DNSRecord. Each type
' has three paths: read from a packet reader (_FromRdr), read from a master-file line (_FromMF),
' and write out through PackData, GetDataCanonical, DataLength and DataToMF. The byte layout
' written by the packing methods matches the layout the reader methods consume, so a record read
' from one form can be written to the other. Malformed input is reported by returning Nothing from
' the _FromRdr and _FromMF functions. Option Strict Off lets the code convert implicitly between
' Byte, UShort and the enum types, for example when storing an algorithm in a byte array.
Option Strict Off

''' <summary>
''' Keeps the fixed RRSIG fields and the signer name packed in Data, and the signature bytes
''' separately; the typed fields are decoded on demand by the Data_ properties.
''' </summary>
Friend Class DNSRec_RRSIG
    Inherits DNSRecord

    ''' <summary>
    ''' Layout: bytes 0-1 type covered, 2 algorithm, 3 labels, 4-7 original TTL, 8-11 expiration,
    ''' 12-15 inception, 16-17 key tag, then the signer name bytes from offset 18 to the end.
    ''' </summary>
    Private ReadOnly Data As ByteString
    ''' <summary>
    ''' Everything after the signer name in the wire data; its length is not stored, it is whatever
    ''' remains of the record.
    ''' </summary>
    Friend ReadOnly Data_Signature As ByteString

    ''' <summary>
    ''' Takes an already packed header-plus-name buffer, as built by MakeData or by _FromRdr,
    ''' without checking its layout.
    ''' </summary>
    Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal data As ByteString, ByVal signature As ByteString, ByVal comments As String)
        MyBase.New(name, DNSUtil.DNSRecType.RRSIG, ttl, comments)
        Me.Data = data
        Me.Data_Signature = signature
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_RRSIG(newName, newTTL, Data, Data_Signature, newComments)
    End Function

    ''' <summary>
    ''' Builds Data from typed fields through MakeData, so the properties later decode exactly these
    ''' values.
    ''' </summary>
    Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal typeCovered As DNSUtil.DNSRecType, ByVal algorithm As DnsSec.Algo, ByVal labels As Byte, ByVal originalTTL As Integer, ByVal signExpiration As DateTime, ByVal signInception As DateTime, ByVal keyTag As UShort, ByVal signName As DomName, ByVal signature As ByteString, ByVal comments As String)
        MyBase.New(name, DNSUtil.DNSRecType.RRSIG, ttl, comments)
        Data = MakeData(typeCovered, algorithm, labels, originalTTL, signExpiration, signInception, keyTag, signName)
        Me.Data_Signature = signature
    End Sub

    ''' <summary>
    ''' The array upper bound signName.Length + 17 gives signName.Length + 18 bytes, which is the 18
    ''' fixed bytes plus the name; a 13-byte signer name gives a 31-byte buffer.
    ''' </summary>
    Friend Shared Function MakeData(ByVal typeCovered As DNSUtil.DNSRecType, ByVal algorithm As DnsSec.Algo, ByVal labels As Byte, ByVal originalTTL As Integer, ByVal signExpiration As DateTime, ByVal signInception As DateTime, ByVal keyTag As UShort, ByVal signName As DomName) As ByteString
        Dim buf(signName.Length + 17) As Byte
        buf.SetInt(0, CUShort(typeCovered))
        buf(2) = algorithm
        buf(3) = labels
        buf.SetInt(4, originalTTL)
        ' Times are stored as whole seconds since 1970; CUInt rounds fractions of a second and
        ' throws OverflowException for times before 1970 or past the unsigned 32-bit range, which
        ' TryParseSignTime keeps parsed input inside.
        buf.SetInt(8, CUInt(signExpiration.Subtract(New DateTime(1970, 1, 1)).TotalSeconds))
        buf.SetInt(12, CUInt(signInception.Subtract(New DateTime(1970, 1, 1)).TotalSeconds))
        buf.SetInt(16, keyTag)
        signName.CopyBytesTo(buf, 18)
        Return New ByteString(buf)
    End Function

    ''' <summary>
    ''' Converts the stored 16-bit value back to the record type enum; Option Strict Off allows this
    ''' implicit conversion.
    ''' </summary>
    Friend ReadOnly Property Data_TypeCovered As DNSUtil.DNSRecType
        Get
            Return Data.GetUInt16(0)
        End Get
    End Property

    Friend ReadOnly Property Data_Algorithm As DnsSec.Algo
        Get
            Return Data(2)
        End Get
    End Property

    Friend ReadOnly Property Data_Labels As Byte
        Get
            Return Data(3)
        End Get
    End Property

    Friend ReadOnly Property Data_OriginalTTL As Integer
        Get
            Return Data.GetInt32(4)
        End Get
    End Property

    ''' <summary>
    ''' Adds the stored seconds to the 1970 start, so the result has no time zone kind and
    ''' reproduces a value passed to MakeData only down to whole seconds.
    ''' </summary>
    Friend ReadOnly Property Data_SignExpiration As DateTime
        Get
            Return New DateTime(1970, 1, 1).AddSeconds(Data.GetUInt32(8))
        End Get
    End Property

    Friend ReadOnly Property Data_SignInception As DateTime
        Get
            Return New DateTime(1970, 1, 1).AddSeconds(Data.GetUInt32(12))
        End Get
    End Property

    Friend ReadOnly Property Data_KeyTag As UShort
        Get
            Return Data.GetUInt16(16)
        End Get
    End Property

    ''' <summary>
    ''' The signer name runs from offset 18 to the end of Data, because the signature is kept in its
    ''' own field.
    ''' </summary>
    Friend ReadOnly Property Data_SignName As DomName
        Get
            Return DomName.FromByteString(Data, 18, Data.Length - 18)
        End Get
    End Property

    ''' <summary>
    ''' A short summary for lists: covered type, key tag and expiration time, not the full record
    ''' data.
    ''' </summary>
    Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
        Return DNSUtil.RecTypeName(Data_TypeCovered) & ", " & Data_KeyTag & ", " & Data_SignExpiration
    End Function

    ''' <summary>
    ''' Equals the length of GetDataCanonical and of what PackData writes, since all three use Data
    ''' followed by Data_Signature.
    ''' </summary>
    Friend Overrides Function DataLength() As Integer
        Return Data.Length + Data_Signature.Length
    End Function

    ''' <summary>
    ''' CType throws InvalidCastException if other is not an RRSIG, so callers must pass a record of
    ''' the same type; both the header-plus-name bytes and the signature must match.
    ''' </summary>
    Protected Overrides Function DataEquals(other As DNSRecord) As Boolean
        Dim other_exact As DNSRec_RRSIG
        other_exact = CType(other, DNSRec_RRSIG)
        If Data <> other_exact.Data Then Return False
        Return Data_Signature = other_exact.Data_Signature
    End Function

    ''' <summary>
    ''' Header and signer name first, then the signature, matching the wire order used by PackData
    ''' and consumed by _FromRdr.
    ''' </summary>
    Friend Overrides Function GetDataCanonical() As Byte()
        Dim res(Data.Length + Data_Signature.Length - 1) As Byte
        Data.CopyTo(res, 0)
        Data_Signature.CopyTo(res, Data.Length)
        Return res
    End Function

    Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
        If Not packer.AppendByteString(Data) Then Return False
        Return packer.AppendByteString(Data_Signature)
    End Function

    ''' <summary>
    ''' Reads the 18 fixed bytes, then the signer name, then treats every remaining byte as the
    ''' signature.
    ''' </summary>
    Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, ByVal comments As String) As DNSRec_RRSIG
        ' 18 fixed bytes plus at least one byte for the signer name, the single byte of the
        ' shortest encoded name.
        If rdr.Remaining() < 19 Then Return Nothing
        Dim tmp As Byte() = rdr.ReadBytes(18)
        Dim signName As DomName = Nothing
        If Not rdr.TryReadDomain(signName, False) Then Return Nothing
        ' A record with no signature bytes is rejected.
        If rdr.Remaining() <= 0 Then Return Nothing
        ' The signer name is stored from its own GetBytes rather than from the packet bytes, so
        ' Data has the same layout MakeData produces.
        Return New DNSRec_RRSIG(name, ttl, New ByteString(BufferExtensions.Concat(tmp, signName.GetBytes())), rdr.ReadByteString(rdr.Remaining()), comments)
    End Function

    Friend Overrides Function DataToMF() As String
        ' Times are written in the 14-character form TryParseSignTime reads back, in the invariant
        ' culture, and the algorithm is written as its number.
        Return DNSUtil.RecTypeName(Data_TypeCovered) & " " _
            & CByte(Data_Algorithm).ToString() & " " _
            & Data_Labels.ToString() & " " _
            & Data_OriginalTTL.ToString() & " " _
            & Data_SignExpiration.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture) & " " _
            & Data_SignInception.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture) & " " _
            & Data_KeyTag.ToString() & " " _
            & Data_SignName.ToMFRecData() & " " _
            & Data_Signature.ToBase64()
    End Function

    ''' <summary>
    ''' Reads the fields in text order: covered type, algorithm, labels, original TTL, expiration,
    ''' inception, key tag, signer name, then the signature in base64; any missing or unparsable
    ''' part returns Nothing.
    ''' </summary>
    Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line, origin As DomName) As DNSRec_RRSIG
        Dim tmp As String = Nothing
        Dim type_covered As DNSUtil.DNSRecType = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not DNSUtil.TryParseRecType(tmp, type_covered) Then Return Nothing
        Dim algorithm As DnsSec.Algo = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not DnsSec.AlgoTryParse(tmp, algorithm) Then Return Nothing
        Dim labels As Byte = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not Byte.TryParse(tmp, labels) Then Return Nothing
        Dim originalTTL As Integer = Nothing
        If Not MFL.TryGetInt(originalTTL) Then Return Nothing
        Dim signExpiration As DateTime = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        ' Expiration and inception accept either the 14-digit date form or a plain seconds count;
        ' see TryParseSignTime.
        If Not TryParseSignTime(tmp, signExpiration) Then Return Nothing
        Dim signInception As DateTime = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not TryParseSignTime(tmp, signInception) Then Return Nothing
        Dim keyTag As UShort = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not UShort.TryParse(tmp, keyTag) Then Return Nothing
        Dim signName As DomName = Nothing
        ' A relative signer name is completed with origin.
        If Not MFL.TryGetDomName(origin, signName) Then Return Nothing
        ' At least one signature part is required; the loop then joins all following
        ' whitespace-separated parts, so a base64 signature split across several parts of the line
        ' is read as one string.
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim tmp64 As String = tmp
        While MFL.TryGetPart(tmp)
            tmp64 &= tmp
        End While
        Dim signature As ByteString
        ' FromBase64 throws on invalid base64, which is turned into a Nothing result like the
        ' other parse failures.
        Try
            signature = ByteString.FromBase64(tmp64)
        Catch
            Return Nothing
        End Try
        Return New DNSRec_RRSIG(name, ttl, type_covered, algorithm, labels, originalTTL, signExpiration, signInception, keyTag, signName, signature, MFL.Comment())
    End Function

    ''' <summary>
    ''' Returns False without touching v when s is neither a valid seconds count nor a valid
    ''' 14-digit date.
    ''' </summary>
    Private Shared Function TryParseSignTime(ByVal s As String, ByRef v As DateTime) As Boolean
        ' Any length other than 14 is read as unsigned seconds since 1970, so a 10-digit count is
        ' taken as seconds while a 14-digit string is always taken as a date.
        If s.Length <> 14 Then
            Dim n As UInt32
            If Not UInt32.TryParse(s, n) Then Return False
            v = New DateTime(1970, 1, 1).AddSeconds(n)
            Return True
        End If
        Dim tmp As DateTime
        Try
            ' Splits the 14 characters as year (4), month, day, hour, minute and second (2 each);
            ' Integer.Parse throws on non-digits and the DateTime constructor throws on impossible
            ' dates such as month 13, and both are caught below.
            tmp = New DateTime(
                Integer.Parse(s.Substring(0, 4)),
                Integer.Parse(s.Substring(4, 2)),
                Integer.Parse(s.Substring(6, 2)),
                Integer.Parse(s.Substring(8, 2)),
                Integer.Parse(s.Substring(10, 2)),
                Integer.Parse(s.Substring(12, 2)))
        Catch
            Return False
        End Try
        ' The upper bound keeps the value within an unsigned 32-bit seconds count, so MakeData's
        ' CUInt does not overflow later.
        If tmp < New DateTime(1970, 1, 1) Or tmp > New DateTime(2105, 1, 1) Then Return False
        v = tmp
        Return True
    End Function

End Class

''' <summary>
''' Stores the next owner name and the type bitmaps as parsed objects; the wire data is the name
''' bytes followed by the raw bitmap bytes.
''' </summary>
Friend Class DNSRec_NSEC
    Inherits DNSRecord

    Friend ReadOnly Data_NextName As DomName
    ''' <summary>
    ''' Compared and written through its Data bytes; NSECTypeBitMaps does both parsing and text
    ''' formatting for this field.
    ''' </summary>
    Friend ReadOnly Data_TypeBitMaps As NSECTypeBitMaps

    Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal nextName As DomName, ByVal typeBitMaps As NSECTypeBitMaps, Optional ByVal comments As String = "")
        MyBase.New(name, DNSUtil.DNSRecType.NSEC, ttl, comments)
        Me.Data_NextName = nextName
        Me.Data_TypeBitMaps = typeBitMaps
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_NSEC(newName, newTTL, Data_NextName, Data_TypeBitMaps, newComments)
    End Function

    Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
        Return Data_NextName.ToString(IDNAware) & ", " & Data_TypeBitMaps.ToMFData()
    End Function

    Friend Overrides Function DataLength() As Integer
        ' Name length plus raw bitmap length, used by GetDataCanonical to size its buffer.
        Return Data_NextName.Length() + Data_TypeBitMaps.Data.Length
    End Function

    ''' <summary>
    ''' CType throws if other is not an NSEC; the bitmaps are compared by their raw bytes rather
    ''' than as objects.
    ''' </summary>
    Protected Overrides Function DataEquals(other As DNSRecord) As Boolean
        Dim other_exact As DNSRec_NSEC
        other_exact = CType(other, DNSRec_NSEC)
        If Data_NextName <> other_exact.Data_NextName Then Return False
        Return Data_TypeBitMaps.Data = other_exact.Data_TypeBitMaps.Data
    End Function

    ''' <summary>
    ''' Name bytes at offset 0, bitmap bytes directly after them, filling exactly DataLength bytes.
    ''' </summary>
    Friend Overrides Function GetDataCanonical() As Byte()
        Dim res(DataLength() - 1) As Byte
        Data_NextName.CopyBytesTo(res, 0)
        Data_TypeBitMaps.Data.CopyTo(res, Data_NextName.Length())
        Return res
    End Function

    ''' <summary>
    ''' Reads the next name, then hands the reader to NSECTypeBitMaps for the bitmaps; a failure in
    ''' either step returns Nothing.
    ''' </summary>
    Friend Shared Function _FromRdr(ByVal name As DomName, ByVal ttl As Integer, rdr As DNSPacketReader, ByVal comments As String) As DNSRec_NSEC
        Dim nextName As DomName = Nothing
        Dim typeBitMaps As NSECTypeBitMaps = Nothing
        If Not rdr.TryReadDomain(nextName, False) Then Return Nothing
        If Not NSECTypeBitMaps.TryParseMsgData(rdr, typeBitMaps) Then Return Nothing
        Return New DNSRec_NSEC(name, ttl, nextName, typeBitMaps, comments)
    End Function

    ''' <summary>
    ''' Writes the name first and the bitmaps second, the order _FromRdr reads them.
    ''' </summary>
    Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
        If Not packer.AppendDomain(Data_NextName, False) Then Return False
        Return packer.AppendByteString(Data_TypeBitMaps.Data)
    End Function

    ''' <summary>
    ''' The next name may be relative and is completed with origin; the rest of the line is parsed
    ''' as type bitmaps.
    ''' </summary>
    Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line, origin As DomName) As DNSRec_NSEC
        Dim nextName As DomName = Nothing
        If Not MFL.TryGetDomName(origin, nextName) Then Return Nothing
        Dim typeBitMaps As NSECTypeBitMaps = Nothing
        If Not NSECTypeBitMaps.TryParseMFData(MFL, typeBitMaps) Then Return Nothing
        Return New DNSRec_NSEC(name, ttl, nextName, typeBitMaps, MFL.Comment())
    End Function

    Friend Overrides Function DataToMF() As String
        Return Data_NextName.ToMFRecData() & " " & Data_TypeBitMaps.ToMFData()
    End Function

End Class

''' <summary>
''' Stores each NSEC3 field separately; salt and next hashed owner are length-prefixed by one byte
''' each on the wire, so each must stay at most 255 bytes.
''' </summary>
Friend Class DNSRec_NSEC3
    Inherits DNSRecord

    Friend ReadOnly Data_HashAlgo As Byte
    Friend ReadOnly Data_Flags As Byte
    ''' <summary>
    ''' Held as UShort and written as two bytes through SetInt and AppendUInt16.
    ''' </summary>
    Friend ReadOnly Data_Iterations As UShort
    Friend ReadOnly Data_Salt As ByteString
    ''' <summary>
    ''' The raw next hashed owner; text forms write it in base32 without padding through ToBase32.
    ''' </summary>
    Friend ReadOnly Data_Next As ByteString
    Friend ReadOnly Data_TypeBitMaps As NSECTypeBitMaps

    Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal hashAlgo As Byte, ByVal flags As Byte, ByVal iterations As UShort, ByVal salt As ByteString, ByVal [next] As ByteString, ByVal tbm As NSECTypeBitMaps, ByVal comments As String)
        MyBase.New(name, DNSUtil.DNSRecType.NSEC3, ttl, comments)
        Data_HashAlgo = hashAlgo
        Data_Flags = flags
        Data_Iterations = iterations
        Data_Salt = salt
        Data_Next = [next]
        Data_TypeBitMaps = tbm
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_NSEC3(newName, newTTL, Data_HashAlgo, Data_Flags, Data_Iterations, Data_Salt, Data_Next, Data_TypeBitMaps, newComments)
    End Function

    ''' <summary>
    ''' Lists only the covered types, not the hash parameters.
    ''' </summary>
    Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
        Return Data_TypeBitMaps.ToMFData()
    End Function

    ''' <summary>
    ''' The 6 fixed bytes are algorithm, flags, two iteration bytes and the two length bytes for
    ''' salt and next hash.
    ''' </summary>
    Friend Overrides Function DataLength() As Integer
        Return 6 + Data_Salt.Length + Data_Next.Length + Data_TypeBitMaps.Data.Length
    End Function

    Protected Overrides Function DataEquals(other As DNSRecord) As Boolean
        Dim other_exact As DNSRec_NSEC3
        other_exact = CType(other, DNSRec_NSEC3)
        If Data_HashAlgo <> other_exact.Data_HashAlgo Then Return False
        If Data_Flags <> other_exact.Data_Flags Then Return False
        If Data_Iterations <> other_exact.Data_Iterations Then Return False
        If Data_Salt <> other_exact.Data_Salt Then Return False
        If Data_Next <> other_exact.Data_Next Then Return False
        Return Data_TypeBitMaps.Data = other_exact.Data_TypeBitMaps.Data
    End Function

    ''' <summary>
    ''' With a 4-byte salt, 20-byte next hash and 6 bitmap bytes the buffer is 36 bytes: salt at
    ''' 5-8, next length at 9, next hash at 10-29, bitmaps from 30.
    ''' </summary>
    Friend Overrides Function GetDataCanonical() As Byte()
        Dim rv(6 + Data_Salt.Length + Data_Next.Length + Data_TypeBitMaps.Data.Length - 1) As Byte
        rv(0) = Data_HashAlgo
        rv(1) = Data_Flags
        rv.SetInt(2, Data_Iterations)
        ' CByte throws OverflowException for a salt longer than 255 bytes; the same holds for the
        ' next hash length below.
        rv(4) = CByte(Data_Salt.Length)
        Data_Salt.CopyTo(rv, 5)
        Dim ptr As Integer = 5 + Data_Salt.Length
        rv(ptr) = CByte(Data_Next.Length)
        ptr += 1
        Data_Next.CopyTo(rv, ptr)
        ptr += Data_Next.Length
        Data_TypeBitMaps.Data.CopyTo(rv, ptr)

        Return rv
    End Function

    ''' <summary>
    ''' Reads algorithm, flags, iterations and the salt length, then the salt, the next-hash length
    ''' and the next hash, and passes the rest to the bitmap parser.
    ''' </summary>
    Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, ByVal comments As String) As DNSRec_NSEC3
        Dim tmp As Integer = rdr.Remaining()
        ' The 5 bytes are the fields up to and including the salt length.
        If tmp < 5 Then Return Nothing
        Dim hashAlgo As Byte = rdr.ReadByte()
        Dim flags As Byte = rdr.ReadByte()
        Dim iterations As UShort = rdr.ReadUInt16()
        Dim l As Byte = rdr.ReadByte()
        ' Requires the salt plus one more byte, so the following next-hash length byte can be read
        ' without running past the data.
        If rdr.Remaining() < l + 1 Then Return Nothing
        Dim salt As ByteString = rdr.ReadByteString(l)
        l = rdr.ReadByte()
        ' A next-hash length that overruns the remaining data is rejected before reading.
        If rdr.Remaining() < l Then Return Nothing
        Dim _next As ByteString = rdr.ReadByteString(l)
        Dim typeBitMaps As NSECTypeBitMaps = Nothing
        If Not NSECTypeBitMaps.TryParseMsgData(rdr, typeBitMaps) Then Return Nothing
        Return New DNSRec_NSEC3(name, ttl, hashAlgo, flags, iterations, salt, _next, typeBitMaps, comments)
    End Function

    ''' <summary>
    ''' Same order and length prefixes as GetDataCanonical, so both produce identical bytes.
    ''' </summary>
    Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
        If Not packer.AppendByte(Data_HashAlgo) Then Return False
        If Not packer.AppendByte(Data_Flags) Then Return False
        If Not packer.AppendUInt16(Data_Iterations) Then Return False
        If Not packer.AppendByte(CByte(Data_Salt.Length)) Then Return False
        If Not packer.AppendByteString(Data_Salt) Then Return False
        If Not packer.AppendByte(CByte(Data_Next.Length)) Then Return False
        If Not packer.AppendByteString(Data_Next) Then Return False
        Return packer.AppendByteString(Data_TypeBitMaps.Data)
    End Function

    ''' <summary>
    ''' Parses algorithm, flags, iterations, salt in hex, next hashed owner in base32, then the type
    ''' bitmaps; any failure returns Nothing.
    ''' </summary>
    Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line, origin As DomName) As DNSRec_NSEC3
        Dim tmp As String = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim hashAlgo As Byte = Nothing
        If Not Byte.TryParse(tmp, hashAlgo) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim flags As Byte = Nothing
        If Not Byte.TryParse(tmp, flags) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim iterations As UShort = Nothing
        If Not UShort.TryParse(tmp, iterations) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim salt() As Byte = Nothing
        ' A single dash stands for an empty salt, matching what DataToMF writes for length zero.
        If tmp = "-" Then
            salt = {}
        Else
            If Not DNSUtil.TryParseHex(tmp, salt) Then Return Nothing
        End If

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim n() As Byte = Nothing
        ' The next hashed owner is one base32 part; TryParseBase32 accepts upper or lower case.
        If Not TryParseBase32(tmp, n) Then Return Nothing

        Dim typeBitMaps As NSECTypeBitMaps = Nothing
        If Not NSECTypeBitMaps.TryParseMFData(MFL, typeBitMaps) Then Return Nothing

        Return New DNSRec_NSEC3(name, ttl, hashAlgo, flags, iterations, New ByteString(salt), New ByteString(n), typeBitMaps, MFL.Comment())
    End Function

    ''' <summary>
    ''' Writes lowercase base32 and a dash for an empty salt, both of which _FromMF reads back.
    ''' </summary>
    Friend Overrides Function DataToMF() As String
        Return Data_HashAlgo.ToString() & " " _
            & Data_Flags.ToString() & " " _
            & Data_Iterations.ToString() & " " _
            & If(Data_Salt.Length = 0, "-", Data_Salt.ToHex()) & " " _
            & ToBase32(Data_Next) & " " _
            & Data_TypeBitMaps.ToMFData()
    End Function

    ''' <summary>
    ''' Walks the input 5 bits at a time: i is the bit position, bi the byte index and bo the bit
    ''' offset in that byte. A 20-byte input has 160 bits and gives exactly 32 characters; a 1-byte
    ''' input gives 2, the last one filled with zero bits.
    ''' </summary>
    Friend Shared Function ToBase32(ByVal buf As ByteString) As String
        ' precise implementation of padding not possible with masterfile format, so no padding
        Dim sb As New Text.StringBuilder()
        Dim i As Integer
        Dim bi As Integer
        Dim bo As Integer
        Dim v As Integer
        For i = 0 To buf.Length() * 8 - 1 Step 5
            bi = i >> 3
            bo = i And 7
            ' When bo is 0 to 3 the five bits lie within one byte, so a right shift by 3 - bo and
            ' a 5-bit mask take them.
            If bo < 4 Then
                v = buf(bi) >> (3 - bo) And 31
            Else
                ' When bo is 4 to 7 the group crosses a byte boundary: the low 8 - bo bits of this
                ' byte become the high bits of v, and the next byte supplies the remaining bo - 3
                ' bits from its top.
                v = (buf(bi) << (bo - 3)) And 31
                bi += 1
                ' Past the last byte the missing bits are left as zero, which pads the final
                ' character.
                If bi < buf.Length Then
                    v += buf(bi) >> (11 - bo) And 15
                End If
            End If
            sb.Append(Base32Chars(v))
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Index is the 5-bit value; digits first, then letters a to v, so ToBase32 and TryParseBase32
    ''' must use the same order.
    ''' </summary>
    Private Shared Base32Chars As String = "0123456789abcdefghijklmnopqrstuv"

    ''' <summary>
    ''' Decodes into a new array sized from the character count and returns False on a character
    ''' outside 0-9, a-v or A-V.
    ''' </summary>
    Friend Shared Function TryParseBase32(ByVal s As String, ByRef rv() As Byte) As Boolean
        ' Whole bytes only: 32 characters give 160 bits and 20 bytes, while 2 characters give 10
        ' bits and 1 byte, the 2 leftover bits being dropped.
        ReDim rv(s.Length * 5 \ 8 - 1)
        Dim i As Integer
        Dim bi As Integer
        Dim bo As Integer
        Dim v As Integer
        Dim c As Integer
        Dim k As Integer = 0
        For i = 0 To s.Length() - 1
            bi = k >> 3
            bo = k And 7
            ' A length of 1, 3 or 6 more than a multiple of 8 is no base32 length and runs past rv.
            If bi >= rv.Length Then Return False
            c = AscW(s(i))
            ' Upper- and lowercase letters give the same value, so either case decodes.
            Select Case c
                Case AscW("0"c) To AscW("9"c)
                    v = c - AscW("0"c)
                Case AscW("a"c) To AscW("v"c)
                    v = c - AscW("a"c) + 10
                Case AscW("A"c) To AscW("V"c)
                    v = c - AscW("A"c) + 10
                Case Else
                    Return False
            End Select
            ' Mirrors ToBase32: for bo 0 to 3 all five bits go into rv(bi), shifted left by 3 -
            ' bo.
            If bo < 4 Then
                rv(bi) = rv(bi) Or CByte(v << (3 - bo))
            Else
                ' For bo 4 to 7 the top bits go into this byte; the low bo - 3 bits are shifted to
                ' the top of the next byte, and the And 255 drops the bits already placed.
                rv(bi) = rv(bi) Or CByte(v >> (bo - 3))
                bi += 1
                ' The trailing bits of the last character are discarded when they would fall past
                ' the array.
                If bi < rv.Length Then
                    rv(bi) = rv(bi) Or CByte((v << (11 - bo)) And 255)
                End If
            End If
            k += 5
        Next
        Return True
    End Function

End Class

''' <summary>
''' Holds the NSEC3 hash parameters without next hash or type bitmaps; the wire data is 5 fixed
''' bytes followed by the salt.
''' </summary>
Friend Class DNSRec_NSEC3PARAM
    Inherits DNSRecord

    Friend ReadOnly Data_HashAlgo As Byte
    Friend ReadOnly Data_Flags As Byte
    Friend ReadOnly Data_Iterations As UShort
    Friend ReadOnly Data_Salt As ByteString

    Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal hashAlgo As Byte, ByVal flags As Byte, ByVal iterations As UShort, ByVal salt As ByteString, Optional ByVal comments As String = "")
        MyBase.New(name, DNSUtil.DNSRecType.NSEC3PARAM, ttl, comments)
        Data_HashAlgo = hashAlgo
        Data_Flags = flags
        Data_Iterations = iterations
        Data_Salt = salt
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_NSEC3PARAM(newName, newTTL, Data_HashAlgo, Data_Flags, Data_Iterations, Data_Salt, newComments)
    End Function

    Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
        ' Same text as DataToMF, with a dash for an empty salt.
        Return Data_HashAlgo.ToString & " " & Data_Flags.ToString() & " " & Data_Iterations & " " & If(Data_Salt.Length = 0, "-", Data_Salt.ToHex())
    End Function

    Protected Overrides Function DataEquals(other As DNSRecord) As Boolean
        Dim other_exact As DNSRec_NSEC3PARAM
        other_exact = CType(other, DNSRec_NSEC3PARAM)
        If Data_HashAlgo <> other_exact.Data_HashAlgo Then Return False
        If Data_Flags <> other_exact.Data_Flags Then Return False
        If Data_Iterations <> other_exact.Data_Iterations Then Return False
        Return Data_Salt = other_exact.Data_Salt
    End Function

    Friend Overrides Function GetDataCanonical() As Byte()
        ' Upper bound 4 + salt length gives 5 + salt length bytes, matching DataLength.
        Dim rv(4 + Data_Salt.Length) As Byte
        rv(0) = Data_HashAlgo
        rv(1) = Data_Flags
        rv.SetInt(2, Data_Iterations)
        rv(4) = CByte(Data_Salt.Length)
        Data_Salt.CopyTo(rv, 5)
        Return rv
    End Function

    Friend Overrides Function DataLength() As Integer
        Return 5 + Data_Salt.Length
    End Function

    ''' <summary>
    ''' Reads only the 5 fixed bytes and the salt whose length byte says how long it is.
    ''' </summary>
    Friend Shared Function _FromRdr(ByVal name As DomName, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_NSEC3PARAM
        If rdr.Remaining() < 5 Then Return Nothing
        Dim hashAlgo As Byte = rdr.ReadByte()
        Dim flags As Byte = rdr.ReadByte()
        Dim iterations As UShort = rdr.ReadUInt16()
        Dim l As Byte = rdr.ReadByte()
        ' A salt length that overruns the remaining data returns Nothing.
        If rdr.Remaining() < l Then Return Nothing
        Dim salt As ByteString = rdr.ReadByteString(l)

        Return New DNSRec_NSEC3PARAM(name, ttl, hashAlgo, flags, iterations, salt, comments)
    End Function

    Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
        If Not packer.AppendByte(Data_HashAlgo) Then Return False
        If Not packer.AppendByte(Data_Flags) Then Return False
        If Not packer.AppendUInt16(Data_Iterations) Then Return False
        If Not packer.AppendByte(CByte(Data_Salt.Length)) Then Return False
        Return packer.AppendByteString(Data_Salt)
    End Function

    ''' <summary>
    ''' Takes no origin because no field is a domain name; the salt uses the same dash-or-hex rule
    ''' as NSEC3.
    ''' </summary>
    Friend Shared Function _FromMF(ByVal name As DomName, ByVal ttl As Integer, ByVal MFL As MasterFile.Line) As DNSRec_NSEC3PARAM
        Dim tmp As String = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim hashAlgo As Byte = Nothing
        If Not Byte.TryParse(tmp, hashAlgo) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim flags As Byte = Nothing
        If Not Byte.TryParse(tmp, flags) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim iterations As UShort = Nothing
        If Not UShort.TryParse(tmp, iterations) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim salt() As Byte = Nothing
        If tmp = "-" Then
            salt = {}
        Else
            If Not DNSUtil.TryParseHex(tmp, salt) Then Return Nothing
        End If

        Return New DNSRec_NSEC3PARAM(name, ttl, hashAlgo, flags, iterations, New ByteString(salt), MFL.Comment())
    End Function

    ''' <summary>
    ''' Produces the four parts _FromMF reads, in the same order.
    ''' </summary>
    Friend Overrides Function DataToMF() As String
        Return Data_HashAlgo.ToString() & " " _
            & Data_Flags.ToString() & " " _
            & Data_Iterations.ToString() & " " _
            & If(Data_Salt.Length = 0, "-", Data_Salt.ToHex())
    End Function

End Class

''' <summary>
''' Serves several record types that share a layout, chosen by the type argument: key tag in bytes
''' 0-1, algorithm in byte 2, digest type in byte 3, digest from byte 4 on.
''' </summary>
Friend Class DNSRec_like_DS
    Inherits DNSRec_BinData

    ''' <summary>
    ''' Wraps already packed data without checking its layout.
    ''' </summary>
    Public Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal data As ByteString, Optional ByVal comments As String = "")
        MyBase.New(name, type, ttl, data, comments)
    End Sub

    ''' <summary>
    ''' Packs the typed fields with MakeData before storing them.
    ''' </summary>
    Public Sub New(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal keyTag As UShort, ByVal algo As DnsSec.Algo, ByVal digestType As DnsSec.DsDigest, ByVal digest() As Byte, Optional ByVal comments As String = "")
        MyBase.New(name, type, ttl, MakeData(keyTag, algo, digestType, digest), comments)
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        ' Passes Type through so a clone keeps the record type of the original.
        Return New DNSRec_like_DS(newName, Type, newTTL, Me.Data, newComments)
    End Function

    ''' <summary>
    ''' The upper bound digest.Length + 3 gives a 4-byte header plus the digest; a 32-byte digest
    ''' makes a 36-byte array.
    ''' </summary>
    Private Shared Function MakeData(ByVal keyTag As UShort, ByVal algo As DnsSec.Algo, ByVal digestType As DnsSec.DsDigest, ByVal digest() As Byte) As Byte()
        Dim rv(digest.Length + 3) As Byte
        rv.SetInt(0, keyTag)
        rv(2) = algo
        rv(3) = digestType
        digest.CopyTo(rv, 4)
        Return rv
    End Function
    Friend ReadOnly Property Data_KeyTag As UShort
        Get
            Return Data.GetUInt16(0)
        End Get
    End Property
    Friend ReadOnly Property Data_Algorithm As DnsSec.Algo
        Get
            Return Data(2)
        End Get
    End Property
    Friend ReadOnly Property Data_DigestType As DnsSec.DsDigest
        Get
            Return Data(3)
        End Get
    End Property
    ''' <summary>
    ''' Returns a new array of Data.Length - 4 bytes, everything after the header; for 36 bytes of
    ''' data that is a 32-byte digest.
    ''' </summary>
    Friend ReadOnly Property Data_Digest As Byte()
        Get
            Dim rv(Data.Length - 5) As Byte
            Data.CopySub(4, rv, 0, Data.Length - 4)
            Return rv
        End Get
    End Property

    ''' <summary>
    ''' Shows algorithm name and number and the digest type name, but not the digest itself.
    ''' </summary>
    Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
        Return Data_Algorithm.ToDisplay() & " (" & CByte(Data_Algorithm).ToString() & ") / " & Data_DigestType.ToDisplay()
    End Function

    ''' <summary>
    ''' Keeps all remaining bytes unparsed; the fields are decoded later by the properties.
    ''' </summary>
    Friend Shared Function _FromRdr(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_like_DS
        ' At least the 4 header bytes plus one digest byte, so Data_Digest never returns an empty
        ' array for data read here.
        If rdr.Remaining() < 5 Then Return Nothing
        Return New DNSRec_like_DS(name, type, ttl, rdr.ReadByteString(rdr.Remaining()), comments)
    End Function
    ''' <summary>
    ''' Parses key tag, algorithm number and digest type number, then a hex digest that may be split
    ''' across several parts.
    ''' </summary>
    Friend Shared Function _FromMF(ByVal name As DomName, ByVal type As DNSUtil.DNSRecType, ByVal ttl As Integer, ByVal MFL As MasterFile.Line) As DNSRec_like_DS
        Dim tmp As String = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim keyTag As UShort = Nothing
        If Not UShort.TryParse(tmp, keyTag) Then Return Nothing
        Dim algo As Byte = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not Byte.TryParse(tmp, algo) Then Return Nothing
        Dim digestType As Byte = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not Byte.TryParse(tmp, digestType) Then Return Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        ' Joins every remaining part of the line, so a digest written in groups separated by
        ' whitespace is read as one hex string.
        Dim tmp64 As String = tmp
        While MFL.TryGetPart(tmp)
            tmp64 &= tmp
        End While
        Dim digest() As Byte = Nothing
        ' An empty digest is rejected, matching the minimum of 5 bytes in _FromRdr.
        If Not DNSUtil.TryParseHex(tmp64, digest) OrElse digest.Length = 0 Then Return Nothing
        ' Algorithm and digest type are converted from any byte value, so numbers without a named
        ' enum member are kept as they are.
        Return New DNSRec_like_DS(name, type, ttl, keyTag, CType(algo, DnsSec.Algo), CType(digestType, DnsSec.DsDigest), digest, MFL.Comment())
    End Function

    ''' <summary>
    ''' Writes the digest from offset 4 as hex in one part, which _FromMF reads back.
    ''' </summary>
    Friend Overrides Function DataToMF() As String
        Return Data_KeyTag.ToString() & " " _
            & CByte(Data_Algorithm).ToString() & " " _
            & CByte(Data_DigestType).ToString() & " " _
            & Data.ToHex(4, Data.Length - 4)
    End Function

End Class

' https://tools.ietf.org/html/rfc4701
Friend Class DNSRec_DHCID
    Inherits DNSRec_BinData

    ''' <summary>
    ''' Stores the whole DHCID data as one opaque byte string, read and written as base64 in text
    ''' form.
    ''' </summary>
    Public Sub New(ByVal name As DomName, ByVal ttl As Integer, ByVal data As ByteString, Optional ByVal comments As String = "")
        MyBase.New(name, DNSUtil.DNSRecType.DHCID, ttl, data, comments)
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_DHCID(newName, newTTL, Data, newComments)
    End Function

    Friend Overrides Function DataToListFormat(ByVal IDNAware As Boolean) As String
        ' Lists the data in the same base64 form as DataToMF.
        Return Data.ToBase64
    End Function

    ''' <summary>
    ''' Takes every remaining byte of the record as the data, so empty data is accepted here.
    ''' </summary>
    Friend Shared Function _FromRdr(ByVal name As DomName, ByVal ttl As Integer, ByVal rdr As DNSPacketReader, ByVal comments As String) As DNSRec_DHCID
        If rdr.Remaining() < 0 Then Return Nothing
        Return New DNSRec_DHCID(name, ttl, rdr.ReadByteString(rdr.Remaining()), comments)
    End Function

    Friend Overrides Function DataToMF() As String
        Return Data.ToBase64()
    End Function
    ''' <summary>
    ''' Requires at least one part and joins all parts, so base64 split across whitespace is decoded
    ''' as one string.
    ''' </summary>
    Friend Shared Function _FromMF(ByVal name As DomName, ByVal ttl As Integer, ByVal MFL As MasterFile.Line) As DNSRec_DHCID
        Dim tmp As String = Nothing
        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim tmp64 As String = tmp
        While MFL.TryGetPart(tmp)
            tmp64 &= tmp
        End While
        ' Invalid base64 makes FromBase64 throw, and the catch turns that into a Nothing result.
        Try
            Return New DNSRec_DHCID(name, ttl, ByteString.FromBase64(tmp64), MFL.Comment())
        Catch
            Return Nothing
        End Try
    End Function

End Class

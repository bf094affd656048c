''' <summary>
''' Holds a CAA record as a flags byte, a tag and a value. It can be built from wire data by
''' _FromRdr or from a zone-file line by _FromMF, and both lowercase the tag and reject it unless it
''' is only letters and digits. GetDataCanonical lays the fields out as flags, tag length, tag bytes
''' and then the value bytes with no length prefix. PackData writes that same buffer. DataToMF and
''' the list view print the same text.
''' </summary>
Friend Class DNSRec_CAA
    Inherits DNSRecord

    Friend ReadOnly Flags As Byte
    Friend ReadOnly Tag As String
    Friend ReadOnly Value As DNSCharStr

    Sub New(name As DomName, ttl As Integer, flags As Byte, tag As String, value As DNSCharStr, Optional comments As String = "")
        MyBase.New(name, DNSUtil.DNSRecType.CAA, ttl, comments)
        Me.Flags = flags
        Me.Tag = tag
        Me.Value = value
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_CAA(newName, newTTL, Flags, Tag, Value, newComments)
    End Function

    Protected Overrides Function DataEquals(other As DNSRecord) As Boolean
        Dim orec = DirectCast(other, DNSRec_CAA)
        If Flags <> orec.Flags Then Return False
        If Tag <> orec.Tag Then Return False
        Return Value = orec.Value
    End Function

    Friend Overrides Function DataLength() As Integer
        ' Two header bytes (flags and tag length) plus the tag and the value. For example, flags
        ' 0, tag "issue" and an 11-byte value give 2 + 5 + 11 = 18. GetDataCanonical sizes its
        ' buffer from this, so the two must agree.
        Return 2 + Tag.Length + Value.Length
    End Function

    Friend Overloads Overrides Function DataToListFormat(IDNAware As Boolean) As String
        Return DataToMF()
    End Function

    Friend Overrides Function GetDataCanonical() As Byte()
        Dim buf = New Byte(DataLength() - 1) {}

        buf(0) = Flags
        Dim tagBuf = System.Text.Encoding.ASCII.GetBytes(Tag)
        ' One byte is enough for the tag length because both parsers keep the tag to 1 to 255
        ' ASCII letters and digits, so its character count equals its byte count.
        buf(1) = CByte(tagBuf.Length)
        Array.Copy(tagBuf, 0, buf, 2, tagBuf.Length)
        Dim valBuf = Value.GetBytes()
        Array.Copy(valBuf, 0, buf, 2 + tagBuf.Length, valBuf.Length)

        Return buf
    End Function

    Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
        Return packer.AppendBytes(GetDataCanonical())
    End Function

    Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_CAA
        ' First 2 bytes: Single-Octet Flags/length; Single-Octet Tag Length
        If rdr.Remaining() < 2 Then Return Nothing
        Dim flags = rdr.ReadByte()
        Dim taglen = rdr.ReadByte()
        ' A zero-length tag, or one longer than what is left, rejects the record instead of
        ' reading past the data.
        If taglen < 1 OrElse taglen > rdr.Remaining() Then Return Nothing

        Dim tag = System.Text.Encoding.ASCII.GetString(rdr.ReadBytes(taglen)).ToLower
        ' Follow rule established in RFC
        For i = 0 To tag.Length - 1
            If tag(i) >= "a"c AndAlso tag(i) <= "z"c Then Continue For
            If tag(i) >= "0"c AndAlso tag(i) <= "9"c Then Continue For
            Return Nothing
        Next

        Dim value = DNSCharStr.FromBytes(rdr.ReadBytes(rdr.Remaining)) ' Remaining bytes are the Tag Value (UTF-8)

        Return New DNSRec_CAA(name, ttl, flags, tag, value, comments)
    End Function

    Friend Overrides Function DataToMF() As String
        Return Flags & " " & Tag & " " & Value.ToMFString
    End Function

    Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_CAA
        Dim val As String = Nothing
        If Not MFL.TryGetPart(val) Then Return Nothing
        Dim flags As Byte
        If Not Byte.TryParse(val, flags) Then Return Nothing

        If Not MFL.TryGetPart(val) Then Return Nothing
        ' This is the same 1 to 255 range that the one-byte wire length allows. The tag is
        ' lowercased before the letter/digit check, so "ISSUE" is stored as "issue".
        If val.Length < 1 Or val.Length > 255 Then Return Nothing
        val = val.ToLower()
        For i = 0 To val.Length - 1
            If val(i) >= "a"c AndAlso val(i) <= "z"c Then Continue For
            If val(i) >= "0"c AndAlso val(i) <= "9"c Then Continue For
            Return Nothing
        Next
        Dim tag = val

        Dim value As DNSCharStr = Nothing
        If Not MFL.TryGetCharStr(value, True) Then Return Nothing

        Return New DNSRec_CAA(name, ttl, flags, tag, value, MFL.Comment())
    End Function

End Class

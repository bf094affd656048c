''' <summary>
''' Keeps a record's data only as raw bytes. Lists show just the byte count, and zone files use the
''' generic form of backslash-hash, length and hex. _FromRdr copies most types straight from the
''' reader. For PX, SIG and NXT it first parses the domain names inside the data and then rebuilds
''' the data from the parsed names. The stored bytes therefore hold each name in DomName's own byte
''' form, not as it appeared in the packet.
''' </summary>
Friend Class DNSRec_Unknown
    Inherits DNSRec_BinData

    Friend Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, data As Byte(), Optional comments As String = "")
        MyBase.New(name, type, ttl, data, comments)
    End Sub

    Friend Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, data As ByteString, Optional comments As String = "")
        MyBase.New(name, type, ttl, data, comments)
    End Sub

    ''' <summary>
    ''' A copy keeps the type and data, and only the name, TTL and comments change.
    ''' </summary>
    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_Unknown(newName, Type, newTTL, Data, newComments)
    End Function

    ''' <summary>
    ''' Lists show only the size, for example "[12 bytes]".
    ''' </summary>
    Friend Overloads Overrides Function DataToListFormat(IDNAware As Boolean) As String
        Return "[" & Data.Length & " bytes]"
    End Function

    Friend Shared Function _FromRdr(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_Unknown
        Select Case type
            Case DNSUtil.DNSRecType.PX
                If rdr.Remaining < 4 Then Return Nothing 'Need PREFERENCE + 2 domain names (2 min)
                Dim pref = rdr.ReadBytes(2)
                Dim MAP822, MAPX400 As DomName
                ' Both names must parse, or the record is dropped.
                If Not rdr.TryReadDomain(MAP822, False) Then Return Nothing
                If Not rdr.TryReadDomain(MAPX400, False) Then Return Nothing

                ' The buffer is the preference, the first name and the second name back to back.
                ' For example, two root names give 2 + 1 + 1 = 4 bytes.
                Dim res = New Byte(0 + 2 + MAP822.Length + MAPX400.Length - 1) {}
                pref.CopyTo(res, 0)
                MAP822.CopyBytesTo(res, 2)
                MAPX400.CopyBytesTo(res, 2 + MAP822.Length)
                Return New DNSRec_Unknown(name, DNSUtil.DNSRecType.PX, ttl, New ByteString(res), comments)
            Case DNSUtil.DNSRecType.SIG
                ' 4.1.4. SIG RDATA format

                'As such, the header is a uniform 18 bytes:

                '    MSB                                             LSB
                '  |   1 1 1 1 1 1 1 1 1 1 2 2 2 2 2 2 2 2 2 2 3 3 3 3 3 3 3 3 3 3 |
                '  |   0 1 2 3 4 5 6 7 8 9 0 1 2 3 4 5 6 7 8 9 0 1 2 3 4 5 6 7 8 9 |
                '  +---------------+---------------+---------------+---------------|
                '  |        type covered           |       algorithm               /
                '  +---------------+------------------------------+---------------+
                '  |                            labels                             |
                '  +---------------+---------------+---------------+---------------+
                '  \                         original TTL                          |
                '  +---------------+---------------+---------------+---------------+
                '  |                      signature expiration                     |
                '  +---------------+---------------+---------------+---------------+
                '  |                      signature inception                      |
                '  +---------------+---------------+---------------+---------------+
                '  |            key  tag           |                               /
                '  +---------------+---------------+                               /
                '  /                                                               /
                '  /                            signer's name                      /
                '  /                                                               /
                '  +---------------+---------------+---------------+---------------+
                '  /                                                               /
                '  /                            signature                          /
                '  /                                                               /
                '  /                                                               /
                '  +---------------+---------------+---------------+---------------+

                If rdr.Remaining < 18 + 1 Then Return Nothing 'Need HEADER + at least 1 for signer's name
                ' The fixed header is copied as it is. Only the signer's name after it needs
                ' parsing, because its encoded length varies.
                Dim hdr = rdr.ReadBytes(18)
                Dim signers_name As DomName
                If Not rdr.TryReadDomain(signers_name, False) Then Return Nothing
                Dim signat_len = rdr.Remaining()
                If signat_len < 0 Then Return Nothing
                ' The buffer is the header, then the signer's name, then everything left as the
                ' signature. For example, a 3-byte signer name and 64 signature bytes give 18 + 3
                ' + 64 = 85.
                Dim buf = New Byte(0 + 18 + signers_name.Length + signat_len - 1) {}
                Array.Copy(hdr, buf, 18)
                signers_name.CopyBytesTo(buf, 0 + 18)
                rdr.ReadBytesTo(buf, 18 + signers_name.Length, signat_len) 'Rest is the signature

                Return New DNSRec_Unknown(name, DNSUtil.DNSRecType.SIG, ttl, New ByteString(buf), comments)
            Case DNSUtil.DNSRecType.NXT
                ' NEXT DOMAIN
                If rdr.Remaining < 1 Then Return Nothing 'Need at least 1 char for name
                Dim nextDomain As DomName
                If Not rdr.TryReadDomain(nextDomain, False) Then Return Nothing 'might not be a compressed domain name, so use stricter parse method
                If rdr.Remaining < 0 Then Return Nothing 'shouldn't be possible since read domain will throw error if there are insufficient bytes
                ' The next name and all remaining bytes (the type bitmap) go into one buffer.
                Dim newBuf(nextDomain.Length + rdr.Remaining - 1) As Byte
                nextDomain.CopyBytesTo(newBuf, 0)
                rdr.ReadBytesTo(newBuf, nextDomain.Length, rdr.Remaining())
                Return New DNSRec_Unknown(name, DNSUtil.DNSRecType.NXT, ttl, New ByteString(newBuf), comments)
            Case Else
                ' Any other type keeps its data byte for byte.
                Return New DNSRec_Unknown(name, type, ttl, rdr.ReadByteString(rdr.Remaining()), comments)
        End Select

    End Function

    Friend Shared Function _FromMF(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, MFL As MasterFile.Line) As DNSRecord
        Return Nothing
    End Function

    Friend Overrides Function DataToMF() As String
        ' For example, a 3-byte record starts "\# 3 " and continues with the hex of its data, so
        ' the byte count comes before the bytes themselves.
        Return "\# " & Data.Length & " " & Data.ToHex()
    End Function

End Class

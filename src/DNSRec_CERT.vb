' Represents a CERT record whose data is a 2-byte type, a 2-byte key tag, a 1-byte algorithm and
' the certificate or CRL bytes, all kept as one byte string. MakeBinData packs these fields, and
' the read-only properties unpack them from fixed offsets 0, 2, 4 and 5. The record is built
' either from a packet reader or from master-file parts. Its master-file text is the four fields
' separated by spaces, with the certificate in Base64.
Option Strict On
Option Explicit On
Option Infer Off

Friend Class DNSRec_CERT
    Inherits DNSRec_BinData
    Sub New(name As DomName, ttl As Integer, data As Byte(), comments As String)
        MyBase.New(name, DNSUtil.DNSRecType.CERT, ttl, data, comments)
    End Sub

    Sub New(name As DomName, ttl As Integer, data As ByteString, comments As String)
        MyBase.New(name, DNSUtil.DNSRecType.CERT, ttl, data, comments)
    End Sub

    Sub New(name As DomName, ttl As Integer, dataType As CertRecDataType, keyTag As UInt16, algorithm As DnsSec.Algo, certCrl As Byte(), comments As String)
        MyBase.New(name, DNSUtil.DNSRecType.CERT, ttl, MakeBinData(dataType, keyTag, algorithm, certCrl), comments)
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_CERT(newName, newTTL, Me.Data, newComments)
    End Function

    Private Shared Function MakeBinData(dataType As CertRecDataType, keyTag As UInt16, algorithm As DnsSec.Algo, certCrl As Byte()) As Byte()
        ' The array holds 5 + certCrl.Length bytes. Type and key tag are stored high byte first,
        ' so key tag 12345 becomes &H30 then &H39.
        Dim arr(0 To 4 + certCrl.Length()) As Byte
        arr(0) = CByte((dataType.Value >> 8) And &HFF)
        arr(1) = CByte(dataType.Value And &HFF)
        arr(2) = CByte((keyTag >> 8) And &HFF)
        arr(3) = CByte(keyTag And &HFF)
        arr(4) = CByte(algorithm)
        certCrl.CopyTo(arr, 5)
        Return arr
    End Function

    Public ReadOnly Property DataType As CertRecDataType
        Get
            ' This reverses the high-byte-first packing; for example, bytes 0 and 1 give type 1.
            Return CType(CUShort(Data(0) * 256 + Data(1)), CertRecDataType)
        End Get
    End Property

    Public ReadOnly Property KeyTag As UInt16
        Get
            Return CUShort(Data(2) * 256 + Data(3))
        End Get
    End Property

    Public ReadOnly Property Algorithm As DnsSec.Algo
        Get
            Return CType(Data(4), DnsSec.Algo)
        End Get
    End Property

    Public ReadOnly Property CertCrl As Byte()
        Get
            ' A new array of Data.Length - 5 bytes is filled from offset 5. Data of exactly five
            ' bytes gives an empty array.
            Dim toR(0 To Data.Length - 6) As Byte
            Data.CopySub(5, toR, 0, Data.Length - 5)
            Return toR
        End Get
    End Property

    Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
        Return Me.DataToMF()
    End Function

    Friend Shared Function _FromRdr(name As DomName, ttl As Integer, rdr As DNSPacketReader, comments As String) As DNSRec_CERT
        If rdr.Remaining() < 5 Then Return Nothing
        ' After checking for the five fixed bytes, every remaining byte in the reader is taken as
        ' this record's data.
        Return New DNSRec_CERT(name, ttl, rdr.ReadBytes(rdr.Remaining()), comments)
    End Function

    Friend Overrides Function DataToMF() As String
        ' The algorithm is written through the enum's ToString, so a defined value appears as its
        ' name and any other as its number.
        Return Me.DataType.ToString() & " " & Me.KeyTag.ToString() & " " & Me.Algorithm.ToString() & " " & Convert.ToBase64String(Me.CertCrl)
    End Function

    Friend Shared Function _FromMF(name As DomName, ttl As Integer, MFL As MasterFile.Line) As DNSRec_CERT
        Dim tmp As String = Nothing
        Dim dataType As CertRecDataType = Nothing
        Dim algorithm As DnsSec.Algo = Nothing
        Dim cert As Byte() = Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        If Not CertRecDataType.TryParse(tmp, dataType) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        Dim keytag As UInt16 = Nothing
        If Not UInt16.TryParse(tmp, keytag) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        ' Fields must appear in order: type, key tag, algorithm, then one or more Base64 parts.
        If Not DnsSec.AlgoTryParse(tmp, algorithm) Then Return Nothing

        If Not MFL.TryGetPart(tmp) Then Return Nothing
        ' The certificate may be split over several parts, which are joined before decoding.
        ' Invalid Base64 throws, and that is turned into Nothing here.
        Dim tmp64 As String = tmp
        While MFL.TryGetPart(tmp)
            tmp64 &= tmp
        End While
        Try
            cert = Convert.FromBase64String(tmp64)
        Catch
            Return Nothing
        End Try

        Return New DNSRec_CERT(name, ttl, dataType, keytag, algorithm, cert, MFL.Comment)
    End Function


End Class

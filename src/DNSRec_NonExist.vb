''' <summary>
''' Represents a negative answer: it keeps the record type and the SOA record of the zone that
''' answered. On the wire its data is the SOA owner name followed by that SOA's own data. _FromRdr
''' reads it in that order and PackData writes it back the same way. Its hash uses only the SOA
''' name, so records that differ only in serial number hash alike.
''' </summary>
Friend Class DNSRec_NonExist
    Inherits DNSRecord

    Friend ReadOnly SOARec As DNSRec_SOA

    Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, soa As DNSRec_SOA)
        MyBase.New(name, type, ttl, "")
        SOARec = soa
    End Sub

    Friend Overrides Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord
        Return New DNSRec_NonExist(newName, Me.Type, newTTL, SOARec)
    End Function

    Friend Overrides Function DataLength() As Integer
        Throw New NotImplementedException
    End Function
    Friend Overrides Function DataToListFormat(IDNAware As Boolean) As String
        Throw New NotImplementedException
    End Function

    Protected Overrides Function DataEquals(other As DNSRecord) As Boolean
        Throw New NotImplementedException
    End Function
    Friend Overrides Function GetDataHashCode() As Integer
        Return SOARec.Name.GetHashCode() 'don't include other SOA fields so that serial no. can change
    End Function

    Friend Overrides Function GetDataCanonical() As Byte()
        Throw New NotSupportedException 'Does not have a wire format in this form
    End Function

    Friend Shared Function _FromRdr(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, rdr As DNSPacketReader) As DNSRec_NonExist
        ' The minimum is one byte for each of three names (the SOA owner name and the two names
        ' inside the SOA data) plus the SOA's five 32-bit fields, which total 20 bytes.
        If rdr.Remaining < 1 + 1 + 1 + 20 Then Return Nothing

        Dim soaName As DomName
        If Not rdr.TryReadDomain(soaName, False) Then Return Nothing
        Dim rec = DNSRec_SOA._FromRdr(soaName, ttl, rdr, "")
        If rec Is Nothing Then Return Nothing

        Return New DNSRec_NonExist(name, type, ttl, rec)
    End Function

    Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
        If Not packer.AppendDomain(SOARec.Name, False) Then Return False

        Return SOARec.PackData(packer)
    End Function

    Friend Overrides Function DataToMF() As String
        Throw New NotImplementedException
    End Function
End Class

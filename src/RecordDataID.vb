''' <summary>
''' Wraps a record as a key whose equality is TypeAndDataEquals and whose hash is GetDataHashCode,
''' so hash-based collections treat records of equal type and data as one key.
''' </summary>
Friend Class RecordDataID
    Implements IEquatable(Of RecordDataID)

    Private _Record As DNSRecord

    Friend Sub New(rec As DNSRecord)
        _Record = rec
    End Sub

    Public Overrides Function GetHashCode() As Integer
        Return _Record.GetDataHashCode()
    End Function

    Public Overloads Function Equals(other As RecordDataID) As Boolean Implements IEquatable(Of RecordDataID).Equals
        Return _Record.TypeAndDataEquals(other._Record)
    End Function
End Class

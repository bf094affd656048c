' Wraps a 16-bit certificate type number. On output, 1 to 8, 253 and 254 print as mnemonics and
' other values as plain numbers. On input, those mnemonics are accepted case-insensitively, or a
' number. Widening conversions let the structure be used in place of UInt16 and back.
Option Strict On
Option Explicit On
Option Infer Off

Friend Structure CertRecDataType
    Public Value As UInt16

    Public Shared TypeIDs() As String =
        {"", "PKIX", "SPKI", "PGP", "IPKIX", "ISPKI", "IPGP", "ACPKIX", "IACPKIX"}

    Public Overrides Function ToString() As String
        If Value >= 1 And Value < 9 Then Return TypeIDs(Value)
        If Value = 253 Then Return "URI"
        If Value = 254 Then Return "OID"
        Return Value.ToString
    End Function

    Public Shared Function TryParse(x As String, ByRef v As CertRecDataType) As Boolean
        x = x.ToUpper()
        ' The loop starts at 1, so the empty slot 0 is never matched. Unmatched text falls through
        ' to a numeric parse accepting 0 to 65535.
        For i As Integer = 1 To 8
            If x = TypeIDs(i) Then
                v = CType(i, UShort)
                Return True
            End If
        Next
        If x = "URI" Then
            v = CUShort(253)
            Return True
        End If
        If x = "OID" Then
            v = CUShort(254)
            Return True
        End If
        If [UInt16].TryParse(x, v) Then Return True
        Return False
    End Function

    Public Shared Widening Operator CType(v As CertRecDataType) As UInt16
        Return v.Value
    End Operator

    Public Shared Widening Operator CType(v As UInt16) As CertRecDataType
        Dim r As CertRecDataType
        r.Value = v
        Return r
    End Operator

End Structure

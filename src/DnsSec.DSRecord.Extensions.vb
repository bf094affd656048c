' Converts a DS digest type to a display label: the three known digests get hyphenated hash names,
' and any other value shows its raw byte number.
Imports System.Runtime.CompilerServices

Module DnsSec_DsDigest_Extensions

    <Extension()>
    Friend Function ToDisplay(dg As DnsSec.DsDigest) As String

        Select Case (dg)
            Case DnsSec.DsDigest.SHA1
                Return "SHA-1"
            Case DnsSec.DsDigest.SHA256
                Return "SHA-256"
            Case DnsSec.DsDigest.SHA384
                Return "SHA-384"
            Case Else
                Return CByte(dg).ToString()
        End Select
    End Function

End Module

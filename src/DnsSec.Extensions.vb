' Extension methods on the signing algorithm enum: one tests for DSA, and two render a value
' either as a readable label or as the mnemonic token that DnsSec.AlgoTryParse accepts back. Both
' renderers switch on the raw byte rather than on enum members, so values with no member still
' reach a branch.
Imports System.Runtime.CompilerServices

Module DnsSec_Algo_Extensions

    <Extension()>
    Friend Function IsDSA(algo As DnsSec.Algo) As Boolean
        ' Only values 3 and 6 count as DSA. Or on Booleans evaluates both comparisons, which has
        ' no side effect here.
        Return ((algo = DnsSec.Algo.DSA) Or (algo = DnsSec.Algo.DSA_NSEC3))
    End Function

    <Extension()>
    Friend Function ToDisplay(algo As DnsSec.Algo) As String
        Select Case CByte(algo)

            Case 1 ' Algo.RSAMD5
                Return "RSA/MD5"

            Case 2 ' Algo.DH
                Return "Diffie-Hellman"

            Case 3 ' Algo.DSA
                Return "DSA/SHA-1"

            Case 4 ' Algo.ECC
                Return "Elliptic Curve"

            Case 5 ' Algo.RSA
                Return "RSA/SHA-1"

            Case 6 ' Algo.DSA_NSEC3
                Return "DSA/SHA-1 NSEC3"

            Case 7 ' Algo.RSA_NSEC3
                Return "RSA/SHA-1 NSEC3"

            Case 8 ' Algo.RSASHA256
                Return "RSA/SHA-256"

            Case 10 ' Algo.RSASHA512
                Return "RSA/SHA-512"

                ' Reserved for future use
            Case 252 ' Algo.INDIRECT
                Return "Indirect"

            Case 253 ' Algo.PRIVATEDNS
                Return "Private"

            ' Values 253 and 254 share the label "Private", so this label cannot tell them apart;
            ' ToConfig keeps them distinct.
            Case 254 ' Algo.PRIVATEOID
                Return "Private"

            ' Any unlisted byte, such as 9 or 11, gives "Unknown" rather than its number.
            Case Else
                Return "Unknown"

        End Select

    End Function

    <Extension()>
    Friend Function ToConfig(algo As DnsSec.Algo) As String

        Select Case CByte(algo)

            Case 1 ' Algo.RSAMD5
                Return "RSAMD5"

            Case 2 ' Algo.DH
                Return "DH"

            Case 3 ' Algo.DSA
                Return "DSA"

            Case 4 ' Algo.ECC
                Return "ECC"

            Case 5 ' Algo.RSA
                ' Value 5 is named RSA in the enum but is written as RSASHA1, the token that
                ' AlgoTryParse maps back to 5.
                Return "RSASHA1"

            Case 6 ' Algo.DSA_NSEC3
                Return "DSA-NSEC3-SHA1"

            Case 7 ' Algo.RSA_NSEC3
                Return "RSASHA1-NSEC3-SHA1"

            Case 8 ' Algo.RSASHA256
                Return "RSASHA256"

            Case 10 ' Algo.RSASHA512
                Return "RSASHA512"

                ' Reserved for future use
            Case 252 ' Algo.INDIRECT
                Return "INDIRECT"

            Case 253 ' Algo.PRIVATEDNS
                Return "PRIVATEDNS"

            Case 254 ' Algo.PRIVATEOID
                Return "PRIVATEOID"

            Case Else
                ' For a byte with no enum member, Enum.ToString yields its decimal digits, so 9
                ' becomes "9". AlgoTryParse reads that back through its Byte.TryParse fallback, so
                ' every byte survives the round trip.
                Return algo.ToString()

        End Select

    End Function

End Module

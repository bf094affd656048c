' Static DnsSec helpers: a 16-bit key-tag checksum over raw DNSKEY RDATA, and parsing of algorithm
' mnemonics or decimal numbers into Algo. AlgoParse wraps AlgoTryParse and throws
' ArgumentException when parsing fails.
Partial Friend Class DnsSec

    Public Shared Function CalcKeyTag(dnsKeyRData As ByteString) As UInt16
        Dim sum = 0UI

        ' Bytes at even offsets are the high half of a 16-bit word and bytes at odd offsets the
        ' low half. For example, 01 02 03 sums to 0x0102 + 0x0300 = 0x0402.
        For idx = 0 To dnsKeyRData.Length - 1
            sum += CUInt(If(((idx And 1) = 1), CInt(dnsKeyRData(idx)), CInt(dnsKeyRData(idx)) << 8))
        Next

        ' Adds the carry above bit 15 back in once, so 0x12345 becomes 0x12346 and is masked to
        ' 0x2346.
        sum += ((sum >> 16) And UInt16.MaxValue)

        Return CType(sum And UInt16.MaxValue, UInt16)

    End Function

    Friend Shared Function AlgoTryParse(s As String, ByRef algo As Algo) As Boolean
        ' Matching ignores case, so "rsasha256" is accepted.
        Select Case (s.ToUpperInvariant())
            Case "RSAMD5"
                algo = DnsSec.Algo.RSAMD5
                Return True

            Case "DH"
                algo = DnsSec.Algo.DH
                Return True

            Case "DSA"
                algo = DnsSec.Algo.DSA
                Return True

            Case "ECC"
                algo = DnsSec.Algo.ECC
                Return True

            Case "RSASHA1"
                algo = DnsSec.Algo.RSA
                Return True

            Case "DSA-NSEC3-SHA1"
                algo = DnsSec.Algo.DSA_NSEC3
                Return True

            Case "RSASHA1-NSEC3-SHA1"
                algo = DnsSec.Algo.RSA_NSEC3
                Return True

            Case "RSASHA256"
                algo = DnsSec.Algo.RSASHA256
                Return True

            Case "RSASHA512"
                algo = DnsSec.Algo.RSASHA512
                Return True

                ' Reserved
            Case "INDIRECT"
                algo = DnsSec.Algo.INDIRECT
                Return True

            Case "PRIVATEDNS"
                algo = DnsSec.Algo.PRIVATEDNS
                Return True

            Case "PRIVATEOID"
                algo = DnsSec.Algo.PRIVATEOID
                Return True
            Case Else
                Dim b As Byte
                ' Any decimal 0–255 is accepted even without an enum member, so "9" yields Algo 9.
                ' "256" or "-1" returns False and leaves algo unchanged.
                If Byte.TryParse(s, b) = False Then
                    Return False
                End If

                algo = CType(b, Algo)
                Return True
        End Select
    End Function

    Friend Shared Function AlgoParse(s As String) As Algo
        Dim a As Algo
        If (AlgoTryParse(s, a) = False) Then
            Throw New ArgumentException()
        End If
        Return a
    End Function

End Class

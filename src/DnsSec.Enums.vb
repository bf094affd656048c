Partial Friend Class DnsSec

    ''' <summary>
    ''' Byte-backed, so any code 0–255 converts to Algo, including codes with no named member.
    ''' </summary>
    Friend Enum Algo As Byte
        ' https://tools.ietf.org/html/rfc4034#appendix-A.1

        ' Obsolete / Deprecated:
        RSAMD5 = 1
        DH = 2
        DSA = 3
        ECC = 4

        ' Recommended:
        RSA = 5
        DSA_NSEC3 = 6
        RSA_NSEC3 = 7
        RSASHA256 = 8
        RSASHA512 = 10 ' NOTE: 9 is not defined or implemented

        ' Reserved:
        INDIRECT = 252
        PRIVATEDNS = 253
        PRIVATEOID = 254 ' Requires OID within RDATA

    End Enum

    ''' <summary>
    ''' Code 3 has no member here, so it displays only as its number.
    ''' </summary>
    Friend Enum DsDigest As Byte
        ' https://www.ietf.org/rfc/rfc3658.txt
        ' https://www.rfc-editor.org/rfc/rfc4509.txt

        ' Obsolete
        SHA1 = 1

        ' Recommended
        SHA256 = 2
        SHA384 = 4

    End Enum
End Class

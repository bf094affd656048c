''' <summary>
''' Lists IP version choices and license kinds: unlicensed, zone-count tiers and unlimited, then
''' trial and expired states numbered 128 and above.
''' </summary>
Public Enum IPVersionEnum As Integer
    IPv4 = 0
    IPv6 = 1
    Both = 2
End Enum

Public Enum SDNSLicenseType As Byte
    NotLicensed = 0
    LicUnlim = 1
    Lic25Zones = 2
    Lic5Zones = 3
    Lic100Zones = 4
    Lic1000Zones = 5
    LicEdu25 = 6

    Trial = 128
    BetaExpired = 254
    TrialExpired = 255
End Enum

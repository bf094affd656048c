' Holds one TSIG key (owner name, HMAC algorithm and shared secret) and converts the algorithm
' between the enum, the master-file text form and the wire algorithm name. A key reaches the
' program through JSON mapping or through TryParseMF on a master-file header line, and ToMFHeader
' writes the same line back. For signing, ComputeHash gives the HMAC of the data with Secret as
' key, and SigRecLength adds the MAC size to the lengths of the key name and AlgoName.
Imports System.Security.Cryptography

''' <summary>
''' A TSIG key for update signing or AXFR signing.
''' </summary>
Friend Class TSIGKey
    Inherits JhJsonMappable

    ' Constants and outside factories

    Friend Enum Algo
        ''' <summary>
        ''' Produced by AlgoFromFile and AlgoFromId for unrecognized input; for it SigRecLength
        ''' returns 0, ComputeHash returns Nothing and AlgoName returns the root name.
        ''' </summary>
        Unknown             ' result of parsing invalid, also never semantically OK to sign
        MD5                 ' for max compatibility
        SHA1                ' for more security and compatibility, but it's broken now
        SHA256
        SHA384
        SHA512
    End Enum

    ''' <summary>
    ''' Wire identifiers returned by AlgoName and matched by AlgoFromId; MD5 uses the long form, the
    ''' others the short names.
    ''' </summary>
    Friend Shared AlgoIdMD5 As DomName = DomName.Parse("HMAC-MD5.SIG-ALG.REG.INT", True)
    Friend Shared AlgoIdSha1 As DomName = DomName.Parse("hmac-sha1", True)
    Friend Shared AlgoIdSha256 As DomName = DomName.Parse("hmac-sha256", True)
    Friend Shared AlgoIdSha384 As DomName = DomName.Parse("hmac-sha384", True)
    Friend Shared AlgoIdSha512 As DomName = DomName.Parse("hmac-sha512", True)

    ' Fields

    Friend Name As DomName
    ''' <summary>
    ''' A TSIGKey created with New starts as MD5 until something assigns Algorithm.
    ''' </summary>
    Friend Algorithm As Algo = Algo.MD5
    Friend Secret As Byte()

    ' JSON serialization

    Public Overrides Sub JsonMap(ByVal m As JhJson.Mapper)
        m.Map("Name", Name)
        ' Stored as text via AlgoToFile and AlgoFromFile, so an Unknown value is written as "?"
        ' and reads back as Unknown.
        m.MapString("Algorithm", Algorithm, Function(v As Algo) AlgoToFile(v), Function(s As String) AlgoFromFile(s))   ' serialize as text
        m.MapString("Secret", Secret, Function(v As Byte()) Convert.ToBase64String(v), Function(s As String) Convert.FromBase64String(s))
    End Sub

    ' some fields converted to other formats

    Public Property SecretBase64 As String
        Get
            Return Convert.ToBase64String(Secret)
        End Get
        Set(value As String)
            Secret = Convert.FromBase64String(value)
        End Set
    End Property

    Public Function ToMFHeader() As String
        ' Writes the three space-separated fields in the order TryParseMF reads them.
        Return Name.ToMFRecData & " " & AlgoToFile(Algorithm) & " " & SecretBase64
    End Function

    ' Master file header support

    Public Shared Function TryParseMF(s As String, ByRef k As TSIGKey) As Boolean
        ' Format: owner-fqdn alg secret
        s = s.Trim
        ' The line is split on single spaces: "key.example. HMAC-SHA256 <secret>" gives the owner,
        ' then the algorithm, then the secret; extra spaces between fields are removed by Trim.
        Dim i As Int32 = s.IndexOf(" "c)
        If i < 0 Then
            Return False
        End If
        Dim k_ As New TSIGKey
        If Not DomName.TryParseMFString(s.Substring(0, i), DomName.Root, k_.Name) Then
            Return False
        End If
        s = s.Substring(i + 1).Trim
        i = s.IndexOf(" "c)
        If i < 0 Then
            Return False
        End If
        ' AlgoFromFile upper-cases its input, so "hmac-sha256" is accepted too.
        k_.Algorithm = AlgoFromFile(s.Substring(0, i))
        If k_.Algorithm = Algo.Unknown Then
            Return False
        End If
        s = s.Substring(i + 1).Trim
        If s.Length = 0 Then
            Return False
        End If
        ' The secret runs to the next space or to the end; anything after it is ignored.
        i = s.IndexOf(" "c)
        If i < 0 Then
            i = s.Length
        End If
        ' A FormatException from invalid base64 is caught here and turned into a False result.
        Try
            k_.SecretBase64 = s.Substring(0, i)
        Catch
            Return False
        End Try
        ' k is set only on success; on any False return the caller's variable keeps its old value.
        k = k_
        Return True
    End Function

    ' helpers for signing, hashes and encryption

    Friend Function SigRecLength() As Int32
        Dim l As Int32
        Select Case Algorithm
            Case Algo.MD5
                l = 16
            Case Algo.SHA1
                l = 20
            Case Algo.SHA256
                l = 32
            Case Algo.SHA384
                l = 48
            Case Algo.SHA512
                l = 64
            Case Else
                Return 0
        End Select
        ' The MAC size per algorithm plus both name lengths and 26; for SHA256 the result is 32 +
        ' Name.Length + AlgoName().Length + 26.
        Return l + Name.Length + AlgoName.Length + 26
    End Function

    ''' <summary>
    ''' Builds a new HMAC for each call, keyed with Secret; returns Nothing for Unknown, so callers
    ''' must check the result.
    ''' </summary>
    Friend Function ComputeHash(ByVal data() As Byte) As Byte()
        Dim h As HMAC
        Select Case Algorithm
            Case Algo.MD5
                h = New HMACMD5
            Case Algo.SHA1
                h = New HMACSHA1
            Case Algo.SHA256
                h = New HMACSHA256
            Case Algo.SHA384
                h = New HMACSHA384
            Case Algo.SHA512
                h = New HMACSHA512
            Case Else
                Return Nothing
        End Select
        h.Key = Secret
        Return h.ComputeHash(data)
    End Function

    Friend Function AlgoName() As DomName
        Select Case Algorithm
            Case Algo.MD5
                Return AlgoIdMD5
            Case Algo.SHA1
                Return AlgoIdSha1
            Case Algo.SHA256
                Return AlgoIdSha256
            Case Algo.SHA384
                Return AlgoIdSha384
            Case Algo.SHA512
                Return AlgoIdSha512
            Case Else
                Return DomName.Root
        End Select
    End Function

    Friend Shared Function AlgoFromId(id As DomName) As Algo
        Select Case id
            Case AlgoIdMD5
                Return Algo.MD5
            Case AlgoIdSha1
                Return Algo.SHA1
            Case AlgoIdSha256
                Return Algo.SHA256
            Case AlgoIdSha384
                Return Algo.SHA384
            Case AlgoIdSha512
                Return Algo.SHA512
            Case Else
                Return Algo.Unknown
        End Select
    End Function

    Friend Shared Function AlgoToFile(ag As Algo) As String
        Select Case ag
            Case Algo.MD5
                Return "HMAC-MD5"
            Case Algo.SHA1
                Return "HMAC-SHA1"
            Case Algo.SHA256
                Return "HMAC-SHA256"
            Case Algo.SHA384
                Return "HMAC-SHA384"
            Case Algo.SHA512
                Return "HMAC-SHA512"
            Case Else
                Return "?"
        End Select
    End Function

    Friend Shared Function AlgoFromFile(s As String) As Algo
        ' Matching is case-insensitive and is the inverse of AlgoToFile; "?" and any other text
        ' give Unknown.
        Select Case s.ToUpper
            Case "HMAC-MD5"
                Return Algo.MD5
            Case "HMAC-SHA1"
                Return Algo.SHA1
            Case "HMAC-SHA256"
                Return Algo.SHA256
            Case "HMAC-SHA384"
                Return Algo.SHA384
            Case "HMAC-SHA512"
                Return Algo.SHA512
            Case Else
                Return Algo.Unknown
        End Select
    End Function

End Class

' Defines the abstract DNS resource record with its owner name, type, TTL and comments, and the
' operations every concrete type must supply. Two factories pick the concrete class by record
' type: FromRdr for wire data and FromMF for master-file text. ToMF writes one master-file line
' from the shared fields and the type's DataToMF. DNSRec_BinData is the base for types whose data
' is a single byte string. It implements length, equality, canonical bytes and packing directly
' from that string.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>represents a DNS resource record</summary>
Friend MustInherit Class DNSRecord

  ''' <summary>record owner name</summary>
  Friend ReadOnly Name As DomName

  ''' <summary>record type</summary>
  Friend ReadOnly Type As DNSUtil.DNSRecType

  ''' <summary>record time-to-live</summary>
  Friend ReadOnly TTL As Integer

  ''' <summary>trailing comments</summary>
  Friend ReadOnly Comments As String

  'ro-flag ( reserved for use during upgrade from the old crufty database model )
  Friend RoRo As Byte


  'length of record data
  Friend MustOverride Function DataLength() As Integer

  ''' <summary>
  ''' Produces the data text used by LogString. The flag is passed on to any name formatting, as the
  ''' A6 prefix name shows.
  ''' </summary>
  Friend MustOverride Function DataToListFormat(IDNAware As Boolean) As String

  ''' <summary>
  ''' GetDataHashCode hashes these bytes.
  ''' </summary>
  Friend MustOverride Function GetDataCanonical() As Byte()

  'return a clone of this record, but with different name and ttl
  Friend MustOverride Function Clone(newName As DomName, newTTL As Integer, newComments As String) As DNSRecord

  'check if type-specific data is the same. name and ttl not checked.
  Protected MustOverride Function DataEquals(other As DNSRecord) As Boolean

  'pack rdata into a packet
  Friend MustOverride Function PackData(packer As IDNSDataPacker) As Boolean

  'get record data as a string, for use in a master file
  Friend MustOverride Function DataToMF() As String

  ''' <summary>
  ''' Subclasses pass their own type here. The fields are read-only afterwards, so a record with
  ''' another name, TTL or comments is obtained through Clone.
  ''' </summary>
  Protected Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, comments As String)
    Me.Name = name
    Me.Type = type
    Me.TTL = ttl
    Me.Comments = comments
  End Sub

  ''' <summary>Return a clone of this record, but with different name and/or ttl (comments are not changed)</summary>
  Friend Function Clone(newName As DomName, newTTL As Integer) As DNSRecord
    Return Clone(newName, newTTL, Me.Comments)
  End Function

  ''' <summary>Return a clone of this record, but with a different name (comments are not changed)</summary>
  Friend Function Clone(newName As DomName) As DNSRecord
    Return Clone(newName, Me.TTL, Me.Comments)
  End Function

  'check if record types and data are identical. owner name and ttl are not checked.
  Friend Function TypeAndDataEquals(other As DNSRecord) As Boolean
    ' Comparing types first means DataEquals is reached only for two records of the same type.
    If Me.Type <> other.Type Then Return False
    Return Me.DataEquals(other)
  End Function

  'hashcode for type+data
  Friend Overridable Function GetDataHashCode() As Integer
    ' Only the data bytes are hashed, not the type, owner name or TTL. Name and TTL are ignored
    ' just as in TypeAndDataEquals, and records of different types with identical data share a
    ' hash.
    Return GetDataCanonical().GetHashCodeJH()
  End Function

  Public ReadOnly Property LogString(IDNNative As Boolean) As String
    Get
      ' The text is the type name, "-record for", the owner name, " = " and the data text. One
      ' flag controls both name and data formatting.
      Return DNSUtil.RecTypeName(Type) & "-record for " & Name.ToString(IDNNative) & " = " & DataToListFormat(IDNNative)
    End Get
  End Property

  ''' <summary>
  ''' Types with the same data layout share one class and receive the type as an argument. Any type
  ''' not listed goes to DNSRec_Unknown. A factory may return Nothing, as the A, AAAA, A6 and CERT
  ''' ones do when too few bytes remain.
  ''' </summary>
  Friend Shared Function FromRdr(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, rdr As DNSPacketReader, Optional comments As String = "") As DNSRecord
    Select Case type
      Case DNSUtil.DNSRecType.A : Return DNSRec_A._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.AAAA : Return DNSRec_AAAA._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.NS, DNSUtil.DNSRecType.MD, DNSUtil.DNSRecType.MF, DNSUtil.DNSRecType.CNAME, DNSUtil.DNSRecType.MB, DNSUtil.DNSRecType.MG, DNSUtil.DNSRecType.MR, DNSUtil.DNSRecType.PTR, DNSUtil.DNSRecType.DNAME : Return DNSRec_like_NS._FromRdr(name, type, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.MX, DNSUtil.DNSRecType.AFSDB, DNSUtil.DNSRecType.RT : Return DNSRec_like_MX._FromRdr(name, type, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.HINFO, DNSUtil.DNSRecType.TXT, DNSUtil.DNSRecType.X25, DNSUtil.DNSRecType.ISDN, DNSUtil.DNSRecType.SPF : Return DNSRec_like_TXT._FromRdr(name, type, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.SOA : Return DNSRec_SOA._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.MINFO, DNSUtil.DNSRecType.RP : Return DNSRec_like_RP._FromRdr(name, type, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.NSAP : Return DNSRec_NSAP._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.LOC : Return DNSRec_LOC._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.SRV : Return DNSRec_SRV._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.ATMA : Return DNSRec_ATMA._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.A6 : Return DNSRec_A6._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.NAPTR : Return DNSRec_NAPTR._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.DNSKEY : Return DNSRec_DNSKEY._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.RRSIG : Return DNSRec_RRSIG._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.NSEC : Return DNSRec_NSEC._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.DS, DNSUtil.DNSRecType.DLV : Return DNSRec_like_DS._FromRdr(name, type, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.NSEC3 : Return DNSRec_NSEC3._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.NSEC3PARAM : Return DNSRec_NSEC3PARAM._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.DHCID : Return DNSRec_DHCID._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.CERT : Return DNSRec_CERT._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.TLSA : Return DNSRec_TLSA._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.ALIAS : Return DNSRec_ALIAS._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.CAA : Return DNSRec_CAA._FromRdr(name, ttl, rdr, comments)
      Case DNSUtil.DNSRecType.SVCB, DNSUtil.DNSRecType.HTTPS : Return DNSRec_Like_SVCB._FromRdr(name, type, ttl, rdr, comments)
      Case Else : Return DNSRec_Unknown._FromRdr(name, type, ttl, rdr, comments)
    End Select
  End Function

  ''' <summary>
  ''' Name, TTL, type and data are separated by tabs, and no line end is added. When the TTL equals
  ''' DefaultTTL its column is left empty, but the tab is still written to keep the columns in
  ''' place. For example, TTL 3600 under a default of 3600 gives the name, two tabs, the type, a tab
  ''' and the data.
  ''' </summary>
  Friend Sub ToMF(ZoneName As DomName, DefaultTTL As Integer, ByVal ToSB As System.Text.StringBuilder)
    ToSB.Append(Name.ToMFRecName(ZoneName))
    ToSB.Append(vbTab)
    If Me.TTL <> DefaultTTL Then ToSB.Append(Me.TTL)
    ToSB.Append(vbTab)
    ToSB.Append(DNSUtil.RecTypeName(Me.Type))
    ToSB.Append(vbTab)
    ToSB.Append(Me.DataToMF())
    ' A comment is appended after " ;" only when one exists.
    If Me.Comments.Length > 0 Then
      ToSB.Append(" ;")
      ToSB.Append(Me.Comments)
    End If
  End Sub

  Public Shared Function TryFromMF(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, MFL As MasterFile.Line, origin As DomName, ByRef rec As DNSRecord) As Boolean
    ' Success means only that the factory returned something other than Nothing. rec is assigned
    ' in both cases.
    rec = FromMF(name, type, ttl, MFL, origin)
    Return rec IsNot Nothing
  End Function

  ''' <summary>
  ''' The origin goes only to factories that accept it; the A6 factory uses it to parse a relative
  ''' prefix name.
  ''' </summary>
  Public Shared Function FromMF(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, MFL As MasterFile.Line, origin As DomName) As DNSRecord
    Select Case type
      Case DNSUtil.DNSRecType.A : Return DNSRec_A._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.AAAA : Return DNSRec_AAAA._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.NS, DNSUtil.DNSRecType.MD, DNSUtil.DNSRecType.MF, DNSUtil.DNSRecType.CNAME, DNSUtil.DNSRecType.MB, DNSUtil.DNSRecType.MG, DNSUtil.DNSRecType.MR, DNSUtil.DNSRecType.PTR, DNSUtil.DNSRecType.DNAME : Return DNSRec_like_NS._FromMF(name, type, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.MX, DNSUtil.DNSRecType.AFSDB, DNSUtil.DNSRecType.RT : Return DNSRec_like_MX._FromMF(name, type, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.HINFO, DNSUtil.DNSRecType.TXT, DNSUtil.DNSRecType.X25, DNSUtil.DNSRecType.ISDN, DNSUtil.DNSRecType.SPF : Return DNSRec_like_TXT._FromMF(name, type, ttl, MFL)
      Case DNSUtil.DNSRecType.SOA : Return DNSRec_SOA._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.MINFO, DNSUtil.DNSRecType.RP : Return DNSRec_like_RP._FromMF(name, type, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.NSAP : Return DNSRec_NSAP._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.LOC : Return DNSRec_LOC._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.SRV : Return DNSRec_SRV._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.ATMA : Return DNSRec_ATMA._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.A6 : Return DNSRec_A6._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.NAPTR : Return DNSRec_NAPTR._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.DNSKEY : Return DNSRec_DNSKEY._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.RRSIG : Return DNSRec_RRSIG._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.NSEC : Return DNSRec_NSEC._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.DS, DNSUtil.DNSRecType.DLV : Return DNSRec_like_DS._FromMF(name, type, ttl, MFL)
      Case DNSUtil.DNSRecType.NSEC3 : Return DNSRec_NSEC3._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.NSEC3PARAM : Return DNSRec_NSEC3PARAM._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.DHCID : Return DNSRec_DHCID._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.CERT : Return DNSRec_CERT._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.TLSA : Return DNSRec_TLSA._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.ALIAS : Return DNSRec_ALIAS._FromMF(name, ttl, MFL, origin)
      Case DNSUtil.DNSRecType.CAA : Return DNSRec_CAA._FromMF(name, ttl, MFL)
      Case DNSUtil.DNSRecType.SVCB, DNSUtil.DNSRecType.HTTPS : Return DNSRec_Like_SVCB._FromMF(name, type, ttl, MFL, origin)
      Case Else : Return DNSRec_Unknown._FromMF(name, type, ttl, MFL)
    End Select
  End Function

  Friend Function RRSetID() As DNSRRSetID
    Dim ret As DNSRRSetID
    ret.Name = Me.Name
    ret.Type = Me.Type
    ' An RRSIG set is also keyed by the type it covers, so signatures over different types form
    ' separate sets. For other types, Covers keeps its default value.
    If Me.Type = DNSUtil.DNSRecType.RRSIG Then
      ret.Covers = CType(Me, DNSRec_RRSIG).Data_TypeCovered
    End If
    Return ret
  End Function

End Class

''' <summary>
''' Equality and length are NotOverridable here, so every record type derived from this class
''' compares by its stored byte string.
''' </summary>
Friend MustInherit Class DNSRec_BinData
  Inherits DNSRecord
  Friend ReadOnly Data As ByteString

  Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, data As Byte(), comments As String)
    MyBase.New(name, type, ttl, comments)
    ' A byte array is wrapped in a new ByteString, while the other overload stores the given
    ' ByteString as it is.
    Me.Data = New ByteString(data)
  End Sub

  Sub New(name As DomName, type As DNSUtil.DNSRecType, ttl As Integer, data As ByteString, comments As String)
    MyBase.New(name, type, ttl, comments)
    Me.Data = data
  End Sub

  Friend NotOverridable Overrides Function DataLength() As Integer
    Return Me.Data.Length
  End Function

  Protected NotOverridable Overrides Function DataEquals(other As DNSRecord) As Boolean
    ' The DirectCast expects other to be a DNSRec_BinData. TypeAndDataEquals only calls this after
    ' matching types.
    Return Me.Data = DirectCast(other, DNSRec_BinData).Data
  End Function

  Friend Overrides Function GetDataCanonical() As Byte()
    ' The default canonical form is the stored bytes unchanged, and a derived type may override
    ' it.
    Return Me.Data.ToBytes()
  End Function

  Friend Overrides Function PackData(packer As IDNSDataPacker) As Boolean
    ' The packer's result is returned as it is, so a False from AppendByteString reaches the
    ' caller.
    Return packer.AppendByteString(Me.Data)
  End Function

End Class

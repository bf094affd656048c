' Extends a TSIG key with dynamic-update rights, an update mode plus a domain list, and maps these
' together with the key's name, algorithm and secret to JSON.
Option Explicit On

Class TSIGKeyUpdate
  Inherits TSIGKey
  'voor DDNS:
  Friend Domains As New List(Of DomName)
  Friend AllowUpdate As UpdateType
  ''' <summary>
  ''' "List" and "ListSub" are the stored texts for DomOnly and DomAndSubs, so they must not change
  ''' or saved keys stop matching.
  ''' </summary>
  Friend Shared UpdateTypeMap As New JhJson.EnumMap(Of UpdateType) From {
    {UpdateType.Any, "Any"},
    {UpdateType.DomAndSubs, "ListSub"},
    {UpdateType.DomOnly, "List"}
  }

  Friend Enum UpdateType
    Any = 1 'mag alle records toevoegen
    DomAndSubs = 2 'mag records toevoegen onder bepaalde domeinen
    DomOnly = 3 'mag records toevoegen op bepaalde domein(en) (vnl. voor wildcard SSL certs)
  End Enum
  ''' <summary>
  ''' DomOnly needs an exact match with a listed domain, and DomAndSubs accepts a name whose
  ''' EndsWith check passes for any listed domain; an empty list, or an AllowUpdate value outside
  ''' the enum, yields False.
  ''' </summary>
  Friend Function MayUpdateName(name As DomName) As Boolean
    Select Case AllowUpdate
      Case UpdateType.Any : Return True
      Case UpdateType.DomOnly
        For Each dom In Domains
          If dom = name Then Return True
        Next
      Case UpdateType.DomAndSubs
        For Each dom In Domains
          If name.EndsWith(dom) Then Return True
        Next
    End Select
    Return False
  End Function

  Public Overrides Sub JsonMap(m As JhJson.Mapper)
    m.Map("KeyName", Name)
    m.MapString(Of TSIGKey.Algo)("Algorithm", Algorithm, Function(a) TSIGKey.AlgoToFile(a), Function(s) TSIGKey.AlgoFromFile(s))
    m.MapString(Of Byte())("Secret", Secret, Function(v) Convert.ToBase64String(v), Function(s) Convert.FromBase64String(s))
    m.MapEnum(Of UpdateType)("Update", AllowUpdate, UpdateTypeMap)
    m.MapStringArray(Of List(Of DomName))("Domains", Domains, Function(lst) lst.Select(Function(d) d.ToString(False)), Function(arr) arr.Select(Function(a0) DomName.Parse(a0, True)).ToList, Function(lst) False, Function() New List(Of DomName))
  End Sub
End Class

''' <summary>
''' Holds IP address ranges as an editable list and answers whether an address falls in any of them;
''' IPACL adds an any/none/some match state on top for access checks. IPRange is one entry: either a
''' subnet (an address plus a mask size) or an explicit first-to-last span, marked by mask size 255.
''' It is built from text such as "a/n", "a-b" or a bare address. For lookups, IPRangeList splits
''' its entries by address family into two RangeList tables of raw address values, sorts and merges
''' them, then binary-searches them; any change to the list drops those tables so the next lookup
''' rebuilds them. Entries round-trip through space-separated text and JhJson arrays, and IPACL also
''' reads and writes XML elements. MyIPAddress is the shared base of the IPv4 and IPv6 address
''' types, converting from framework addresses and ordering every IPv4 value before every IPv6
''' value.
''' </summary>
Class IPRangeList
	Implements IList(Of IPRange)
	Private Items As New List(Of IPRange)

	''' <summary>
	''' Lookup tables built lazily by Contains(MyIPAddress); every member that changes Items sets
	''' both back to Nothing, so the next lookup rebuilds them from the current entries.
	''' </summary>
	Private IPv4Ranges As RangeList(Of UInt32)
	Private IPv6Ranges As RangeList(Of UInt128)

	Public Function ToIPACL() As IPACL
		' The new ACL takes this very list object, not a copy, so later changes here show through
		' it; an empty list gives State None instead of Some.
		Return New IPACL With {.Items = Me, .State = If(Items.Count = 0, IPACL.StateEnum.None, IPACL.StateEnum.Some)}
	End Function

	Public Default Property Item(index As Integer) As IPRange Implements IList(Of IPRange).Item
		Get
			Return Items(index)
		End Get
		Set
			' Clearing the cached tables before the assignment makes the next Contains rebuild
			' them with the new entry.
			IPv4Ranges = Nothing
			IPv6Ranges = Nothing
			Items(index) = Value
		End Set
	End Property

	Public ReadOnly Property Count() As Integer Implements ICollection(Of IPRange).Count
		Get
			Return Items.Count
		End Get
	End Property

	Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of IPRange).IsReadOnly
		Get
			Return False
		End Get
	End Property

	Public Function Serialize() As JhJson.Array
		Return (From itm In Items Select New JhJson.String(itm.ToString)).ToJhJsonArray
	End Function

	Public Shared Function DeSerialize(v As JhJson.Array) As IPRangeList
		Dim l As New IPRangeList
		' Each array element must be a JhJson.String holding text IPRange.Parse accepts; otherwise
		' the cast or the parse throws and no list is returned. The new instance starts with no
		' cached tables, so replacing Items directly needs no reset.
		l.Items = New List(Of IPRange)(From x In v Select IPRange.Parse(DirectCast(x, JhJson.String).Value))
		Return l
	End Function

	Public Sub Clear() Implements ICollection(Of IPRange).Clear
		IPv4Ranges = Nothing
		IPv6Ranges = Nothing
		Items = New List(Of IPRange)
	End Sub

	Public Sub Add(item As IPRange) Implements ICollection(Of IPRange).Add
		IPv4Ranges = Nothing
		IPv6Ranges = Nothing
		' A mask size of 0 would span a whole address family and is refused here; IPACL.Add
		' catches that case first and turns it into State All instead.
		If item.MaskSize < 1 Then
			Throw New ArgumentException("Invalid IP range mask size")
		End If
		Items.Add(item)
	End Sub

	Public Sub Add(ip As MyIPAddress, subNetSize As Byte)
		Add(New IPRange(ip, subNetSize))
	End Sub

	Public Sub Add(ip As MyIPAddress)
		' A bare address becomes a full-length subnet, so ContainsSpecific can later find it by
		' its mask size.
		If ip.IsIPv4 Then Add(New IPRange(ip, 32)) Else Add(New IPRange(ip, 128))
	End Sub

	Public Sub Add(ip As Net.IPAddress)
		Add(MyIPAddress.FromIPAddress(ip))
	End Sub

	Public Function Contains(ip As MyIPAddress) As Boolean
		' Both tables are built or cleared together, so testing IPv4Ranges alone tells whether the
		' cache is current.
		If Items.Count = 0 Then Return False
		If IPv4Ranges Is Nothing Then
			IPv4Ranges = New RangeList(Of UInteger)
			IPv6Ranges = New RangeList(Of UInt128)
			For Each ipr In Items
				If ipr.FirstIP.IsIPv4 Then
					' Entries are sorted by the family of FirstIP; the casts assume LastIP has the
					' same family, which TryParse enforces for from-to text.
					IPv4Ranges.Add(DirectCast(ipr.FirstIP, MyIPv4).Data, DirectCast(ipr.LastIP, MyIPv4).Data)
				Else
					IPv6Ranges.Add(DirectCast(ipr.FirstIP, MyIPv6).Data, DirectCast(ipr.LastIP, MyIPv6).Data)
				End If
			Next
			' Merging overlapping spans leaves disjoint, ascending ranges, which the binary search
			' in RangeList.Contains requires.
			IPv4Ranges.SortAndMerge()
			IPv6Ranges.SortAndMerge()
		End If
		If ip.IsIPv4 Then Return IPv4Ranges.Contains(DirectCast(ip, MyIPv4).Data)
		Return IPv6Ranges.Contains(DirectCast(ip, MyIPv6).Data)
	End Function

	''' <summary>
	''' Matches only an entry whose MaskSize equals the address's BitSize and whose FirstIP is the
	''' address. A one-address span built from two addresses carries mask size 255, so it is not
	''' found here even though Contains would match it.
	''' </summary>
	Public Function ContainsSpecific(ip As MyIPAddress) As Boolean
		Dim sn As Byte = ip.BitSize
		For Each itm In Items
			If itm.MaskSize = sn AndAlso itm.FirstIP = ip Then Return True
		Next
		Return False
	End Function

	Public Overrides Function ToString() As String
		Dim sb As New Text.StringBuilder
		For Each itm In Items
			If sb.Length > 0 Then sb.Append(" "c)
			sb.Append(itm.ToString)
		Next
		Return sb.ToString
	End Function

	Public Sub AddFromString(s As String)
		IPv4Ranges = Nothing
		IPv6Ranges = Nothing
		Dim ipsn As IPRange
		s = s.Trim
		While s.Length > 0
			Dim pos As Integer = s.IndexOf(" "c)
			If pos < 0 Then pos = s.Length
			Dim cs As String = s.Substring(0, pos)
			s = s.Substring(pos).Trim
			If IPRange.TryParse(cs, ipsn) Then
				' Parsed entries go straight into Items rather than through Add.
				Items.Add(ipsn)
			End If
		End While
	End Sub

	Friend Shared Function FromString(s As String) As IPRangeList
		Dim l As New IPRangeList
		l.AddFromString(s)
		Return l
	End Function

	Public Function IndexOf(item As IPRange) As Integer Implements IList(Of IPRange).IndexOf
		Return Items.IndexOf(item)
	End Function

	Public Sub Insert(index As Integer, item As IPRange) Implements IList(Of IPRange).Insert
		IPv4Ranges = Nothing
		IPv6Ranges = Nothing
		Items.Insert(index, item)
	End Sub

	Public Sub RemoveAt(index As Integer) Implements IList(Of IPRange).RemoveAt
		IPv4Ranges = Nothing
		IPv6Ranges = Nothing
		Items.RemoveAt(index)
	End Sub

	''' <summary>
	''' Looks up an IPRange object in Items with the list's default equality, unlike
	''' Contains(MyIPAddress), which tests address membership.
	''' </summary>
	Public Function Contains(item As IPRange) As Boolean Implements ICollection(Of IPRange).Contains
		Return Items.Contains(item)
	End Function

	Public Sub CopyTo(array() As IPRange, arrayIndex As Integer) Implements ICollection(Of IPRange).CopyTo
		Items.CopyTo(array, arrayIndex)
	End Sub

	Public Function Remove(item As IPRange) As Boolean Implements ICollection(Of IPRange).Remove
		IPv4Ranges = Nothing
		IPv6Ranges = Nothing
		Return Items.Remove(item)
	End Function

	Public Function GetEnumerator() As IEnumerator(Of IPRange) Implements IEnumerable(Of IPRange).GetEnumerator
		Return Items.GetEnumerator
	End Function

	Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return Items.GetEnumerator
	End Function
End Class

''' <summary>
''' State decides the answer before Items is consulted: All matches every address, None matches
''' nothing, and Some defers to the range list.
''' </summary>
Class IPACL
	Inherits JhJsonMappable

	Friend Enum StateEnum
		None = 0
		Some
		All
	End Enum

	Friend Items As New IPRangeList
	Friend State As StateEnum = StateEnum.Some

	Public Overrides Sub JsonMap(m As JhJson.Mapper)
		If m.DeSerialize Then
			' The "Match" value is compared case-insensitively, so "ANY", "Any" and "any" all give
			' State All; any other value throws.
			Select Case m.obj.GetString("Match").ToLower
				Case "any" : State = StateEnum.All
				Case "none" : State = StateEnum.None
				Case "some" : State = StateEnum.Some
				Case Else : Throw New Exception("Invalid match value")
			End Select
			' "Items" is optional; without it the list created at construction stays in place.
			If m.obj.Members.ContainsKey("Items") Then
				Items = IPRangeList.DeSerialize(m.obj.GetArray("Items"))
			End If
		Else
			Select Case State
				Case StateEnum.All : m.obj.Add("Match", "Any")
				Case StateEnum.None : m.obj.Add("Match", "None")
				' Some with no entries is written as "None", since it matches nothing either way;
				' reading it back yields State None.
				Case StateEnum.Some : m.obj.Add("Match", If(Items.Count = 0, "None", "Some"))
			End Select
			If Items.Count > 0 Then
				m.obj.Add("Items", Items.Serialize)
			End If
		End If
	End Sub

	Public Sub Clear()
		Items = New IPRangeList
		State = StateEnum.Some
	End Sub

	Public ReadOnly Property AllIn() As Boolean
		Get
			Return State = StateEnum.All
		End Get
	End Property

	Public ReadOnly Property None() As Boolean
		Get
			Select Case State
				Case StateEnum.None : Return True
				Case StateEnum.All : Return False
				' Some with an empty list matches nothing, so it also counts as None.
				Case Else : Return Items.Count = 0
			End Select
		End Get
	End Property

	Public Sub Add(item As IPRange)
		' A mask size of 0 covers every address, so it switches the ACL to All and is not stored;
		' any existing entries are kept but no longer consulted.
		If item.MaskSize = 0 Then
			State = StateEnum.All
		Else
			Items.Add(item)
		End If
	End Sub

	Public Sub Add(ip As MyIPAddress, subNetSize As Byte)
		Add(New IPRange(ip, subNetSize))
	End Sub

	Public Sub Add(ip As MyIPAddress)
		If ip.IsIPv4 Then Add(New IPRange(ip, 32)) Else Add(New IPRange(ip, 128))
	End Sub

	Public Sub Add(ip As Net.IPAddress)
		Add(MyIPAddress.FromIPAddress(ip))
	End Sub

	Public Function Contains(ip As MyIPAddress) As Boolean
		Select Case State
			Case StateEnum.All : Return True
			' The IPRangeList lookup uses its cached sorted tables, so repeated checks stay
			' logarithmic in the number of merged ranges.
			Case StateEnum.Some : Return Items.Contains(ip)
			Case Else : Return False
		End Select
	End Function

	''' <summary>
	''' Scans the entries directly and ignores State, so an ACL in State All still returns False
	''' here unless the exact address is listed.
	''' </summary>
	Public Function ContainsSpecific(ip As MyIPAddress) As Boolean
		Dim sn As Byte = ip.BitSize
		For Each itm In Items
			If itm.MaskSize = sn AndAlso itm.FirstIP = ip Then Return True
		Next
		Return False
	End Function

	Public Overrides Function ToString() As String
		Dim sb As New System.Text.StringBuilder
		Select Case State
			Case StateEnum.All : sb.Append("*")
			Case StateEnum.None : sb.Append("!")
			Case StateEnum.Some : If Items.Count = 0 Then sb.Append("!")
		End Select
		For Each itm In Items
			If sb.Length > 0 Then sb.Append(" "c)
			sb.Append(itm.ToString)
		Next
		Return sb.ToString
	End Function

	Public Sub AddFromString(s As String)
		s = s.Trim
		While s.Length > 0
			Dim pos As Integer = s.IndexOf(" "c)
			If pos < 0 Then pos = s.Length
			Dim cs As String = s.Substring(0, pos)
			s = s.Substring(pos).Trim
			' "*" and "!" set State as they are met, so the last marker in the text wins. Neither
			' parses as an address, so TryParse below then skips them.
			If cs = "*" Then State = StateEnum.All
			If cs = "!" Then State = StateEnum.None
			Dim ipsn As IPRange
			If IPRange.TryParse(cs, ipsn) Then
				' Going through Add means a "/0" token also switches the ACL to All.
				Add(ipsn)
			End If
		End While
	End Sub

	Friend Shared Function FromString(s As String) As IPACL
		Dim acl As New IPACL
		acl.AddFromString(s)
		Return acl
	End Function

	Friend Sub SaveToXML(elem As Xml.XmlElement)
		Select Case State
			Case StateEnum.All : JHXML.SetAttrBool(elem, "all", True)
			Case StateEnum.None : JHXML.SetAttrBool(elem, "none", True)
			' Some with no entries is saved as none so that FromXML restores an ACL that matches
			' nothing.
			Case StateEnum.Some : If Items.Count = 0 Then JHXML.SetAttrBool(elem, "none", True)
		End Select
		For Each itm In Items
			' A one-address entry is written as an ip element first, whether it came from a full
			' mask or from a two-address span.
			If itm.IsSingleIP Then
				JHXML.CreateChildElement(elem, "ip").InnerText = itm.FirstIP.ToString
			ElseIf itm.IsRange Then
				Dim e = JHXML.CreateChildElement(elem, "range")
				e.SetAttribute("from", itm.FirstIP.ToString)
				e.SetAttribute("to", itm.LastIP.ToString)
			Else
				Dim e = JHXML.CreateChildElement(elem, "subnet")
				e.SetAttribute("ip", itm.FirstIP.ToString)
				JHXML.SetAttrInt(e, "masksize", itm.MaskSize)
			End If
		Next
	End Sub

	Friend Shared Function FromXML(elem As Xml.XmlElement) As IPACL
		Dim l As New IPACL
		If elem Is Nothing Then Return l
		For Each c In elem.ChildNodes
			If TypeOf c Is Xml.XmlElement Then
				Dim e = DirectCast(c, Xml.XmlElement)
				' An entry whose address does not parse is skipped.
				Try
					Select Case e.Name
						Case "ip" : l.Add(New IPRange(MyIPAddress.Parse(e.InnerText)))
						Case "range" : l.Add(New IPRange(MyIPAddress.Parse(e.GetAttribute("from")), MyIPAddress.Parse(e.GetAttribute("to"))))
						' A masksize of 0 reaches Add and switches State to All. A value outside
						' the Byte range makes CByte throw, and one larger than the address's
						' BitSize makes the IPRange constructor throw; the Catch below swallows
						' both.
						Case "subnet" : l.Add(New IPRange(MyIPAddress.Parse(e.GetAttribute("ip")), CByte(JHXML.GetAttrInt(e, "masksize", 0))))
					End Select
				Catch
				End Try
			End If
		Next
		' The attributes are read after the children, so they override any All set by a /0 subnet;
		' when both are present, none is applied last and wins.
		If JHXML.GetAttrBool(elem, "all", False) Then l.State = StateEnum.All
		If JHXML.GetAttrBool(elem, "none", False) Then l.State = StateEnum.None
		Return l
	End Function
End Class

''' <summary>
''' Stores the bounds inclusively with FirstIP not after LastIP. MaskSize is either a subnet prefix
''' length or 255 for an explicit span.
''' </summary>
Friend Class IPRange
	Implements IComparable(Of IPRange)

	Friend ReadOnly FirstIP As MyIPAddress
	Friend ReadOnly LastIP As MyIPAddress
	Friend ReadOnly MaskSize As Byte

	Public Function IsSingleIP() As Boolean
		Return FirstIP = LastIP
	End Function

	Public Function IsRange() As Boolean
		Return MaskSize = &HFF
	End Function

	Public Sub New(IP As MyIPAddress)
		FirstIP = IP
		LastIP = IP
		MaskSize = IP.BitSize
	End Sub

	Public Sub New(FirstIP As MyIPAddress, MaskSize As Byte)
		' The address is first masked by MaskFirst and MaskLast, so the stored bounds come from
		' the mask rather than from the exact address given.
		If MaskSize < 0 Or MaskSize > FirstIP.BitSize Then Throw New ArgumentException("Invalid mask size")
		Me.FirstIP = FirstIP.MaskFirst(MaskSize)
		Me.LastIP = FirstIP.MaskLast(MaskSize)
		Me.MaskSize = MaskSize
	End Sub

	Public Sub New(FirstIP As Net.IPAddress, MaskSize As Byte)
		Me.New(MyIPAddress.FromIPAddress(FirstIP), MaskSize)
	End Sub

	Public Sub New(FirstIP As MyIPAddress, LastIP As MyIPAddress)
		Me.FirstIP = FirstIP
		Me.LastIP = LastIP
		' The value 255 lies above any prefix length the mask constructor accepts, so IsRange and
		' ToString can tell a span from a subnet.
		Me.MaskSize = &HFF
	End Sub

	Public Overrides Function ToString() As String
		If MaskSize < &HFF Then
			' A full-length mask means a single address, which prints without a suffix.
			If MaskSize = FirstIP.BitSize Then
				Return FirstIP.ToString
			Else
				Return FirstIP.ToString & "/" & MaskSize
			End If
		Else
			If FirstIP = LastIP Then
				Return FirstIP.ToString
			Else
				Return FirstIP.ToString & "-" & LastIP.ToString
			End If
		End If
	End Function

	Public Function Contains(IP As MyIPAddress) As Boolean
		' Both bounds are inclusive: an address equal to FirstIP or LastIP is contained.
		If FirstIP.CompareTo(IP) > 0 Then Return False
		Return LastIP.CompareTo(IP) >= 0
	End Function

	Public Shared Function TryParse(s As String, ByRef ipsn As IPRange) As Boolean
		Dim pos As Integer = s.IndexOf("/")
		' "/" is tried before "-", and pos > 0 means a separator at the start of the text is not
		' taken as one. On failure ipsn is left as it was.
		If pos > 0 Then
			Dim ip As MyIPAddress
			Dim sn As Byte
			If Not MyIPAddress.TryParse(s.Substring(0, pos), ip) Then Return False
			If Not Byte.TryParse(s.Substring(pos + 1), sn) Then Return False
			' A mask longer than the address allows is rejected here, so the constructor below
			' cannot throw for that reason.
			If sn > ip.BitSize Then Return False
			ipsn = New IPRange(ip, sn)
			Return True
		End If
		pos = s.IndexOf("-")
		If pos > 0 Then
			Dim ip1, ip2 As MyIPAddress
			If Not MyIPAddress.TryParse(s.Substring(0, pos), ip1) Then Return False
			If Not MyIPAddress.TryParse(s.Substring(pos + 1), ip2) Then Return False
			If ip1.AddressFamily <> ip2.AddressFamily Then Return False
			If ip1.CompareTo(ip2) > 0 Then Return False
			ipsn = New IPRange(ip1, ip2)
			Return True
		End If
		Dim singleIP As MyIPAddress
		If Not MyIPAddress.TryParse(s, singleIP) Then Return False
		ipsn = New IPRange(singleIP)
		Return True
	End Function

	Public Shared Function Parse(s As String) As IPRange
		Dim r As IPRange
		If Not TryParse(s, r) Then
			Throw New ArgumentException
		End If
		Return r
	End Function

	Public Function CompareTo(other As IPRange) As Integer Implements IComparable(Of IPRange).CompareTo
		If Me.LastIP.CompareTo(other.FirstIP) < 0 Then
			Return -1
		End If
		If Me.FirstIP.CompareTo(other.LastIP) > 0 Then
			Return 1
		End If
		Return 0
	End Function

	Public Function CompareToIP(ip As MyIPAddress) As Integer
		' Returns -1 when the whole range lies below the address, 1 when it lies above, and 0 when
		' the address is inside.
		If Me.LastIP.CompareTo(ip) < 0 Then
			Return -1
		End If
		If Me.FirstIP.CompareTo(ip) > 0 Then
			Return 1
		End If
		Return 0
	End Function

	Public ReadOnly Property _Debugger() As String
		Get
			Return ToString()
		End Get
	End Property

	Public Function MaskToIP() As MyIPAddress
		If TypeOf FirstIP Is MyIPv4 Then
			' Masks an all-ones address of the same family, giving the subnet mask in address
			' form.
			Return (New MyIPv4(UInt32.MaxValue)).MaskFirst(MaskSize)
		Else
			Return (New MyIPv6(UInt32.MaxValue, UInt32.MaxValue, UInt32.MaxValue, UInt32.MaxValue)).MaskFirst(MaskSize)
		End If
	End Function

	Public Function Length() As Double
		' The count is 2 to the power of the host bits: a mask 8 bits shorter than BitSize gives
		' 2^8 = 256. A Double holds the 128-bit sizes.
		Return 2 ^ CByte(FirstIP.BitSize - MaskSize)
	End Function

	Friend Shared Function Merge(a As IPRange, b As IPRange) As IPRange
		' Takes the lower FirstIP and the higher LastIP. The result is a from-to span with mask
		' size 255 even when both inputs were subnets.
		Return New IPRange(If(a.FirstIP.CompareTo(b.FirstIP) < 0, a.FirstIP, b.FirstIP), If(a.LastIP.CompareTo(b.LastIP) > 0, a.LastIP, b.LastIP))
	End Function
End Class

''' <summary>
''' Holds inclusive First..Last pairs. Add only appends; SortAndMerge must run before Contains can
''' answer correctly.
''' </summary>
Friend Class RangeList(Of T As IComparable(Of T))
	Private _List As New List(Of Range)

	Public Sub New()
	End Sub

	Friend Sub Add(valueFrom As T, valueTo As T)
		Dim r As Range
		r.First = valueFrom
		r.Last = valueTo
		_List.Add(r)
	End Sub

	''' <summary>
	''' Sorts the ranges and joins each one that overlaps the one before, as Contains needs.
	''' </summary>
	Friend Sub SortAndMerge()
		_List.Sort()
		Dim merged As New List(Of Range)
		For Each r In _List
			' A range that starts at or before the end of the last kept range is folded into it.
			' Adjacent ranges such as 1-5 and 6-9 stay separate, since 6 is above 5.
			If merged.Count > 0 AndAlso r.First.CompareTo(merged(merged.Count - 1).Last) <= 0 Then
				merged(merged.Count - 1) = Range.Merge(merged(merged.Count - 1), r)
			Else
				merged.Add(r)
			End If
		Next
		_List = merged
	End Sub

	''' <summary>
	''' Binary search for the first range whose Last is not below the value, then a check that the
	''' value also lies on or after that range's First. With ranges 1-5 and 10-20 and value 12: m=0
	''' gives -1, so s=1; range 10-20 returns 0, so the result is True. Value 7 also ends at 10-20,
	''' whose First is above 7, so the result is False.
	''' </summary>
	Friend Function Contains(value As T) As Boolean
		If _List.Count = 0 Then Return False
		Dim s As Integer
		Dim e As Integer = _List.Count - 1
		Dim m As Integer
		While s < e
			m = s + (e - s) \ 2
			If _List(m).CompareToValue(value) < 0 Then
				s = m + 1
			Else
				e = m
			End If
		End While
		Return _List(s).CompareToValue(value) = 0
	End Function

	Private Structure Range
		Implements IComparable(Of Range)

		Friend First As T
		Friend Last As T

		''' <summary>
		''' Orders by First, then by Last, so that Sort places ranges in start order as SortAndMerge
		''' expects.
		''' </summary>
		Public Function CompareTo(other As Range) As Integer Implements IComparable(Of Range).CompareTo
			Dim i As Integer = Me.First.CompareTo(other.First)
			If i <> 0 Then Return i
			Return Me.Last.CompareTo(other.Last)
		End Function

		Public Function CompareToValue(value As T) As Integer
			If Me.Last.CompareTo(value) < 0 Then
				Return -1
			End If
			If Me.First.CompareTo(value) > 0 Then
				Return 1
			End If
			Return 0
		End Function

		Friend Shared Function Merge(a As Range, b As Range) As Range
			Dim r As New Range
			r.First = If(a.First.CompareTo(b.First) < 0, a.First, b.First)
			' Keeps the larger Last, so a range wholly inside the previous one does not shrink it.
			r.Last = If(a.Last.CompareTo(b.Last) > 0, a.Last, b.Last)
			Return r
		End Function
	End Structure
End Class

''' <summary>
''' Base of the two address families; the abstract members leave masking, byte conversion and bit
''' size to each family's own type.
''' </summary>
<DebuggerDisplay("{_Debugger}")>
Friend MustInherit Class MyIPAddress
	Implements IComparable(Of MyIPAddress)
	Implements IEquatable(Of MyIPAddress)

	Public MustOverride Function GetBytes() As Byte()
	Public MustOverride Function MaskFirst(maskLength As Integer) As MyIPAddress
	Public MustOverride Function MaskLast(maskLength As Integer) As MyIPAddress
	Public MustOverride ReadOnly Property _Debugger() As String
	Public MustOverride Function IsLoopback() As Boolean
	Public MustOverride Function BitSize() As Byte
	Public MustOverride Function IsAny() As Boolean

	Public Function IsIPv4() As Boolean
		Return TypeOf Me Is MyIPv4
	End Function

	Public Function IsIPv6() As Boolean
		Return TypeOf Me Is MyIPv6
	End Function

	Public ReadOnly Property AddressFamily() As Net.Sockets.AddressFamily
		Get
			' Any instance that is not MyIPv4 is reported as IPv6.
			Return If(TypeOf Me Is MyIPv4, Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.AddressFamily.InterNetworkV6)
		End Get
	End Property

	Public Shared Function FromIPAddress(ip As Net.IPAddress) As MyIPAddress
		Select Case ip.AddressFamily
			Case Net.Sockets.AddressFamily.InterNetwork : Return New MyIPv4(ip.GetAddressBytes)
			Case Net.Sockets.AddressFamily.InterNetworkV6 : Return New MyIPv6(ip.GetAddressBytes)
			Case Else : Throw New ArgumentException("Not IPv4 or IPv6 address")
		End Select
	End Function

	Public Function ToIPAddress() As System.Net.IPAddress
		Return New Net.IPAddress(GetBytes())
	End Function

	Public Shared Operator =(a As MyIPAddress, b As MyIPAddress) As Boolean
		' Addresses of different families are never equal, even when their bytes could map to each
		' other.
		If TypeOf a Is MyIPv4 Then
			If Not TypeOf b Is MyIPv4 Then Return False
			Return DirectCast(a, MyIPv4) = DirectCast(b, MyIPv4)
		Else
			If Not TypeOf b Is MyIPv6 Then Return False
			Return DirectCast(a, MyIPv6) = DirectCast(b, MyIPv6)
		End If
	End Operator

	Public Shared Operator <>(a As MyIPAddress, b As MyIPAddress) As Boolean
		Return Not a = b
	End Operator

	Public Shared Operator +(a As MyIPAddress, b As Integer) As MyIPAddress
		If TypeOf a Is MyIPv4 Then
			Return DirectCast(a, MyIPv4) + b
		Else
			Return DirectCast(a, MyIPv6) + b
		End If
	End Operator

	''' <summary>
	''' Parsing is delegated to Net.IPAddress.TryParse. Only the IPv4 and IPv6 families are
	''' accepted, and a Nothing string returns False instead of throwing.
	''' </summary>
	Public Shared Function TryParse(s As String, ByRef ip As MyIPAddress) As Boolean
		If s Is Nothing Then Return False
		Dim ipa As Net.IPAddress
		If Not Net.IPAddress.TryParse(s, ipa) Then Return False
		Select Case ipa.AddressFamily
			Case Net.Sockets.AddressFamily.InterNetwork : ip = New MyIPv4(ipa.GetAddressBytes) : Return True
			Case Net.Sockets.AddressFamily.InterNetworkV6 : ip = New MyIPv6(ipa.GetAddressBytes) : Return True
			Case Else : Return False
		End Select
	End Function

	Public Shared Function Parse(s As String) As MyIPAddress
		Dim r As MyIPAddress
		If Not TryParse(s, r) Then
			Throw New ArgumentException
		End If
		Return r
	End Function

	Public Function CompareTo(other As MyIPAddress) As Integer Implements IComparable(Of MyIPAddress).CompareTo
		' Every IPv4 address sorts before every IPv6 address; within a family the concrete type's
		' own ordering decides.
		If TypeOf Me Is MyIPv4 Then
			If TypeOf other Is MyIPv6 Then Return -1
			Return DirectCast(Me, MyIPv4).CompareTo(DirectCast(other, MyIPv4))
		Else
			If TypeOf other Is MyIPv4 Then Return 1
			Return DirectCast(Me, MyIPv6).CompareTo(DirectCast(other, MyIPv6))
		End If
	End Function

	Public Shared Function FromBytes(ba() As Byte) As MyIPAddress
		Select Case ba.Length
			Case 4 : Return New MyIPv4(ba)
			Case 16 : Return New MyIPv6(ba)
			Case Else : Throw New ArgumentException("Invalid data length (not 4 or 16)")
		End Select
	End Function

	''' <summary>
	''' Copies length bytes starting at pos, so the slice must be 4 or 16 bytes long for the other
	''' overload to accept it.
	''' </summary>
	Public Shared Function FromBytes(ba() As Byte, pos As Integer, length As Integer) As MyIPAddress
		Dim b(length - 1) As Byte
		Array.Copy(ba, pos, b, 0, length)
		Return FromBytes(b)
	End Function

	''' <summary>
	''' Uses the same family check as the = operator, so Equals and = always agree.
	''' </summary>
	Public Overloads Function Equals(other As MyIPAddress) As Boolean Implements IEquatable(Of MyIPAddress).Equals
		If TypeOf Me Is MyIPv4 Then
			If Not TypeOf other Is MyIPv4 Then Return False
			Return DirectCast(Me, MyIPv4) = DirectCast(other, MyIPv4)
		Else
			If Not TypeOf other Is MyIPv6 Then Return False
			Return DirectCast(Me, MyIPv6) = DirectCast(other, MyIPv6)
		End If
	End Function
End Class

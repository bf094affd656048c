''' <summary>
''' The JSON value tree, the mapper that the JsonMap methods of JhJsonMappable classes use in both
''' directions, and the enum name maps. Global, so that "Imports JhJson" finds it.
''' </summary>
Namespace Global.JhJson

    ''' <summary>
    ''' Each subclass appends itself to one shared StringBuilder through Encode, so nested values
    ''' write into a single buffer rather than building a string per level.
    ''' </summary>
    Public MustInherit Class BaseValue
        ''' <summary>
        ''' Valid JSON text. Compact text has no white space; otherwise each member or element goes
        ''' on its own line, indented by tabs one level deeper than indentLevel.
        ''' </summary>
        Public Function EncodeJson(compact As Boolean, indentLevel As Integer) As String
            Dim sb As New Text.StringBuilder
            Encode(sb, compact, indentLevel)
            Return sb.ToString()
        End Function
        ''' <summary>
        ''' indentLevel is the depth of the line on which the value starts; containers use it to
        ''' place their closing bracket.
        ''' </summary>
        Friend MustOverride Sub Encode(sb As Text.StringBuilder, compact As Boolean, indentLevel As Integer)

        ''' <summary>
        ''' Each action writes one element, and the comma, plus in non-compact form the newline and
        ''' tabs, are written before it runs. Example: non-compact, indentLevel 0, actions writing 1
        ''' and 2 give "[", CRLF, tab, "1,", CRLF, tab, "2", CRLF, "]". With no items, first stays
        ''' True, so both modes give just the two brackets.
        ''' </summary>
        Friend Shared Sub EncodeList(sb As Text.StringBuilder, compact As Boolean, indentLevel As Integer, open As Char, close As Char, items As IEnumerable(Of Action))
            sb.Append(open)
            Dim first = True
            For Each item In items
                If Not first Then sb.Append(","c)
                first = False
                If Not compact Then sb.Append(vbCrLf).Append(ControlChars.Tab, indentLevel + 1)
                item()
            Next
            If Not compact AndAlso Not first Then sb.Append(vbCrLf).Append(ControlChars.Tab, indentLevel)
            sb.Append(close)
        End Sub

        Friend Shared Sub EncodeString(sb As Text.StringBuilder, s As String)
            sb.Append(""""c)
            For Each c In s
                Select Case c
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ChrW(10) : sb.Append("\n")
                    Case ChrW(13) : sb.Append("\r")
                    Case ChrW(9) : sb.Append("\t")
                    Case Else
                        If AscW(c) < 32 Then sb.Append("\u").Append(AscW(c).ToString("x4")) Else sb.Append(c)
                End Select
            Next
            sb.Append(""""c)
        End Sub
    End Class

    Public Class [String]
        Inherits BaseValue
        Public Value As String
        Public Sub New(value As String)
            Me.Value = value
        End Sub
        Friend Overrides Sub Encode(sb As Text.StringBuilder, compact As Boolean, indentLevel As Integer)
            EncodeString(sb, Value)
        End Sub
    End Class

    Public Class [Integer]
        Inherits BaseValue
        Public Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Friend Overrides Sub Encode(sb As Text.StringBuilder, compact As Boolean, indentLevel As Integer)
            ' The invariant culture keeps the digits and minus sign independent of the current
            ' culture.
            sb.Append(Value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub
    End Class

    Public Class [Boolean]
        Inherits BaseValue
        Public Value As Boolean
        Public Sub New(value As Boolean)
            Me.Value = value
        End Sub
        Friend Overrides Sub Encode(sb As Text.StringBuilder, compact As Boolean, indentLevel As Integer)
            sb.Append(If(Value, "true", "false"))
        End Sub
    End Class

    Public Class Array
        Inherits BaseValue
        Implements IEnumerable(Of BaseValue)
        Private ReadOnly Items As New List(Of BaseValue)
        Public Sub New()
        End Sub
        Public Sub New(items As IEnumerable(Of BaseValue))
            ' AddRange enumerates the sequence here, so a lazy query that is passed in runs at
            ' construction.
            Me.Items.AddRange(items)
        End Sub
        Public Sub Add(value As BaseValue)
            Items.Add(value)
        End Sub
        Friend Overrides Sub Encode(sb As Text.StringBuilder, compact As Boolean, indentLevel As Integer)
            ' Children get indentLevel + 1 because their lines are one tab deeper; a nested
            ' container then closes at that same depth.
            EncodeList(sb, compact, indentLevel, "["c, "]"c,
                       From v In Items Select New Action(Sub() v.Encode(sb, compact, indentLevel + 1)))
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of BaseValue) Implements IEnumerable(Of BaseValue).GetEnumerator
            Return Items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Members keep the order in which they were added.
    ''' </summary>
    Public Class [Object]
        Inherits BaseValue
        Implements IEnumerable(Of KeyValuePair(Of String, BaseValue))
        ''' <summary>
        ''' Public, so callers such as Mapper can index it directly.
        ''' </summary>
        Public ReadOnly Members As New Dictionary(Of String, BaseValue)

        Public Sub Add(key As String, value As BaseValue)
            ' Dictionary.Add throws ArgumentException for a key that is already present, so each
            ' key can be added only once.
            Members.Add(key, value)
        End Sub
        Public Sub Add(key As String, value As String)
            Add(key, New [String](value))
        End Sub
        Public Sub Add(key As String, value As Boolean)
            Add(key, New [Boolean](value))
        End Sub
        Public Sub Add(key As String, value As Long)
            Add(key, New [Integer](value))
        End Sub
        ''' <summary>
        ''' Written as text, yyyy-MM-ddTHH:mm:ss.
        ''' </summary>
        Public Sub Add(key As String, value As Date)
            ' The format uses a 24-hour clock and drops fractions of a second and any time zone;
            ' the escaped T is a literal. The result is stored as a [String] member.
            Add(key, value.ToString("yyyy-MM-dd\THH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public Function HasMember(key As String) As Boolean
            Return Members.ContainsKey(key)
        End Function
        Public Function GetString(key As String) As String
            ' Throws KeyNotFoundException for a missing member and InvalidCastException when the
            ' member holds another kind of value.
            Return DirectCast(Members(key), [String]).Value
        End Function
        ''' <summary>
        ''' The Get functions with a default give it for a missing member; those without one give
        ''' False or 0 then.
        ''' </summary>
        Public Function GetInt(key As String, Optional defaultValue As Integer = 0) As Integer
            If Not HasMember(key) Then Return defaultValue
            ' The stored Long is narrowed by CInt, which throws OverflowException outside the
            ' Integer range; a present member of another kind throws InvalidCastException.
            Return CInt(DirectCast(Members(key), [Integer]).Value)
        End Function
        Public Function GetBool(key As String, Optional defaultValue As Boolean = False) As Boolean
            If Not HasMember(key) Then Return defaultValue
            Return DirectCast(Members(key), [Boolean]).Value
        End Function
        Public Function GetArray(key As String) As Array
            Return DirectCast(Members(key), Array)
        End Function
        Public Function GetObject(key As String) As [Object]
            Return DirectCast(Members(key), [Object])
        End Function
        Public Function GetArrayStrings(key As String) As IEnumerable(Of String)
            ' GetArray runs when the query is built, but the casts run during enumeration, so a
            ' non-string element fails only when it is reached.
            Return From v In GetArray(key) Select DirectCast(v, [String]).Value
        End Function

        Friend Overrides Sub Encode(sb As Text.StringBuilder, compact As Boolean, indentLevel As Integer)
            EncodeList(sb, compact, indentLevel, "{"c, "}"c,
                       From kv In Members Select New Action(Sub()
                                                                EncodeString(sb, kv.Key)
                                                                sb.Append(If(compact, ":", ": "))
                                                                kv.Value.Encode(sb, compact, indentLevel + 1)
                                                            End Sub))
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, BaseValue)) Implements IEnumerable(Of KeyValuePair(Of String, BaseValue)).GetEnumerator
            Return Members.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The names under which enum values are stored.
    ''' </summary>
    Public Class EnumMap(Of T)
        Inherits Dictionary(Of T, String)
        Public Function GetString(value As T) As String
            ' Throws KeyNotFoundException for a value that has no name in the map.
            Return Me(value)
        End Function
        ''' <summary>
        ''' Names match in any letter case; an unknown name throws.
        ''' </summary>
        Public Function Parse(name As String) As T
            ' First throws InvalidOperationException when no name matches; if names differ only in
            ' letter case, the first one enumerated wins.
            Return Me.First(Function(kv) String.Equals(kv.Value, name, StringComparison.OrdinalIgnoreCase)).Key
        End Function
    End Class

    Public Module JhJsonFunctions
        Public Function Serialize(Of T As upgrade5to9.JhJsonMappable)(value As T) As [Object]
            Return value.Serialize()
        End Function
        Public Function DeSerialize(Of T As {upgrade5to9.JhJsonMappable, New})(value As BaseValue) As T
            Dim rv As New T
            ' The new instance is filled by its own JsonMap in reading mode; a value that is not a
            ' JSON object throws InvalidCastException.
            rv.JsonMap(New Mapper With {.DeSerialize = True, .obj = DirectCast(value, [Object])})
            Return rv
        End Function
    End Module

    ''' <summary>
    ''' Writing (DeSerialize False) adds a member to obj unless the value is Nothing or the default;
    ''' reading takes the member when obj has it, else the default where one is given, and else
    ''' leaves the value as it is.
    ''' </summary>
    Public Class Mapper
        Public DeSerialize As Boolean
        Public obj As [Object]

        ''' <summary>
        ''' value is ByRef so that reading can assign the caller's field, while writing leaves it
        ''' unchanged. For value types the IsNot Nothing test always holds, so without isDefault a 0
        ''' or False is still written.
        ''' </summary>
        Public Sub Map(Of T)(key As String, ByRef value As T, toJson As Func(Of T, BaseValue), fromJson As Func(Of BaseValue, T),
                             Optional isDefault As Func(Of T, Boolean) = Nothing, Optional getDefault As Func(Of T) = Nothing)
            If DeSerialize Then
                If obj.HasMember(key) Then
                    ' fromJson receives the raw member and does its own casting.
                    value = fromJson(obj.Members(key))
                ElseIf getDefault IsNot Nothing Then
                    value = getDefault()
                End If
            ElseIf value IsNot Nothing AndAlso (isDefault Is Nothing OrElse Not isDefault(value)) Then
                obj.Add(key, toJson(value))
            End If
        End Sub

        ''' <summary>
        ''' The value's own type picks its JSON form; see ToJson and FromJson.
        ''' </summary>
        Public Sub Map(Of T)(key As String, ByRef value As T, Optional isDefault As Func(Of T, Boolean) = Nothing, Optional getDefault As Func(Of T) = Nothing)
            ' Writing dispatches on the value's runtime type, and reading on the declared type T.
            ' Example: an Integer field holding 300 is written as [Integer] 300 and read back
            ' through the last case of FromJson, where Convert.ChangeType turns it into an
            ' Integer.
            Map(key, value, Function(v) ToJson(v), Function(j) CType(FromJson(j, GetType(T)), T), isDefault, getDefault)
        End Sub

        ''' <summary>
        ''' A dictionary is stored as the array of its values; keyOf gives each value's key back.
        ''' </summary>
        Public Sub Map(Of TKey, TValue)(key As String, ByRef value As Dictionary(Of TKey, TValue), keyOf As Func(Of TValue, TKey),
                                        Optional isDefault As Func(Of Dictionary(Of TKey, TValue), Boolean) = Nothing,
                                        Optional getDefault As Func(Of Dictionary(Of TKey, TValue)) = Nothing)
            ' Keys are not stored; on reading, ToDictionary rebuilds them through keyOf and throws
            ' ArgumentException if two values give the same key.
            Map(key, value,
                Function(d) New Array(From v In d.Values Select ToJson(v)),
                Function(j) DirectCast(j, Array).Select(Function(v) CType(FromJson(v, GetType(TValue)), TValue)).ToDictionary(keyOf),
                isDefault, getDefault)
        End Sub

        Public Sub MapDef(Of T)(key As String, ByRef value As T, defaultValue As T)
            ' The shared Object.Equals also handles Nothing on either side. Example: with default
            ' 53, a value of 53 writes no member, and reading an object without the member sets
            ' the value to 53.
            Map(key, value, Function(v) Equals(v, defaultValue), Function() defaultValue)
        End Sub

        Public Sub MapDefNull(Of T)(key As String, ByRef value As T)
            ' Nothing here means the default of T, so for value types a 0 or False is omitted on
            ' writing and restored on reading.
            MapDef(key, value, Nothing)
        End Sub

        Public Sub MapString(Of T)(key As String, ByRef value As T, toString As Func(Of T, String), fromString As Func(Of String, T),
                                   Optional isDefault As Func(Of T, Boolean) = Nothing, Optional getDefault As Func(Of T) = Nothing)
            Map(key, value, Function(v) New [String](toString(v)), Function(j) fromString(DirectCast(j, [String]).Value), isDefault, getDefault)
        End Sub

        Public Sub MapStringDefNull(Of T)(key As String, ByRef value As T, toString As Func(Of T, String), fromString As Func(Of String, T))
            ' A missing member sets the value to Nothing rather than leaving it as it was.
            MapString(key, value, toString, fromString, Function(v) v Is Nothing, Function() Nothing)
        End Sub

        ''' <summary>
        ''' Each item of toArray's sequence is stored as its ToString text.
        ''' </summary>
        Public Sub MapStringArray(Of T)(key As String, ByRef value As T, toArray As Func(Of T, IEnumerable), fromArray As Func(Of IEnumerable(Of String), T),
                                        Optional isDefault As Func(Of T, Boolean) = Nothing, Optional getDefault As Func(Of T) = Nothing)
            ' On reading, fromArray receives a lazy sequence, so the casts to [String] run only as
            ' fromArray enumerates it.
            Map(key, value, Function(v) upgrade5to9.ToJhJsonStringArray(toArray(v)),
                Function(j) fromArray(DirectCast(j, Array).Select(Function(s) DirectCast(s, [String]).Value)), isDefault, getDefault)
        End Sub

        Public Sub MapIntArray(Of T)(key As String, ByRef value As T, toArray As Func(Of T, IEnumerable(Of Integer)), fromArray As Func(Of IEnumerable(Of Integer), T))
            ' No isDefault is passed, so every non-Nothing value is written, even an empty one,
            ' and a missing member leaves the value unchanged; each element is narrowed by CInt.
            Map(key, value, Function(v) upgrade5to9.ToJhJsonArray(toArray(v)),
                Function(j) fromArray(DirectCast(j, Array).Select(Function(i) CInt(DirectCast(i, [Integer]).Value))))
        End Sub

        Public Sub MapArray(Of T)(key As String, ByRef value As T, toArray As Func(Of T, Array), fromArray As Func(Of Array, T))
            ' The Array returned by toArray is stored as it is.
            Map(key, value, toArray, Function(j) fromArray(DirectCast(j, Array)))
        End Sub

        Public Sub MapObject(Of T)(key As String, ByRef value As T, toObject As Func(Of T, [Object]), fromObject As Func(Of [Object], T),
                                   Optional isDefault As Func(Of T, Boolean) = Nothing, Optional getDefault As Func(Of T) = Nothing)
            Map(key, value, toObject, Function(j) fromObject(DirectCast(j, [Object])), isDefault, getDefault)
        End Sub

        Public Sub MapObjectArray(Of T)(key As String, ByRef value As T, toArray As Func(Of T, IEnumerable(Of [Object])), fromArray As Func(Of IEnumerable(Of [Object]), T),
                                        Optional isDefault As Func(Of T, Boolean) = Nothing, Optional getDefault As Func(Of T) = Nothing)
            ' Cast is lazy, so an element that is not a JSON object fails only when fromArray
            ' reaches it.
            Map(key, value, Function(v) New Array(toArray(v)), Function(j) fromArray(DirectCast(j, Array).Cast(Of [Object])()), isDefault, getDefault)
        End Sub

        Public Sub MapEnum(Of T)(key As String, ByRef value As T, names As EnumMap(Of T))
            ' With no isDefault or getDefault, every value is written and a missing member keeps
            ' the current value; a value without a name, or an unknown name, throws.
            MapString(key, value, AddressOf names.GetString, AddressOf names.Parse)
        End Sub

        ''' <summary>
        ''' Text for names, addresses and character strings, numbers, booleans, the Serialize form
        ''' of IPRangeList and of mappable objects, and arrays for lists of those.
        ''' </summary>
        Private Shared Function ToJson(value As Object) As BaseValue
            ' Select Case True takes the first case whose test holds, so a value that matches
            ' several tests gets the earliest form. IList elements are converted one by one by
            ' their own runtime type. Anything else, such as an Integer or an enum, goes through
            ' Convert.ToInt64, which throws InvalidCastException for types that do not convert.
            Select Case True
                Case TypeOf value Is String : Return New [String](CStr(value))
                Case TypeOf value Is Boolean : Return New [Boolean](CBool(value))
                Case TypeOf value Is upgrade5to9.DomName : Return New [String](DirectCast(value, upgrade5to9.DomName).ToString(False))
                Case TypeOf value Is upgrade5to9.MyIPAddress, TypeOf value Is upgrade5to9.DNSCharStr : Return New [String](value.ToString())
                Case TypeOf value Is upgrade5to9.IPRangeList : Return DirectCast(value, upgrade5to9.IPRangeList).Serialize()
                Case TypeOf value Is upgrade5to9.JhJsonMappable : Return DirectCast(value, upgrade5to9.JhJsonMappable).Serialize()
                Case TypeOf value Is IList : Return New Array(From v In DirectCast(value, IList).Cast(Of Object)() Select ToJson(v))
                Case Else : Return New [Integer](Convert.ToInt64(value))
            End Select
        End Function

        ''' <summary>
        ''' The first cases compare the type exactly with Is, so only those exact types match them;
        ''' other mappable types and lists are handled by the IsAssignableFrom cases.
        ''' </summary>
        Private Shared Function FromJson(value As BaseValue, type As Type) As Object
            Select Case True
                Case type Is GetType(String) : Return DirectCast(value, [String]).Value
                Case type Is GetType(Boolean) : Return DirectCast(value, [Boolean]).Value
                Case type Is GetType(upgrade5to9.DomName) : Return upgrade5to9.DomName.Parse(DirectCast(value, [String]).Value, True)
                Case type Is GetType(upgrade5to9.MyIPv4) : Return upgrade5to9.MyIPv4.Parse(DirectCast(value, [String]).Value)
                Case type Is GetType(upgrade5to9.MyIPv6) : Return upgrade5to9.MyIPv6.Parse(DirectCast(value, [String]).Value)
                Case type Is GetType(upgrade5to9.MyIPAddress) : Return upgrade5to9.MyIPAddress.Parse(DirectCast(value, [String]).Value)
                Case type Is GetType(upgrade5to9.DNSCharStr) : Return upgrade5to9.DNSCharStr.Parse(DirectCast(value, [String]).Value)
                Case type Is GetType(upgrade5to9.IPRangeList) : Return upgrade5to9.IPRangeList.DeSerialize(DirectCast(value, Array))
                Case GetType(upgrade5to9.JhJsonMappable).IsAssignableFrom(type)
                    ' Passing True lets Activator use a non-public parameterless constructor.
                    Dim rv = DirectCast(Activator.CreateInstance(type, True), upgrade5to9.JhJsonMappable)
                    rv.JsonMap(New Mapper With {.DeSerialize = True, .obj = DirectCast(value, [Object])})
                    Return rv
                Case GetType(IList).IsAssignableFrom(type)
                    ' The list must have a parameterless constructor and be generic, such as
                    ' List(Of Integer); its first generic argument gives the element type for each
                    ' recursive call.
                    Dim rv = DirectCast(Activator.CreateInstance(type), IList)
                    For Each v In DirectCast(value, Array)
                        rv.Add(FromJson(v, type.GetGenericArguments()(0)))
                    Next
                    Return rv
                ' Convert.ChangeType narrows the Long to the target numeric type and throws
                ' OverflowException when it does not fit.
                Case Else : Return Convert.ChangeType(DirectCast(value, [Integer]).Value, type)
            End Select
        End Function
    End Class
End Namespace

''' <summary>
''' A DNS character-string: bytes without the length byte, compared by content. Text is read and
''' shown as UTF-8. It normally holds at most 255 bytes; only FromBytes, FromByteString, Parse and
''' TryParseMFString with acceptTooLong make longer ones (CAA values, long TXT text).
''' </summary>
Friend Class DNSCharStr

  Private ReadOnly Data As ByteString

  Private Sub New(data As ByteString)
    Me.Data = data
  End Sub

  Friend Shared Function Parse(s As String) As DNSCharStr
    Return New DNSCharStr(New ByteString(Text.Encoding.UTF8.GetBytes(s)))
  End Function

  Friend Shared Function FromBytes(b As Byte()) As DNSCharStr
    Return New DNSCharStr(New ByteString(b))
  End Function

  Friend Shared Function FromByteString(bs As ByteString, index As Integer, length As Integer) As DNSCharStr
    Return New DNSCharStr(bs.SubStr(index, length))
  End Function

  ''' <summary>
  ''' Reads a string as MasterFile.Line.TryGetPart gives it: the surrounding quotes already removed,
  ''' backslash escapes still in place. \DDD is a decimal byte value, and a backslash before any
  ''' other character stands for that character. Characters are taken as UTF-8. More than 255
  ''' bytes fail unless acceptTooLong.
  ''' </summary>
  Friend Shared Function TryParseMFString(s As String, ByRef result As DNSCharStr, acceptTooLong As Boolean) As Boolean
    Dim bab As New BABuilder()
    Dim plainStart As Integer = 0
    Dim i As Integer = 0
    While i < s.Length
      If s(i) = "\"c Then
        bab.Append(Text.Encoding.UTF8.GetBytes(s.Substring(plainStart, i - plainStart)))
        i += 1
        If i >= s.Length Then Return False
        If s(i) >= "0"c AndAlso s(i) <= "9"c Then
          If i + 2 >= s.Length Then Return False
          Dim v As Integer = 0
          For j As Integer = i To i + 2
            If s(j) < "0"c OrElse s(j) > "9"c Then Return False
            v = v * 10 + AscW(s(j)) - 48
          Next
          If v > 255 Then Return False
          bab.Append(CByte(v))
          i += 3
          plainStart = i
          Continue While
        End If
        ' The escaped character starts the next plain run, so it is taken as it is.
        plainStart = i
      End If
      i += 1
    End While
    bab.Append(Text.Encoding.UTF8.GetBytes(s.Substring(plainStart)))
    If bab.Length > 255 AndAlso Not acceptTooLong Then Return False
    result = New DNSCharStr(bab.ToByteString())
    Return True
  End Function

  Public ReadOnly Property Length As Integer
    Get
      Return Data.Length
    End Get
  End Property

  Friend Function GetBytes() As Byte()
    Return Data.ToBytes()
  End Function

  Friend Sub CopyBytes(toBuf As Byte(), toPos As Integer)
    Data.CopyTo(toBuf, toPos)
  End Sub

  ''' <summary>
  ''' The length byte, then the bytes. CByte throws above 255 bytes.
  ''' </summary>
  Friend Function GetLenAndBytes() As Byte()
    Dim rv(Data.Length) As Byte
    CopyLenAndBytes(rv, 0)
    Return rv
  End Function

  Friend Sub CopyLenAndBytes(toBuf As Byte(), toPos As Integer)
    toBuf(toPos) = CByte(Data.Length)
    Data.CopyTo(toBuf, toPos + 1)
  End Sub

  ''' <summary>
  ''' Appends length byte and bytes. A string over 255 bytes goes in as several strings of 255
  ''' bytes and a rest, as DNSRec_like_TXT cuts plain text.
  ''' </summary>
  Friend Sub AppendToBABuilder(bab As BABuilder)
    Dim pos As Integer = 0
    Do
      Dim l As Integer = Math.Min(Data.Length - pos, 255)
      bab.Append(CByte(l))
      bab.Append(Data, pos, l)
      pos += l
    Loop While pos < Data.Length
  End Sub

  ''' <summary>
  ''' Master-file form in quotes: quote and backslash get a backslash, and bytes below 32 or above
  ''' 126 become \DDD, so TryParseMFString reads back the same bytes.
  ''' </summary>
  Friend Function ToMFString() As String
    Dim sb As New Text.StringBuilder(Data.Length + 2)
    ToMF(sb)
    Return sb.ToString()
  End Function

  Friend Sub ToMF(sb As Text.StringBuilder)
    sb.Append(""""c)
    For i As Integer = 0 To Data.Length - 1
      Dim b As Byte = Data(i)
      If b < 32 OrElse b > 126 Then
        sb.Append("\"c)
        sb.Append(b.ToString("000"))
      ElseIf b = 34 OrElse b = 92 Then
        sb.Append("\"c)
        sb.Append(ChrW(b))
      Else
        sb.Append(ChrW(b))
      End If
    Next
    sb.Append(""""c)
  End Sub

  ''' <summary>
  ''' The plain text, the inverse of Parse.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Text.Encoding.UTF8.GetString(Data.ToBytes())
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    Dim other As DNSCharStr = TryCast(obj, DNSCharStr)
    Return other IsNot Nothing AndAlso Data = other.Data
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return Data.GetHashCode()
  End Function

  ''' <summary>
  ''' Compares contents; Nothing equals only Nothing.
  ''' </summary>
  Public Shared Operator =(a As DNSCharStr, b As DNSCharStr) As Boolean
    If a Is Nothing Then Return b Is Nothing
    Return a.Equals(b)
  End Operator

  Public Shared Operator <>(a As DNSCharStr, b As DNSCharStr) As Boolean
    Return Not a = b
  End Operator

End Class

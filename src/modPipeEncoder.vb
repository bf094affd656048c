Module modPipeEncoder
    'PIPE Encoding
    '-------------
    'I wanted to save config information as text in an Access table... yes I know,
    ' that's a really lame way to do it, but it was the easiest... so shoot me!
    '
    'Anyway, since you can store a string list with , but there is no encoding or decoding...
    ' I wrote one... Please do not confuse "encoding" or "encryption" here.
    ' This is just for storing text. No one is suggesting this is secure. LOL
    'So... "Pipe Encoding" stores lists and here is how it works:
    '-store strings in a String List <List<string>>
    '-the text to be saved is encoded by PipeEncode(Parse(List))
    '-stored in DB as text
    'On reload:
    '-the text from the DB is decoded: String List <List<string>> = Parse(PipeDecode())
    '
    'So... how does it work?? I'll show you.
    'imagine the following list: {"One" "Two" "Three"}
    'it would be strung together like this: "One|Two|Three"
    'Ahhh..."|" we "escape" out to use "|" as plain text: "\|"
    'We also need to escape it too so "\ABC" would be "\\ABC" (sheesh! "\" is so necessary in my code!)
    'So {"\ABC" "D|EF" "\GHI" "J|KL"} becomes "\\ABC|D\|EF|\\GHI|J\|KL"
    'Now you have a list you can save to the DB and fully recover later
    '
    'PipeDecode removes the escaped characters and returns a string array of the
    ' substrings that were seperated with "|" in their intended sequence.

    Friend Function PipeEncode(s As String) As String
        ' Backslashes must be doubled before pipes are escaped. In the other order the backslash
        ' added for "|" would be doubled too: "a|b" would become "a\\|b", which decodes as "a\"
        ' and "b".
        Return s.Replace("\", "\\").Replace("|", "\|")
    End Function
    Friend Function PipeDecode(s As String) As String()
        Dim col As New List(Of String)
        ' Empty input gives no elements rather than one empty element.
        If s.Length = 0 Then Return col.ToArray()
        Dim NextPlain As Integer
        Dim NextEscaped As Integer
        Dim TheRest As String = ""
        Dim FromHere As Integer = 0

        Do
            NextPlain = s.IndexOf("|"c, FromHere)
            ' A missing separator or escape counts as the end of the string, so the two positions
            ' can always be compared.
            If NextPlain < 0 Then NextPlain = s.Length
            NextEscaped = s.IndexOf("\"c, FromHere)
            If NextEscaped < 0 Then NextEscaped = s.Length
            If NextPlain <= NextEscaped Then
                'handle plain
                col.Add(TheRest & s.Substring(FromHere, NextPlain - FromHere))
                ' The positions are equal only when both are at the end, so this is the last
                ' piece. A trailing "|" therefore yields a final empty element: "a|" decodes to
                ' "a" and "".
                If NextPlain = NextEscaped Then
                    Return col.ToArray()
                Else
                    TheRest = ""
                    FromHere = NextPlain + 1
                End If
            Else
                'handle escaped
                TheRest += s.Substring(FromHere, NextEscaped - FromHere) & s(NextEscaped + 1)
                FromHere = NextEscaped + 2
            End If
        Loop

    End Function
End Module

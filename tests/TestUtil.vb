Imports System.Web.Script.Serialization

' Module1.Main and MyDatabase keep shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Copies of the sample v5 folder (tests/data/v5), runs of the program on them, and reads of the
''' database a run wrote.
''' </summary>
Friend Module TestUtil
    Friend ReadOnly SampleFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "v5")

    Friend Function CopySample() As String
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "v5-" & Guid.NewGuid().ToString("N"))
        FileIO.FileSystem.CopyDirectory(SampleFolder, dir)
        Return dir
    End Function

    ''' <summary>
    ''' Runs the program as its start does, and returns what it printed.
    ''' </summary>
    Friend Function RunMain(ParamArray args As String()) As String
        Dim out As New IO.StringWriter, stdOut = Console.Out
        Console.SetOut(out)
        Try
            Assert.Equal(0, Module1.Main(args))
        Finally
            Console.SetOut(stdOut)
        End Try
        Return out.ToString()
    End Function

    Private _UpgradedSample As String, _UpgradeOutput As String
    ''' <summary>
    ''' One upgrade of a copy of the sample folder, named with a trailing backslash, shared by the
    ''' tests that read what it wrote.
    ''' </summary>
    Friend Function UpgradedSample(Optional ByRef output As String = Nothing) As String
        If _UpgradedSample Is Nothing Then
            Dim dir = CopySample()
            _UpgradeOutput = RunMain(dir & "\")
            _UpgradedSample = dir
        End If
        output = _UpgradeOutput
        Return _UpgradedSample
    End Function

    ''' <summary>
    ''' The rows of a query on the database of an upgraded folder.
    ''' </summary>
    Friend Function Query(dir As String, sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using conn As New System.Data.SQLite.SQLiteConnection("data source=" & IO.Path.Combine(dir, "sdnsplus.db"))
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim row(rdr.FieldCount - 1) As Object
                        rdr.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    Friend Function SettingText(id As String) As String
        Return CStr(Query(UpgradedSample(), "SELECT data FROM settings WHERE id='" & id & "'").Single()(0))
    End Function

    ''' <summary>
    ''' A settings row read by a standard JSON parser: objects are dictionaries, arrays Object().
    ''' </summary>
    Friend Function Setting(id As String) As Object
        Return New JavaScriptSerializer().DeserializeObject(SettingText(id))
    End Function

    ''' <summary>
    ''' Turns what the standard parser read back into the program's JSON tree.
    ''' </summary>
    Friend Function ToJhJson(value As Object) As JhJson.BaseValue
        Select Case True
            Case TypeOf value Is Dictionary(Of String, Object)
                Dim o As New JhJson.Object
                For Each kv In DirectCast(value, Dictionary(Of String, Object))
                    o.Add(kv.Key, ToJhJson(kv.Value))
                Next
                Return o
            Case TypeOf value Is Object() : Return New JhJson.Array(From v In DirectCast(value, Object()) Select ToJhJson(v))
            Case TypeOf value Is String : Return New JhJson.String(CStr(value))
            Case TypeOf value Is Boolean : Return New JhJson.Boolean(CBool(value))
            Case Else : Return New JhJson.Integer(CLng(value))
        End Select
    End Function
End Module

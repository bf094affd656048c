' Keeps one shared SQLite connection for the program and wraps it with small helpers that bind
' positional parameters named @p1, @p2 and so on. CreateAndOpen builds a new database file with
' settings, zone, zonerecords and pluginstate tables and seeds the serial and version settings. It
' is the only place here that assigns the connection, so it must run before any other member.
' Settings are kept as JSON text keyed by id, and zone contents as record blobs keyed by zone id
' and serial. LoadZones_RETRO imports an older binary zone index and its zone files into these
' tables inside one transaction.
Imports System.Globalization
Imports System.Data.SQLite
Imports JhJson

Friend Class MyDatabase

    ''' <summary>
    ''' Schema version written into the 'dbver' setting when a new database is created.
    ''' </summary>
    Private Const CurDbVer As Int32 = 4

    ''' <summary>
    ''' Shared by every method in the class; it is Nothing until CreateAndOpen runs and again after
    ''' Close.
    ''' </summary>
    Private Shared DbConn As SQLiteConnection

    Public Shared Sub CreateAndOpen()
        ' Creates the database file and then opens it, so the CREATE TABLE statements below start
        ' from an empty database.
        SQLiteConnection.CreateFile(AppDataDir & "\sdnsplus.db")

        DbConn = New SQLiteConnection("data source=" & AppDataDir & "\sdnsplus.db;Version=3")
        DbConn.Open()

        ' Everything runs as one multi-statement command; masterserial starts at 1 and slaveserial
        ' at 0.
        ExecuteNonQuery(
            "CREATE TABLE settings (id TEXT PRIMARY KEY UNIQUE NOT NULL, data TEXT NOT NULL);" & vbCrLf &
            "CREATE TABLE zone (id INTEGER PRIMARY KEY UNIQUE NOT NULL, name TEXT NOT NULL UNIQUE, settings TEXT NOT NULL, lastrefresh DATETIME,dnsseckeys TEXT NOT NULL DEFAULT ('[]'));" & vbCrLf &
            "CREATE TABLE zonerecords (zoneid INTEGER NOT NULL, serial INTEGER NOT NULL, timestamp DATETIME NOT NULL, current INTEGER DEFAULT (1) NOT NULL, savenote TEXT NOT NULL DEFAULT (''), recorddata BLOB NOT NULL, PRIMARY KEY (zoneid ASC, serial ASC));" &
            "CREATE TABLE pluginstate (id TEXT PRIMARY KEY UNIQUE NOT NULL, state TEXT NOT NULL);" &
            "INSERT INTO settings (id,data) VALUES ('masterserial','1');" &
            "INSERT INTO settings (id,data) VALUES ('slaveserial','0');" &
            "INSERT INTO settings (id,data) VALUES ('dbver','" & CurDbVer & "');")
    End Sub

    Public Shared Sub UpdateSetting(settingID As String, val As JhJson.BaseValue)
        ' Deleting and then inserting works whether or not the row already exists; @p1 is used by
        ' both statements and is bound once.
        ExecuteNonQuery("DELETE FROM settings WHERE id=@p1;" & vbCrLf &
                        "INSERT INTO settings (id,data) VALUES (@p1,@p2)", settingID, val.EncodeJson(True, 0))
    End Sub

    Public Shared Function GetSetting(settingID As String) As String
        ' Returns Nothing when no row has that id, because ExecuteScalar gives null for an empty
        ' result.
        Return ExecuteScalar(Of String)("SELECT data FROM settings WHERE id=@p1", settingID)
    End Function

    Public Shared Sub Close()
        ' Calling Close twice is harmless, because the second call returns here.
        If DbConn Is Nothing Then Return
        DbConn.Close()
        DbConn = Nothing
    End Sub



    Private Shared Function BeginTransaction() As SQLiteTransaction
        Return DbConn.BeginTransaction()
    End Function

    Private Shared Function ExecuteScalar(Of T)(sql As String, ParamArray params As Object()) As T
        Dim dbc As SQLiteCommand = DbConn.CreateCommand
        dbc.CommandText = sql
        For i = 0 To params.Length - 1
            ' Parameters are bound by position, so ("... id=@p1", "x") binds "x" to @p1; the SQL
            ' has to use these names in this order.
            dbc.Parameters.AddWithValue("@p" & CStr(i + 1), params(i))
        Next
        Return CType(dbc.ExecuteScalar(), T)
    End Function
    Friend Shared Function ExecuteNonQuery(sql As String, ParamArray params As Object()) As Int32
        Dim dbc As SQLiteCommand = DbConn.CreateCommand
        dbc.CommandText = sql
        For i = 0 To params.Length - 1
            dbc.Parameters.AddWithValue("@p" & CStr(i + 1), params(i))
        Next
        Return dbc.ExecuteNonQuery()
    End Function
    Private Shared Sub ForEach(sql As String, params As Object(), procItem As Action(Of IDataRecord))
        Dim dbc As SQLiteCommand = DbConn.CreateCommand
        Dim dbr As SQLiteDataReader
        dbc.CommandText = sql
        For i = 0 To params.Length - 1
            dbc.Parameters.AddWithValue("@p" & CStr(i + 1), params(i))
        Next
        ' The reader is closed in the Finally block even when procItem throws, which frees the
        ' connection for the next command.
        dbr = dbc.ExecuteReader()
        Try
            While dbr.Read
                procItem(dbr)
            End While
        Finally
            dbr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Clears the current flag on every earlier version of the zone, so only the new row is
    ''' current. Reusing a serial already saved for this zone breaks the (zoneid, serial) primary
    ''' key and makes the insert throw; the transaction then undoes the update.
    ''' </summary>
    Public Shared Sub SaveZoneRecords(DbID As Int32, Serial As ZoneSerial, RecsData As Byte(), saveNote As String)
        ' The time is taken once and stored in UTC, with seconds precision, through SQLiteFormat.
        Dim dateTimeUtcNow = Date.UtcNow
        Using dbTrans = BeginTransaction()
            Dim dbc As SQLiteCommand = DbConn.CreateCommand
            dbc.CommandText = "SELECT count(*) FROM zonerecords WHERE zoneid=" & DbID
            Dim c As Int32 = CInt(dbc.ExecuteScalar())
            dbc.CommandText = "UPDATE zonerecords SET current=0 WHERE zoneid=" & DbID
            dbc.ExecuteNonQuery()
            dbc.CommandText = "INSERT INTO zonerecords (zoneid,serial,timestamp,savenote,recorddata,current) VALUES (@p1,@p2,@p3,@p4,@p5,1);"
            dbc.Parameters.AddWithValue("@p1", DbID)
            dbc.Parameters.AddWithValue("@p2", Serial.val)
            dbc.Parameters.AddWithValue("@p3", dateTimeUtcNow.SQLiteFormat())
            dbc.Parameters.AddWithValue("@p4", saveNote)
            dbc.Parameters.AddWithValue("@p5", RecsData)
            dbc.ExecuteNonQuery()
            ' Only the commit makes the update and insert visible; if the insert throws, disposing
            ' the uncommitted transaction undoes the update.
            dbTrans.Commit()
        End Using
    End Sub

    Friend Shared Function LoadZones_RETRO() As Boolean
        ' Returns False when there is no old index file, so the caller can tell "nothing to
        ' import" apart from an import that ran.
        If Not My.Computer.FileSystem.FileExists(AppOptions.ZoneFilePath_RETRO & "\_zones.sdzdb") Then Return False
        Dim fs As New IO.FileStream(AppOptions.ZoneFilePath_RETRO & "\_zones.sdzdb", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.Read, 4096, IO.FileOptions.RandomAccess)
        Dim buff(1023) As Byte
        'Read magic marker
        fs.Read(buff, 0, 6)
        ' Header is 6 bytes: the five ASCII characters SDZDB, then a format version byte that must
        ' be 1.
        If Not System.Text.Encoding.ASCII.GetString(buff, 0, 5) = "SDZDB" Then
            fs.Close()
            fs = Nothing
            Throw New Exception("Zones database file corrupt (does not contain magic marker)")
        End If
        Dim Version As Int32 = buff(5)
        If Not Version = 1 Then
            fs.Close()
            fs = Nothing
            Throw New Exception("Unrecognized zone database file version (" & Version & ")")
        End If

        ' The zone dictionary is replaced with an empty one before the import begins.
        DNSZones.Zones = New Dictionary(Of DomName, DNSZone)

        Dim fsLen As Int32 = CInt(fs.Length)

        fs.Position = 6

        Dim ridx, rlen As Int32, dbTrans As SQLiteTransaction, TempSerial As ZoneSerial
        dbTrans = BeginTransaction()
        Try
            ' An 8-byte master serial follows the header and overwrites the 'masterserial'
            ' setting.
            fs.Read(buff, 0, 8)
            TempSerial = ZoneSerial.FromBytes(buff, 0)
            ExecuteNonQuery("UPDATE settings SET data=@p1 WHERE id='masterserial'", TempSerial.ToString)
            Dim temp As DNSZone

            While fs.Position < fsLen

                'Get record length
                fs.Read(buff, 0, 2)
                rlen = (buff(0) << 8) + buff(1)
                ' Reads the two-byte length prefix, then that many bytes of record body into buff,
                ' which only holds 1024 bytes.
                fs.Read(buff, 0, rlen)
                ' Only records whose first byte is 0 are parsed; other records have already been
                ' read past and are skipped.
                If buff(0) = 0 Then
                    ' Byte 27 holds the name length minus one, and the name bytes start at 28.
                    Dim nl As Integer = buff(27) + 1

                    temp = New DNSZone(DomName.FromBytes(buff, 28, nl), Nothing, 0)
                    ridx = 28 + nl
                    'Parse common data
                    temp.Settings.Suspended = buff(1) = 1
                    ' Bytes 2 to 5 are seconds after a fixed base date, most significant byte
                    ' first; for example 0,0,1,0 gives 256 seconds.
                    temp.LastRefresh = New Date(621355968000000000).AddSeconds(
                        CLng((CULng(buff(2)) << 24) + (CULng(buff(3)) << 16) + (CULng(buff(4)) << 8) + buff(5)))
                    temp.Settings.GroupID = buff.GetInt32(23)

                    ' The primary IP has a one-byte length prefix; a length of 0 leaves PrimaryIP
                    ' unset.
                    nl = buff(ridx)
                    ridx += 1
                    If nl > 0 Then
                        temp.Settings.PrimaryIP = MyIPAddress.FromBytes(buff, ridx, nl)
                        ridx += nl
                    End If

                    nl = buff(ridx)
                    ridx += 1
                    If nl = 0 Then
                        temp.Settings.ReverseSN = Nothing
                    Else
                        ' Of the nl bytes, the first nl-1 hold the address and the last byte holds
                        ' the range's prefix length.
                        temp.Settings.ReverseSN = New IPRange(MyIPAddress.FromBytes(buff, ridx, nl - 1), buff(ridx + nl - 1))
                        ridx += nl
                    End If
                    ' Whatever is left of the record, up to rlen, is the UTF-8 zone file name.
                    Dim TempFileName As String = System.Text.Encoding.UTF8.GetString(buff, ridx, rlen - ridx)
                    ' A zone is imported when its file loads or when it has a primary IP; in any
                    ' other case it is dropped.
                    If temp.Load_RETRO(AppOptions.ZoneFilePath_RETRO & "\" & TempFileName) OrElse temp.Settings.PrimaryIP IsNot Nothing Then
                        temp.DbID = DNSZones.NextZoneDbID
                        DNSZones.NextZoneDbID += 1
                        ExecuteNonQuery(
                            "INSERT INTO zone (id,name,settings,lastrefresh) VALUES (@p1,@p2,@p3,@p4);",
                            temp.DbID, temp.Name.ToString(False), JhJson.Serialize(Of ZoneSettings)(temp.Settings).EncodeJson(True, 0), IIf(temp.LastRefresh = New Date(621355968000000000), DBNull.Value, temp.LastRefresh.SQLiteFormat())
                        )
                        If temp.Records.Count Then
                            Dim SOAr As DNSRec_SOA
                            For Each r In temp.Records
                                If r.Type = DNSUtil.DNSRecType.SOA Then
                                    SOAr = CType(r, DNSRec_SOA)
                                    Exit For
                                End If
                            Next
                            ' The serial comes from the first SOA record found, and this row
                            ' becomes the zone's current version.
                            ExecuteNonQuery("INSERT INTO zonerecords (zoneid,serial,timestamp,savenote,recorddata,current) VALUES (@p1,@p2,@p3,@p4,@p5,1)",
                                    temp.DbID, SOAr.Data_Serial.val, DateTime.UtcNow.SQLiteFormat(), "From zone file '" & TempFileName & "' from earlier version of Simple DNS Plus", SerializeForDB(temp.Records))
                        End If
                    End If
                End If

            End While
            dbTrans.Commit()
        Finally
            ' Disposing without a commit rolls back every insert made in this import when any step
            ' throws.
            If dbTrans IsNot Nothing Then dbTrans.Dispose()
            fs.Close()
        End Try
        Return True
    End Function

End Class

Friend Module modMyDataBaseExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function SQLiteFormat(d As Date) As String
        ' Invariant culture and a fixed 24-hour pattern keep the stored text the same on any
        ' machine locale.
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
End Module

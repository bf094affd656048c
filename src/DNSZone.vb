Imports System.IO

''' <summary>
''' DNS zone (SOA domain and the records in it). Zone NEVER contains records for other SOAs, or in subdomains that belong to another SOA. Does not exist as a separate file -- is loaded from the master file into a Zone and registered with a server. Or it is created empty, waiting to receive zonetransfer from primary.
''' </summary>
Friend Class DNSZone
    Friend ReadOnly Name As DomName

    ''' <summary>
    ''' This starts earlier than any real refresh time.
    ''' </summary>
    Friend LastRefresh As Date = #1/1/1970#

    Friend DbID As Int32 'ID in the database

    ' Config, settings
    Friend Settings As ZoneSettings

    ' Records
    Friend ReadOnly Property Records As DnsRecStoreZoneLive
        Get
            Return _Records
        End Get
    End Property
    Private _Records As DnsRecStoreZoneLive

    ''' <summary>
    ''' When created from within program, don't load, just link the settings and records.
    ''' </summary>
    Public Sub New(ByVal zoneName As DomName, Optional primIP As MyIPAddress = Nothing, Optional groupID As Int32 = 0)
        Me.Name = zoneName
        ' The store starts empty until LoadRecords or a transfer fills it.
        _Records = New DnsRecStoreZoneLive(zoneName, Nothing)
        Settings = New ZoneSettings(zoneName) With {.PrimaryIP = primIP, .GroupID = groupID}
    End Sub

    ' Load from master file & convert records to the new format.
    ' DOESN'T load roles and associations.
    ' DOESN'T load group config!
    Friend Function Load_RETRO(filePathAndName As String) As Boolean
        ' Read the file.
        Dim txt As String
        Try
            txt = My.Computer.FileSystem.ReadAllText(filePathAndName)
        Catch ex As IOException
            Return False
        End Try

        ' Parse.
        Dim recs = MasterFile.Parse(txt, Name, False)
        ' A secondary zone with an empty file still loads, with an empty store to await transfer.
        If Settings.IsPrimary AndAlso recs.IsEmpty() Then
            Return False                        ' primary zone (static data) requires valid file or it cannot load
        Else
            ' Headers are read only after the primary check, so a rejected zone keeps its
            ' settings.
            Settings.ParseRetroMFHeaders(txt)   ' but the settings should have been preserved in the headers
        End If

        ' Store records; they attach themselves to the zone.
        LoadRecords(recs)

        Return True
    End Function

    Friend Sub LoadRecords(recs As IEnumerable(Of DNSRecord))
        ' This replaces the whole store, dropping previous records rather than merging.
        _Records = New DnsRecStoreZoneLive(Name, recs)
    End Sub

End Class

' Upgrades an old v. 5.x data folder to a v. 9 database in place. Main checks the folder, reads
' the old options, default zone settings, IP blocks and zone groups, then creates the database and
' saves each of them, followed by zone files and plug-in state. Every step has its own Try block,
' and any failure prints an error and jumps to ExitOrError, skipping all later steps. Old files
' and the zone folder are moved into a v5-backup subfolder only after every database step has
' succeeded. Module-level fields hold the data folder path and the loaded options shared by these
' steps.
Imports System.Security.Cryptography
Imports System.Xml

Module Module1
    ''' <summary>
    ''' Kept without a trailing backslash, because every path below is built by appending "\" and a
    ''' file name.
    ''' </summary>
    Public AppDataDir As String
    Public AppOptions As SDNSMainOptions
    Friend AppZoneGroups As ZoneGroups
    Friend AppPlugInsSettings As PlugInsSettings
    Friend SHA1Provider As New SHA1Managed

    ''' <summary>
    ''' Every path, success or error, ends at ExitOrError, which closes the database, waits for a
    ''' key press and returns 0.
    ''' </summary>
    Public Function Main(args() As String) As Integer

        Console.WriteLine("Simple DNS Plus v. 5.x to v. 9.0 data file upgrader")
        Console.WriteLine("---------------------------------------------------")

        ' A folder path containing spaces must be quoted so that it arrives as a single argument.
        If args.Count > 1 Then
            Console.WriteLine("ERROR: Too many arguments. Only one (optional) arguments accepted (Data folder).")
            GoTo ExitOrError
        End If

        'Detect enviroment
        If args.Count = 1 Then
            'user specified arg to data folder
            AppDataDir = args(0)
            ' Only one trailing backslash is removed, so "D:\Data\" becomes "D:\Data" and later
            ' joins to "D:\Data\sdnsplus.config.xml" without a doubled separator.
            If AppDataDir.EndsWith("\") Then AppDataDir = AppDataDir.Substring(0, AppDataDir.Length - 1)
        Else
            'get default data dir for this platform
            AppDataDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZALRERIX Software\Simple DNS Plus"
        End If
        If Not My.Computer.FileSystem.DirectoryExists(AppDataDir) Then
            Console.WriteLine("ERROR: Application data folder (" & AppDataDir & ") does not exist.")
            GoTo ExitOrError
        End If
        Console.WriteLine("Processing application data folder: " & AppDataDir)
        Dim fn As String = AppDataDir & "\sdnsplus.config.xml"
        If Not My.Computer.FileSystem.FileExists(fn) Then
            Console.WriteLine("ERROR: Simple DNS Plus v. 5.x configuration file (" & fn & ") does not exist.")
            GoTo ExitOrError
        End If
        fn = AppDataDir & "\sdnsplus.db"
        ' Refusing to run when the new database file already exists keeps an upgraded folder from
        ' being converted a second time.
        If My.Computer.FileSystem.FileExists(fn) Then
            Console.WriteLine("ERROR: Simple DNS Plus v. 6+ database file (" & fn & ") already exists.")
            GoTo ExitOrError
        End If

        'Load old config (not migrating XML yet because reasons)
        Console.WriteLine("- Reading v. 5.x configuration file...")
        ' All old data is read before the database is created, so a read failure stops the run
        ' before any database work begins.
        Try
            AppOptions = SDNSMainOptions.Load_RETRO()
        Catch ex As Exception
            Console.WriteLine("ERROR: Loading options: " & ex.Message)
            GoTo ExitOrError
        End Try
        'see if ZoneFilePath no longer exists... May default to appdatadir to cope with name change of ProgramData in the wild ilk
        'Original 5.x name was "C:\ProgramData\ZALRERIX Software\Simple DNS Plus\ZoneFiles"
        Dim OldZoneFilePath As String = AppOptions.ZoneFilePath_RETRO
        ' Example: if the saved path is the hard-coded default but the data folder is D:\Data, the
        ' loop retries with D:\Data\ZoneFiles. If that folder is missing too, the path no longer
        ' equals the default, so the Else branch reports the originally saved path and exits. Any
        ' other missing path fails on the first pass.
        Do Until My.Computer.FileSystem.DirectoryExists(OldZoneFilePath)
            If OldZoneFilePath = "C:\ProgramData\ZALRERIX Software\Simple DNS Plus\ZoneFiles" AndAlso AppDataDir <> "C:\ProgramData\ZALRERIX Software\Simple DNS Plus" Then
                'there are weird cases of folks somehow moving the ProgramData folder and hosing the ZoneFilePath setting
                'let's help those folks pick up the pieces
                OldZoneFilePath = AppDataDir & "\ZoneFiles"
            Else
                Console.WriteLine("ERROR: v. 5.x zone file folder (" & AppOptions.ZoneFilePath_RETRO & ") does not exist.")
                GoTo ExitOrError
            End If
        Loop
        ' Writing the resolved folder back means the named.root copy and the final folder move use
        ' the folder that was actually found.
        AppOptions.ZoneFilePath_RETRO = OldZoneFilePath
        Console.WriteLine("- Reading v. 5.x default zone settings...")
        Dim DefaultZoneData As ZoneDefaultSettings
        Try
            DefaultZoneData = ZoneDefaultSettings.Load_RETRO()
        Catch ex As Exception
            Console.WriteLine("ERROR: Reading v. 5.x default zone settings: " & ex.Message)
            GoTo ExitOrError
        End Try
        Console.WriteLine("- Reading v. 5.x IP address blocks...")
        Dim OldIPBlocks As IPBlockConfig
        Try
            OldIPBlocks = IPBlockConfig.Load_RETRO()
        Catch ex As Exception
            Console.WriteLine("ERROR: Reading v. 5.x IP address blocks: " & ex.Message)
            GoTo ExitOrError
        End Try
        Console.WriteLine("- Reading v. 5.x zone groups...")
        Dim OldZoneGroups As ZoneGroups
        Try
            OldZoneGroups = ZoneGroups.Load_RETRO()
        Catch ex As Exception
            Console.WriteLine("ERROR: Reading v. 5.x zone groups: " & ex.Message)
            GoTo ExitOrError
        End Try

        'Initialize and open v. 9 db
        Console.WriteLine("- Creating v. 9 database...")
        Try
            ' Every save step below writes into the database opened here, in a fixed order.
            MyDatabase.CreateAndOpen()
        Catch ex As Exception
            Console.WriteLine("ERROR: Creating v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try

        Console.WriteLine("- Saving options to v. 9 database...")
        Try
            AppOptions.SaveToDB()
        Catch ex As Exception
            Console.WriteLine("ERROR: Saving options to v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try
        Console.WriteLine("- Saving plug-in settings to v. 9 database...")
        Try
            AppPlugInsSettings.SaveToDB()
        Catch ex As Exception
            Console.WriteLine("ERROR: Saving plug-in settings to v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try
        Console.WriteLine("- Saving default zone settings to v. 9 database...")
        Try
            DefaultZoneData.SaveToDB()
        Catch ex As Exception
            Console.WriteLine("ERROR: Saving default zone settings to v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try
        Console.WriteLine("- Saving IP address blocks to v. 9 database...")
        Try
            OldIPBlocks.SaveToDB()
        Catch ex As Exception
            Console.WriteLine("ERROR: Saving address blocks to v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try
        Console.WriteLine("- Saving zone groups to v. 9 database...")
        Try
            OldZoneGroups.SaveToDB()
        Catch ex As Exception
            Console.WriteLine("ERROR: Saving zone groups to v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try
        'Zone Files
        Console.WriteLine("- Copying zone files into v. 9 database...")
        Try
            MyDatabase.LoadZones_RETRO()
        Catch ex As Exception
            Console.WriteLine("ERROR: Copying zone files into v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try
        'Plug-In Settings Files
        Console.WriteLine("- Copying plug-in state into v. 9 database...")
        Try
            ' A missing or unreadable plugin_state.xml is skipped inside this call, but a
            ' malformed plug-in ID throws and ends the run here.
            UpgradePlugInState()
        Catch ex As Exception
            Console.WriteLine("ERROR: Copying plug-in state into v. 9 database: " & ex.Message)
            GoTo ExitOrError
        End Try
        'The names.root file -if there is one
        Console.WriteLine("- Copying names.root file...")
        fn = AppOptions.ZoneFilePath_RETRO & "\named.root"
        Try
            ' A missing named.root only produces a warning. CopyFile without the overwrite flag
            ' also throws if the destination already exists, which is reported the same way.
            My.Computer.FileSystem.CopyFile(fn, AppDataDir & "\named.root")
        Catch ex As Exception
            Console.WriteLine("WARNING: named.root file (" & fn & ") could not be copied: " & ex.Message)
        End Try

        'okay, made it, now MOVE some stuff to a backup
        Dim bfn As String = AppDataDir & "\v5-backup"
        Console.WriteLine("- Creating backup directory: " & bfn)
        Try
            My.Computer.FileSystem.CreateDirectory(bfn)
        Catch ex As Exception
            Console.WriteLine("ERROR: Could not create backup directory: " & ex.Message)
            ' When the backup folder cannot be created, nothing is moved, the old files stay in
            ' place, and the run still reports success.
            GoTo Success
        End Try
        For Each fn In {"sdnsplus.config.xml", "editrecs.config.xml", "license.xml", "plugin_state.xml", "ip_blocking.config.xml"}
            Console.WriteLine("- Moving file """ & fn & """ to backup directory")
            Try
                ' A file that is missing, or whose destination already exists, gives only a
                ' warning, and the loop continues with the next name.
                My.Computer.FileSystem.MoveFile(AppDataDir & "\" & fn, bfn & "\" & fn)
            Catch ex As Exception
                Console.WriteLine("WARNING: Could not move file """ & fn & """ to backup directory: " & ex.Message)
            End Try
        Next
        'include historic plugin config files
        For Each fn In New List(Of String)(My.Computer.FileSystem.GetFiles(AppDataDir, FileIO.SearchOption.SearchTopLevelOnly, "plugin_*"))
            ' GetFiles returns full paths. Reducing each one to its bare name lets the move reuse
            ' the same source and destination expressions as the loop above.
            fn = IO.Path.GetFileName(fn)
            ' The "plugin_*" pattern also matches names such as plugin_state.xml, so only names
            ' ending in ".config" are moved here.
            If fn.EndsWith(".config") Then
                Console.WriteLine("- Moving file """ & fn & """ to backup directory")
                Try
                    My.Computer.FileSystem.MoveFile(AppDataDir & "\" & fn, bfn & "\" & fn)
                Catch ex As Exception
                    Console.WriteLine("WARNING: Could not move file """ & fn & """ to backup directory: " & ex.Message)
                End Try
            End If
        Next
        Console.WriteLine("- Moving folder """ & AppOptions.ZoneFilePath_RETRO & """ to backup directory")
        Try
            ' The option is updated only if the move succeeds, so on failure it still points at
            ' the folder left in place.
            My.Computer.FileSystem.MoveDirectory(AppOptions.ZoneFilePath_RETRO, bfn & "\ZoneFiles")
            AppOptions.ZoneFilePath_RETRO = bfn & "\ZoneFiles"
        Catch ex As Exception
            Console.WriteLine("WARNING: Could not move folder """ & AppOptions.ZoneFilePath_RETRO & """ to backup directory: " & ex.Message)
        End Try

' Reached either by falling through after the folder move or by the jump taken when the backup
' folder could not be created.
Success:
        Console.WriteLine("SUCCESS! Upgrade complete.")

ExitOrError:
        ' Also runs after errors that happen before CreateAndOpen was ever called.
        MyDatabase.Close()
        Console.WriteLine("--- Press any key to continue ---")
        Console.ReadKey()

        Return 0
    End Function

    ''' <summary>
    ''' Inserts one pluginstate row for each GetHostPlugIn or PlugIn child of the root "config"
    ''' element that has an ID attribute. If the file cannot be loaded or parsed, it returns without
    ''' writing anything.
    ''' </summary>
    Private Sub UpgradePlugInState()
        'REALLY!!! why was this stuff not just included in the config file???
        Dim pi_defs_doc As New XmlDocument
        Dim pi_defs_elem As XmlElement
        Try
            pi_defs_doc.Load(AppDataDir & "\plugin_state.xml")
            pi_defs_elem = pi_defs_doc.Item("config")
        Catch
            Return
        End Try

        Dim v5_1_pis_ver As New Version(JHXML.GetAttrStr(pi_defs_elem, "Version", "1.0.0"))

        Dim olNode As XmlElement
        Dim xID As Guid
        Dim xValue As String

        For Each olNode In JHXML.GetChildElementsByName(pi_defs_elem, "GetHostPlugIn")
            If olNode.HasAttribute("ID") Then
                ' A malformed ID makes New Guid throw FormatException, which ends the method and
                ' leaves any rows already inserted. ToString writes the ID in the standard
                ' lowercase hyphenated form, whatever casing the file used.
                xID = New Guid(olNode.GetAttribute("ID"))
                ' GetHostPlugIn entries keep their inner markup, whereas PlugIn entries below keep
                ' only their text. For content a&amp;b, InnerXml stores "a&amp;b" but InnerText
                ' stores "a&b".
                xValue = olNode.InnerXml
                MyDatabase.ExecuteNonQuery(
                    "INSERT INTO pluginstate (id,state) VALUES(@p1,@p2)",
                    xID.ToString(), xValue)
            End If
        Next
        For Each olNode In JHXML.GetChildElementsByName(pi_defs_elem, "PlugIn")
            If olNode.HasAttribute("ID") Then
                xID = New Guid(olNode.GetAttribute("ID"))
                xValue = olNode.InnerText
                MyDatabase.ExecuteNonQuery(
                    "INSERT INTO pluginstate (id,state) VALUES(@p1,@p2)",
                    xID.ToString(), xValue)
            End If
        Next
    End Sub

    'Simple way to call something for every element in a collection
    <Runtime.CompilerServices.Extension>
    Public Sub ForEach(Of T)(col As IEnumerable(Of T), doAction As Action(Of T))
        ' Runs the action on the elements in enumeration order; an exception thrown by the action
        ' stops the loop at that element.
        For Each o As T In col
            doAction.Invoke(o)
        Next
    End Sub
End Module

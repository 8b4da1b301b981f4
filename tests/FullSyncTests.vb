' The source tables of the full sync, in the PostgreSQL database the SQL Server stand-in
' (stubs/TdsServer, started by .ci/services.sh) serves as the SQL Server database "fullsync_sources",
' and one PostgreSQL and one MariaDB repository, made once for the class.
Public Class FullSyncFixture

    ''' <summary>
    ''' Field initializers run before the constructor body, so these strings are set before the
    ''' source database is built below. xUnit creates one fixture and hands the same instance to
    ''' each test in FullSyncTests.
    ''' </summary>
    Public ReadOnly PgRepo As String = NewPgRepository("fullsync_repo")
    Public ReadOnly MyRepo As String = NewMyRepository("fullsync_repo")
    Public ReadOnly Sources As String = PgOdbc("fullsync_sources")

    Public Sub New()
        NewPgDatabase("fullsync_sources")
        ' The tables live in a dbo schema so that source names such as dbo.tbComputerTarget
        ' resolve in the same form the sync calls use.
        Exec(Sources, "CREATE SCHEMA dbo")
        Exec(Sources, "CREATE TABLE dbo.tbComputerTarget (TargetID int, ComputerID varchar(255), LastSyncTime timestamp, LastReportedStatusTime timestamp, IPAddress varchar(40), FullDomainName varchar(255), ComputerMake varchar(64), ComputerModel varchar(64), BiosVersion varchar(64), IsRegistered boolean, OSDescription varchar(255))")
        ' Tests only delete and insert rows and never recreate these tables. The INSERTs without a
        ' column list in RunFullSyncTwice depend on the exact column count and order given here,
        ' for example eight columns for dbo.devices.
        Exec(Sources, "CREATE TABLE dbo.devices (DeviceKey int, Name varchar(255), GUID varchar(128), ProductName varchar(100), fullDNSName varchar(255), discoveredName varchar(255), durableName varchar(255), wwName varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.CIM_LogicalDisk (LogicalDisk_LUID bigint, NodeID bigint, DeviceID varchar(64), SystemName varchar(255), Win32_FreeSpace bigint, Win32_Size bigint, Description varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.Scan (HostName varchar(255), IP varchar(255), MAC varchar(255), MACVendor varchar(255), OS varchar(255), ScanID int, ScansID int)")
        Exec(Sources, "CREATE TABLE dbo.Scans (CreatedOn timestamp, Profile varchar(255), ScansID int, ScanTarget varchar(255), ReadOnly int)")
        Exec(Sources, "CREATE TABLE dbo.STATUSCHANGES (CHECKID int, DATETIME timestamp, EXPLANATION varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.CHECKS (CHECKID int, CHECKNAME varchar(255))")
    End Sub

End Class

' SQL Server tables copied into the repository (sync_up_generic), then the whole run
' (run_full_sync_safe) with its merge scripts.
Public Class FullSyncTests
    Implements IClassFixture(Of FullSyncFixture)

    Private ReadOnly db As FullSyncFixture
    ''' <summary>
    ''' These credentials go to every sync call. The wrong-login case appends one character to
    ''' TdsPassword.
    ''' </summary>
    Private ReadOnly TdsUser As String = Setting("TDS_USER", "sync")
    Private ReadOnly TdsPassword As String = Setting("TDS_PASSWORD", "sync")

    Public Sub New(ByVal fixture As FullSyncFixture)
        db = fixture
    End Sub

    ''' <summary>
    ''' Any server type other than "PostgreSQL", including "MySQL", selects the MariaDB repository.
    ''' </summary>
    Private Function Repo(ByVal servertype As String) As String
        Return If(servertype = "PostgreSQL", db.PgRepo, db.MyRepo)
    End Function

    ' The rows replace the old ones (Deletion); a DateTime arrives as one, a boolean as 1/0, and
    ' a column the repository table lacks is added from the server's error message.
    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Sync_up_generic_replaces_a_repository_table_with_the_source_rows_and_adds_missing_columns(ByVal servertype As String)
        Dim log As EventLog = NewEventLog()
        ' since holds the entry count before the run, so Messages(log, since) returns only what
        ' this test wrote, even if the log already holds older entries.
        Dim since As Integer = log.Entries.Count
        ' The Npgsql string for fullsync_repo is passed for both server types. Only the second
        ' argument follows servertype.
        Dim engine As SyncEngineClass = NewEngine(servertype, Repo(servertype), PgNpgsql("fullsync_repo"), log)
        Exec(db.Sources, "DELETE FROM dbo.tbComputerTarget")
        ' Row 7 carries a timestamp and true. Row 8 carries a NULL time, false and a NULL
        ' description, so a single run covers both boolean values and NULL passing.
        Exec(db.Sources, "INSERT INTO dbo.tbComputerTarget (TargetID, ComputerID, LastSyncTime, FullDomainName, IsRegistered, OSDescription) VALUES (7, 'c7', '2024-05-06 17:08:09', 'pc07.example.test', true, 'Server 2019'), (8, 'c8', NULL, 'pc08.example.test', false, NULL)")
        Exec(Repo(servertype), "DELETE FROM wsus")
        ' The old row with TargetID 1 must not survive. The final True on the call below requests
        ' deletion, so only rows 7 and 8 may remain.
        Exec(Repo(servertype), "INSERT INTO wsus (TargetID, ComputerID, FullDomainName) VALUES (1, 'old', 'old.example.test')")

        ' The arguments are server, database, user, password, source (a table name here, a query
        ' in the next test), repository table and the deletion flag.
        engine.sync_up_generic("localhost", "fullsync_sources", TdsUser, TdsPassword, "dbo.tbComputerTarget", "wsus", True)

        ' On failure NoErrors puts the joined messages in the assertion text, so any unexpected
        ' log entry appears in the test output.
        NoErrors(Messages(log, since))
        Dim got As List(Of Object()) = Rows(Repo(servertype), "SELECT TargetID, ComputerID, LastSyncTime, FullDomainName, IsRegistered, OSDescription FROM wsus ORDER BY TargetID")
        Assert.Equal(2, got.Count)
        ' Comparing through ToString keeps the check independent of the numeric type each driver
        ' returns.
        Assert.Equal("7", got(0)(0).ToString())
        ' The source timestamp must arrive as the same DateTime, with no shift.
        Assert.Equal(New DateTime(2024, 5, 6, 17, 8, 9), got(0)(2))
        Assert.Equal("pc07.example.test", got(0)(3))
        ' IsRegistered true must be stored as 1, and the false of row 8 as 0.
        Assert.Equal("1", got(0)(4).ToString())
        Assert.Equal("Server 2019", got(0)(5))
        Assert.Equal("0", got(1)(4).ToString())
        ' The NULL description comes back as DBNull, whose ToString gives the empty string.
        Assert.Equal("", got(1)(5).ToString())
    End Sub

    ' On PostgreSQL: a row the repository table refuses (a NULL in a NOT NULL column) is reported
    ' and the rows after it are still copied.
    <Fact>
    Public Sub Sync_up_generic_reports_a_refused_row_and_copies_the_others()
        Dim log As EventLog = NewEventLog()
        Dim since As Integer = log.Entries.Count
        Dim engine As SyncEngineClass = NewEngine("PostgreSQL", db.PgRepo, PgNpgsql("fullsync_repo"), log)
        Exec(db.Sources, "DELETE FROM dbo.devices")
        ' Row 2 has a NULL Name, which the NOT NULL column below rejects. Rows 1 and 3 must still
        ' be copied.
        Exec(db.Sources, "INSERT INTO dbo.devices (DeviceKey, Name) VALUES (1, 'A'), (2, NULL), (3, 'C')")
        ' The table is dropped and recreated so its NOT NULL rule holds whatever earlier runs left
        ' behind.
        Exec(db.PgRepo, "DROP TABLE IF EXISTS fullsync_strict")
        Exec(db.PgRepo, "CREATE TABLE fullsync_strict (devicekey int, name varchar(255) NOT NULL)")

        ' Here the source is a query, not a table name. ORDER BY makes the refused row the middle
        ' one, so the test checks rows both before and after it.
        engine.sync_up_generic("localhost", "fullsync_sources", TdsUser, TdsPassword, "SELECT DeviceKey, Name FROM dbo.devices ORDER BY DeviceKey", "fullsync_strict", True)

        Assert.Equal("1|A,3|C", Scalar(db.PgRepo, "SELECT string_agg(devicekey || '|' || name, ',' ORDER BY devicekey) FROM fullsync_strict"))
        ' Single requires exactly one logged message for the whole call, and that message must
        ' name the not-null violation.
        Assert.Contains("not-null", Messages(log, since).Single())
    End Sub

    ' A source that refuses the connection (after the client's 60 s of retries), refuses the
    ' login or fails the query leaves the repository table as it was, even with Deletion.
    <Fact>
    Public Sub Sync_up_generic_leaves_the_repository_as_it_was_when_the_source_fails()
        Dim engine As SyncEngineClass = NewEngine("PostgreSQL", db.PgRepo, PgNpgsql("fullsync_repo"), NewEventLog())
        Exec(db.PgRepo, "DELETE FROM insightmanager")
        ' The lone KEEP row is the marker: any of the three failing calls that deleted before
        ' failing would remove it.
        Exec(db.PgRepo, "INSERT INTO insightmanager (Name, discoveredName, durableName, wwName) VALUES ('KEEP', 'k', 'k', 'k')")

        ' The server,port form names port 1 instead of the default, so the connection is refused.
        engine.sync_up_generic("localhost,1", "fullsync_sources", TdsUser, TdsPassword, "dbo.devices", "insightmanager", True)
        ' The appended "x" makes the password wrong, so the login fails.
        engine.sync_up_generic("localhost", "fullsync_sources", TdsUser, TdsPassword & "x", "dbo.devices", "insightmanager", True)
        ' The fixture never creates dbo.nosuchtable, so the query fails after a successful login.
        engine.sync_up_generic("localhost", "fullsync_sources", TdsUser, TdsPassword, "dbo.nosuchtable", "insightmanager", True)

        ' string_agg over every name yields exactly "KEEP" only when that row is still the table's
        ' only row.
        Assert.Equal("KEEP", Scalar(db.PgRepo, "SELECT string_agg(name, ',') FROM insightmanager"))
    End Sub

    ' Source rows for every source of the full sync, empty repository tables but one known system,
    ' settings that turn on every update server, hardware manager, scanner and monitor source (all at
    ' the stand-in, one source column NULL), the directory (no directory listed) and the merge scripts;
    ' then two runs, the second finding no newer checks.
    ' Returns the messages shown that are not the run's steps.
    Private Function RunFullSyncTwice(ByVal servertype As String, ByVal tables As String()) As List(Of String)
        ' All seven source tables are emptied in one call, so the inserts below are the only rows
        ' each source returns.
        Exec(db.Sources, "DELETE FROM dbo.tbComputerTarget; DELETE FROM dbo.devices; DELETE FROM dbo.CIM_LogicalDisk; DELETE FROM dbo.Scan; DELETE FROM dbo.Scans; DELETE FROM dbo.STATUSCHANGES; DELETE FROM dbo.CHECKS")
        Exec(db.Sources, "INSERT INTO dbo.tbComputerTarget (TargetID, ComputerID, LastSyncTime, LastReportedStatusTime, IPAddress, FullDomainName, ComputerMake, ComputerModel, IsRegistered) VALUES (1, 'c1', '2024-05-06 10:00', '2024-05-07 11:00', '10.0.0.1', 'pc01.example.test', 'Make', 'Model', true)")
        Exec(db.Sources, "INSERT INTO dbo.devices VALUES (1, 'PC02', 'g2', 'Server', 'pc02.example.test', 'pc02', 'pc02', 'pc02')")
        Exec(db.Sources, "INSERT INTO dbo.CIM_LogicalDisk VALUES (1, 1, 'C:', 'PC02', 5000, 10000, 'Local Disk')")
        Exec(db.Sources, "INSERT INTO dbo.Scan VALUES ('pc03', '10.0.0.3', '00-11-22-33-44-55', 'Vendor', 'Windows', 1, 1)")
        ' ReadOnly is the NULL source column. The PostgreSQL test later expects one nss_scans row
        ' with readonly IS NULL.
        Exec(db.Sources, "INSERT INTO dbo.Scans VALUES ('2024-05-01', 'full', 1, '10.0.0.0/24', NULL)")
        Exec(db.Sources, "INSERT INTO dbo.CHECKS VALUES (1, 'PC01 Disk Space C:'), (2, 'PC01 CPU')")
        ' CHECKID 1 has two drive C: changes, two days apart, which become the two nsm_disk rows.
        ' The CPU row must not appear in nsm_disk.
        Exec(db.Sources, "INSERT INTO dbo.STATUSCHANGES VALUES (1, '2024-05-06 08:00', 'Drive C: free space 3000 MB of 10000 MB'), (1, '2024-05-08 08:00', 'Drive C: free space 2000 MB of 10000 MB'), (2, '2024-05-08 09:00', 'CPU free space 5 MB')")
        ' The numbered staging tables are emptied for both server types, in addition to the tables
        ' the caller lists.
        For Each table As String In tables.Concat({"nss2", "nss2_scans", "nss3", "nss3_scans", "nsm2_disk", "nsm2_disk_space", "nsm3_disk", "nsm3_disk_space", "insight2_disk_space"})
            Exec(Repo(servertype), "DELETE FROM " & table)
        Next
        ' PC01 starts with in_ad 1. Both tests expect in_ad 0 for PC01 after the runs.
        Exec(Repo(servertype), "INSERT INTO systems (name, added, in_ad) VALUES ('PC01', now(), 1)")
        ' Every update flag is on, so each polling step must appear in the log in the order
        ' checked below.
        Dim settings As New config
        settings.UpdateWSUS = True
        settings.UpdateSIM = True
        settings.UpdateNSS = True
        settings.UpdateNSM = True
        settings.RunScripts = True
        settings.UpdateADU = True
        settings.UpdateADC = True
        settings.WSUSactive1 = True : settings.WSUSserver1 = "localhost" : settings.WSUSdatabase1 = "fullsync_sources" : settings.WSUSusername1 = TdsUser : settings.WSUSpassword1 = TdsPassword
        ' This source uses the server,port form with an explicit port, while the other sources use
        ' plain localhost.
        settings.IMactive1 = True : settings.IMserver1 = "localhost,1433" : settings.IMdatabase1 = "fullsync_sources" : settings.IMusername1 = TdsUser : settings.IMpassword1 = TdsPassword
        settings.NSSactive1 = True : settings.NSSserver1 = "localhost" : settings.NSSdatabase1 = "fullsync_sources" : settings.NSSusername1 = TdsUser : settings.NSSpassword1 = TdsPassword
        settings.NSMactive1 = True : settings.NSMserver1 = "localhost" : settings.NSMdatabase1 = "fullsync_sources" : settings.NSMusername1 = TdsUser : settings.NSMpassword1 = TdsPassword
        settings.WSUSactive2 = True : settings.WSUSserver2 = "localhost" : settings.WSUSdatabase2 = "fullsync_sources" : settings.WSUSusername2 = TdsUser : settings.WSUSpassword2 = TdsPassword
        settings.IMactive2 = True : settings.IMserver2 = "localhost" : settings.IMdatabase2 = "fullsync_sources" : settings.IMusername2 = TdsUser : settings.IMpassword2 = TdsPassword
        settings.NSSactive2 = True : settings.NSSserver2 = "localhost" : settings.NSSdatabase2 = "fullsync_sources" : settings.NSSusername2 = TdsUser : settings.NSSpassword2 = TdsPassword
        settings.NSSactive3 = True : settings.NSSserver3 = "localhost" : settings.NSSdatabase3 = "fullsync_sources" : settings.NSSusername3 = TdsUser : settings.NSSpassword3 = TdsPassword
        settings.NSMactive2 = True : settings.NSMserver2 = "localhost" : settings.NSMdatabase2 = "fullsync_sources" : settings.NSMusername2 = TdsUser : settings.NSMpassword2 = TdsPassword
        settings.NSMactive3 = True : settings.NSMserver3 = "localhost" : settings.NSMdatabase3 = "fullsync_sources" : settings.NSMusername3 = TdsUser : settings.NSMpassword3 = TdsPassword
        ' The settings are stored in the repository because the engine below is created with
        ' loadsettings:=True.
        StoreSettings(Repo(servertype), servertype, settings)
        Dim log As EventLog = NewEventLog()
        Dim since As Integer = log.Entries.Count
        Dim folder As String = Environment.CurrentDirectory
        ' For the two runs the current directory is the test assembly's folder. Finally restores
        ' it even if a run throws, so other tests keep the original directory.
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(GetType(FullSyncTests).Assembly.Location)
        Try
            Dim engine As SyncEngineClass = NewEngine(servertype, Repo(servertype), PgNpgsql("fullsync_repo"), log, loadsettings:=True)
            engine.run_full_sync_safe()
            ' nsm_disk still holds exactly two rows afterwards, so this second run adds none.
            engine.run_full_sync_safe()
        Finally
            Environment.CurrentDirectory = folder
        End Try
        ' The second update server and hardware manager add to the first's tables; the other sources have their own.
        Assert.Equal("2|2|1|1|1|1|1|2|2|6", String.Join("|", Rows(Repo(servertype), "SELECT (SELECT count(*) FROM wsus), (SELECT count(*) FROM insightmanager), (SELECT count(*) FROM insight2_disk_space), (SELECT count(*) FROM nss2), (SELECT count(*) FROM nss3), (SELECT count(*) FROM nss2_scans), (SELECT count(*) FROM nss3_scans), (SELECT count(*) FROM nsm2_disk), (SELECT count(*) FROM nsm3_disk), (SELECT count(*) FROM disk_space_history)")(0)))
        Dim steps As String() = {"Polling WSUS", "Polling HP SIM", "Polling NSS", "Polling NSM", "Polling Active Directory Users", "Polling Active Directory Computers", "Running Merge Scripts"}
        Dim shown As List(Of String) = Messages(log, since)
        ' steps concatenated with itself expects the seven messages exactly twice, in order, each
        ' prefixed "Sync Service: ". A missing, extra or reordered step fails the comparison.
        Assert.Equal(steps.Concat(steps).Select(Function(m) "Sync Service: " & m), shown.Where(Function(m) steps.Any(Function(x) m.EndsWith(x))))
        ' Every other message is returned, so callers can require the list to be empty through
        ' NoErrors.
        Return shown.Where(Function(m) Not steps.Any(Function(x) m.EndsWith(x))).ToList()
    End Function

    ' The full sync on PostgreSQL: staging tables, then systems (new names, in_* flags, lastseen, details),
    ' nsm_disk (whose max(datetime) limits the next run), disk history and disk statistics.
    <Fact>
    Public Sub Full_sync_fills_the_staging_tables_and_through_the_scripts_systems_and_disk_tables()
        ' The stats and history tables are in the list so their rows can come only from this run's
        ' scripts.
        NoErrors(RunFullSyncTwice("PostgreSQL", {"systems", "wsus", "insightmanager", "insight_disk_space", "nss", "nss_scans", "nsm_disk", "nsm_disk_space", "disk_space_history", "disk_space_history_im", "disk_stats_nsm", "disk_stats_im", "ad_computers"}))
        Assert.Equal("pc01.example.test|PC02|C:|pc03|1", String.Join("|", Rows(db.PgRepo, "SELECT (SELECT DISTINCT fulldomainname FROM wsus), (SELECT DISTINCT name FROM insightmanager), (SELECT deviceid FROM insight_disk_space), (SELECT hostname FROM nss), (SELECT count(*) FROM nss_scans WHERE readonly IS NULL)")(0)))
        Assert.Equal(0, CInt(Scalar(db.PgRepo, "SELECT count(*) FROM nsm_disk_space")))
        ' The current and total space come from the numbers in each explanation text, and dayonly
        ' is the date part of its timestamp.
        Assert.Equal("C:|3000|10000|2024-05-06,C:|2000|10000|2024-05-08", Scalar(db.PgRepo, "SELECT string_agg(concat_ws('|', drivename, current_space, total_space, dayonly), ',' ORDER BY datetime) FROM nsm_disk"))
        ' PC02 and PC03 are added by the runs, with pc03 stored as PC03. PC01's lastseen equals
        ' the later status change of CHECKID 1. PostgreSQL concat_ws skips NULL arguments, so a
        ' NULL brand leaves no trailing field, while coalesce keeps lastseen as an empty one.
        Assert.Equal("PC01|1|0|0|0|2024-05-08 08:00:00|Make,PC02|0|0|0|1|,PC03|0|0|1|0|", Scalar(db.PgRepo, "SELECT string_agg(concat_ws('|', name, in_wsus, in_ad, in_nss, in_hp, coalesce(to_char(lastseen, 'YYYY-MM-DD HH24:MI:SS'), ''), brand), ',' ORDER BY name) FROM systems"))
        ' Worked: free space falls from 3000 to 2000 over 2 days. That is 1000 / 2 = 500 per day,
        ' and 2000 / 500 = 4 days left.
        Assert.Equal("PC01|C:|3000|2000|2|500|4", Scalar(db.PgRepo, "SELECT string_agg(concat_ws('|', name, drivename, max_free_space, cur_free_space, datediff, dailygrowth, daysleft), ',') FROM disk_stats_nsm"))
        ' DISTINCT must yield a single value, so every row in the table carries these same
        ' figures.
        Assert.Equal("PC02|C:|5000|10000", Scalar(db.PgRepo, "SELECT DISTINCT concat_ws('|', name, drivename, free_space, total_space) FROM disk_space_history_im"))
        ' The only free-space reading is 5000, so max and current are equal and daysleft comes out
        ' 0.
        Assert.Equal("PC02|C:|5000|5000|0", Scalar(db.PgRepo, "SELECT concat_ws('|', name, drivename, max_free_space, cur_free_space, daysleft) FROM disk_stats_im"))
    End Sub

    ' The full sync on MariaDB, whose schema keeps systems, the monitor and scanner tables and the two history tables.
    <Fact>
    Public Sub Full_sync_on_MariaDB_runs_the_MySQL_scripts()
        ' No disk_stats tables are listed or checked for MariaDB.
        NoErrors(RunFullSyncTwice("MySQL", {"systems", "wsus", "insightmanager", "insight_disk_space", "nss", "nss_scans", "nsm_disk", "nsm_disk_space", "disk_space_history", "disk_space_history_im", "ad_computers"}))
        Assert.Equal(0, CInt(Scalar(db.MyRepo, "SELECT count(*) FROM nsm_disk_space")))
        Assert.Equal("C:|3000|10000|2024-05-06,C:|2000|10000|2024-05-08", Scalar(db.MyRepo, "SELECT GROUP_CONCAT(CONCAT_WS('|', drivename, current_space, total_space, dayonly) ORDER BY DATETIME) FROM nsm_disk"))
        ' Unlike the PostgreSQL query, COALESCE on brand keeps an empty field. CONCAT_WS still
        ' joins it, so PC02 and PC03 end with two bars.
        Assert.Equal("PC01|1|0|0|0|2024-05-08 08:00:00|Make,PC02|0|0|0|1||,PC03|0|0|1|0||", Scalar(db.MyRepo, "SELECT GROUP_CONCAT(CONCAT_WS('|', name, in_WSUS, in_AD, in_NSS, in_HP, COALESCE(lastseen, ''), COALESCE(brand, '')) ORDER BY name) FROM systems"))
        Assert.Equal("PC02|C:|5000|10000", Scalar(db.MyRepo, "SELECT DISTINCT CONCAT_WS('|', name, drivename, free_space, total_space) FROM disk_space_history_im"))
    End Sub

    Private Sub NoErrors(ByVal shown As List(Of String))
        ' The joined messages become the failure text, so the cause shows in the test output.
        Assert.True(shown.Count = 0, String.Join(vbLf, shown))
    End Sub

End Class

Imports System.IO

' Scripts, CSV files, merges and log files into the repositories.
<Collection("shared repository")>
Public Class ImportTests

    ''' <summary>
    ''' The "shared repository" collection shares RepositoryFixture with the other classes in it,
    ''' and xUnit does not run tests of one collection in parallel.
    ''' </summary>
    Private ReadOnly repo As RepositoryFixture
    ''' <summary>
    ''' xUnit creates a new instance for each test, so these initializers run again for every test.
    ''' </summary>
    Private ReadOnly log As EventLog = NewEventLog()
    Private ReadOnly folder As String = NewFolder("import_folder")

    Public Sub New(ByVal fixture As RepositoryFixture)
        repo = fixture
    End Sub

    Private Function Engine(ByVal servertype As String) As SyncEngineClass
        ' The Npgsql string always names shared_repo, whatever the server type.
        Return NewEngine(servertype, If(servertype = "PostgreSQL", repo.Pg, repo.My), PgNpgsql("shared_repo"), log)
    End Function

    ''' <summary>
    ''' Each argument is written as its own line, which lets a test split a statement or a quoted
    ''' CSV field across lines.
    ''' </summary>
    Private Function WriteFile(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim filename As String = Path.Combine(folder, name)
        File.WriteAllLines(filename, lines)
        Return filename
    End Function

    Private Function Values(ByVal odbc As String, ByVal sql As String) As List(Of String)
        ' Each row becomes its values joined by "|". Dates are formatted to the second and other
        ' values are trimmed, so padded columns and driver date types compare as plain text.
        Return Rows(odbc, sql).Select(Function(r) String.Join("|", r.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(v).Trim())))).ToList()
    End Function

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Script_runs_statements_spread_over_lines(ByVal servertype As String)
        Dim engine As SyncEngineClass = Me.Engine(servertype)
        Exec(MyConString, "DROP TABLE IF EXISTS import_script")
        ' Statements span line ends and a blank line. Both inserts must land, so a statement ends
        ' at its semicolon, not at the end of a line.
        engine.run_script(WriteFile("script.txt", "CREATE TABLE import_script (id integer,", "  name varchar(20));", "INSERT INTO import_script VALUES (1,", "'one');", "", "INSERT INTO import_script VALUES (2,'two');"))
        Assert.Equal({"1|one", "2|two"}, Values(MyConString, "SELECT id,name FROM import_script ORDER BY id"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Csv_rows_are_imported_and_a_missing_column_is_added(ByVal servertype As String)
        Dim engine As SyncEngineClass = Me.Engine(servertype)
        Exec(MyConString, "DROP TABLE IF EXISTS import_csv")
        Exec(MyConString, "CREATE TABLE import_csv (name varchar(255),city varchar(255))")
        Exec(MyConString, "INSERT INTO import_csv VALUES ('old','gone')")
        ' The header phone-no is not a column of import_csv, and the query reads phone_no. Dave's
        ' quoted field spans three lines that join into one value. The comma inside Alice's quotes
        ' and Carol's backslash stay literal, and True removes the old row.
        engine.Sync_CSV(WriteFile("people.csv", "name,city,phone-no", "Alice,""Paris, France"",555", "Dave,""Line one ", "line two ", "line three"",558", "Bob,Rome,556", "Carol,C:\temp,557"), "import_csv", True)
        Assert.Equal({"Alice|Paris, France|555", "Bob|Rome|556", "Carol|C:\temp|557", "Dave|Line one line two line three|558"}, Values(MyConString, "SELECT name,city,phone_no FROM import_csv ORDER BY name"))
    End Sub

    <Fact>
    Public Sub Merges_move_staged_addresses_logons_and_software_on_postgresql()
        Dim engine As SyncEngineClass = Me.Engine("PostgreSQL")
        ' All nine tables are emptied, so each merge starts from only the rows inserted below.
        For Each table As String In {"emailaddresses", "emailaddresses2", "emailaddressesdup", "ad_logons", "ad_logons2", "software", "software2", "softwarenew", "systems"}
            Exec(repo.Pg, "DELETE FROM " & table)
        Next
        Exec(repo.Pg, "INSERT INTO emailaddresses (emailaddress,displayname) VALUES ('keep@ex.test','Old'),('gone@ex.test','Gone')")
        Exec(repo.Pg, "INSERT INTO emailaddresses2 (emailaddress2,displayname2) VALUES ('keep@ex.test','New'),('new@ex.test','Newcomer'),('dup@ex.test','A'),('dup@ex.test','B')")
        engine.merge_ad_emails()
        Assert.Equal({"keep@ex.test|New", "new@ex.test|Newcomer"}, Values(repo.Pg, "SELECT emailaddress,displayname FROM emailaddresses ORDER BY 1"))
        Assert.Equal({"dup@ex.test|A", "dup@ex.test|B"}, Values(repo.Pg, "SELECT emailaddress,displayname FROM emailaddressesdup ORDER BY 2"))

        ' g1 is newer in ad_logons2 and takes DC2. g3 is newer in ad_logons and keeps DC1. g2
        ' exists only in the new set and is added, while g9 exists only in the old set and is
        ' removed.
        Exec(repo.Pg, "INSERT INTO ad_logons (objectguid,lastlogon,logonserver) VALUES ('g1','2026-01-01','DC1'),('g3','2026-03-01','DC1'),('g9','2026-01-01','DC1')")
        Exec(repo.Pg, "INSERT INTO ad_logons2 (objectguid2,lastlogon2,logonserver2) VALUES ('g1','2026-02-01','DC2'),('g2','2026-02-01','DC2'),('g3','2026-01-01','DC2')")
        engine.merge_ad_logons()
        Assert.Equal({"g1|DC2", "g2|DC2", "g3|DC1"}, Values(repo.Pg, "SELECT objectguid,logonserver FROM ad_logons ORDER BY 1"))

        Exec(repo.Pg, "INSERT INTO systems (name,added) VALUES ('PC1',now())")
        Exec(repo.Pg, "INSERT INTO software (system,software) VALUES ('PC1','OldApp'),('PC2','Orphan')")
        ' 'pc1'/'OLDAPP' matches the existing 'PC1'/'OldApp' regardless of case, so only NewApp
        ' counts as new. PC2, which is missing from systems, loses its row, software2 ends empty
        ' and PC1 gets a lastseen.
        Exec(repo.Pg, "INSERT INTO software2 (system2,software2) VALUES ('pc1','OLDAPP'),('PC1','NewApp')")
        engine.merge_software()
        Assert.Equal({"PC1|NewApp", "PC1|OldApp"}, Values(repo.Pg, "SELECT system,software FROM software ORDER BY 2"))
        Assert.Equal({"PC1|NewApp"}, Values(repo.Pg, "SELECT system,software FROM softwarenew"))
        Assert.Equal(0L, Convert.ToInt64(Scalar(repo.Pg, "SELECT count(*) FROM software2")))
        Assert.Equal(1L, Convert.ToInt64(Scalar(repo.Pg, "SELECT count(*) FROM systems WHERE lastseen IS NOT NULL")))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Web_log_is_imported_once_and_then_only_its_new_lines(ByVal servertype As String)
        ' Only the engine's creation is needed here. Its result is discarded, and the test works
        ' through MyConString and the IIS_Sync object.
        Engine(servertype)
        Exec(MyConString, "DROP TABLE IF EXISTS import_web")
        Exec(MyConString, "DELETE FROM iisimported")
        Dim lines As New List(Of String) From {"#Software: web server", "#Version: 1.0", "#Date: 2026-12-01 00:00:00",
            "#Fields: date time c-ip cs-username cs-method cs-uri-stem cs(User-Agent) sc-status ",
            "2026-12-01 10:00:01 10.0.0.1 PLANT\jsmith GET /index.htm Mozilla/5.0 200",
            "2026-12-01 10:00:02 10.0.0.2 - GET /logo.gif Googlebot/2.1 200"}
        Dim logfile As String = WriteFile("ex261201.log", lines.ToArray())
        ' The same object runs twice. After one appended line, the rerun must import only that
        ' line.
        Dim sync As New IIS_Sync With {.srcfile = logfile, .desttable = "import_web"}
        sync.Sync_IIS_safe()
        lines.Add("2026-12-02 00:04:51 10.0.0.3 - POST /form.asp Mozilla/5.0 302")
        File.WriteAllLines(logfile, lines)
        sync.Sync_IIS_safe()
        ' Any "/32" suffix is removed so the address text compares the same on both servers.
        Assert.Equal({"10.0.0.1|plant\jsmith|/index.htm|2026-12-01 10:00:01", "10.0.0.2|-|/logo.gif|2026-12-01 10:00:02", "10.0.0.3|-|/form.asp|2026-12-02 00:04:51"},
                     Values(MyConString, "SELECT c_ip,lower(cs_username),cs_uri_stem,time FROM import_web ORDER BY time").Select(Function(v) v.Replace("/32", "")).ToArray())
        ' One record exists for the table and file, and updatecount reaches 2 after the two
        ' imports.
        Assert.Equal({"import_web|" & logfile & "|2"}, Values(MyConString, "SELECT webname,filename,updatecount FROM iisimported"))
        Assert.Equal(0, sync.numerrors)
    End Sub

    <Fact>
    Public Sub Web_log_import_stops_with_its_error_when_the_repository_has_no_import_record()
        ' A fresh database with none of the repository's tables, so the iisimported lookup fails.
        NewEngine("PostgreSQL", NewPgDatabase("import_bare"), PgNpgsql("import_bare"), log)
        Dim since As Integer = log.Entries.Count
        Dim sync As New IIS_Sync With {.srcfile = WriteFile("ex_bare.log", "#Fields: date time c-ip ", "2026-12-01 10:00:01 10.0.0.1"), .desttable = "import_web"}
        sync.Sync_IIS_safe()
        Dim shown As List(Of String) = Messages(log, since)
        ' Exactly two messages are expected: the error naming iisimported, then the query that
        ' failed.
        Assert.Equal(2, shown.Count)
        Assert.Contains("iisimported", shown(0))
        Assert.StartsWith("Sync Service: The query was: ", shown(1))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Web_log_cleanup_removes_old_crawler_and_image_rows_and_keeps_image_visitors(ByVal servertype As String)
        Engine(servertype)
        Exec(MyConString, "DROP TABLE IF EXISTS import_clean")
        Exec(MyConString, "DROP TABLE IF EXISTS import_clean_rv")
        ' Rows under today's header fall within RetainDays, while the row under the earlier header
        ' falls outside 60 days.
        Dim today As String = Date.Today.ToString("yyyy-MM-dd")
        Dim logfile As String = WriteFile("ex_clean.log", "#Date: 2020-01-01 00:00:00", "#Fields: date time c-ip cs-uri-stem cs(User-Agent) ",
            "2020-01-01 09:00:00 10.0.0.2 /index.htm Mozilla/5.0", "#Date: " & today & " 00:00:00",
            today & " 09:00:00 10.0.0.1 /index.htm Mozilla/5.0", today & " 09:00:01 10.0.0.1 /photo.JPG Mozilla/5.0",
            today & " 09:00:02 10.0.0.9 /index.htm Googlebot/2.1")
        Dim sync As New IIS_Sync With {.srcfile = logfile, .desttable = "import_clean", .DeleteALL = True, .RetainDays = 60, .excludeJPG = True}
        sync.Sync_IIS_safe()
        Assert.Equal(4L, Convert.ToInt64(Scalar(MyConString, "SELECT count(*) FROM import_clean")))
        Dim sessions As String = If(servertype = "PostgreSQL", "SELECT count(*) FROM pg_stat_activity WHERE datname='shared_repo'", "SELECT count(*) FROM information_schema.processlist WHERE db='shared_repo'")
        ' Collecting, running finalizers and waiting lets connections left by the import close
        ' before the count, so the later equality measures only run_cleanups_safe.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Threading.Thread.Sleep(500)
        Dim opened As Long = Convert.ToInt64(Scalar(MyConString, sessions))
        sync.run_cleanups_safe()
        Threading.Thread.Sleep(500)
        ' The session count must match, so cleanup may leave no extra connection to shared_repo
        ' open.
        Assert.Equal(opened, Convert.ToInt64(Scalar(MyConString, sessions)))
        Assert.Equal({"10.0.0.1|/index.htm"}, Values(MyConString, "SELECT c_ip,cs_uri_stem FROM import_clean").Select(Function(v) v.Replace("/32", "")).ToArray())
        ' host() gives the PostgreSQL address as bare text. MariaDB stores it as plain text
        ' already.
        Assert.Equal({"10.0.0.1"}, Values(MyConString, If(servertype = "PostgreSQL", "SELECT host(ipaddressrv) FROM import_clean_rv", "SELECT ipaddressrv FROM import_clean_rv")))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Radius_log_lines_land_in_their_tables_and_a_rerun_imports_only_new_lines(ByVal servertype As String)
        Engine(servertype)
        Exec(MyConString, "DROP TABLE IF EXISTS iaslogs, iasdblogs")
        ' Emptying iasimported makes the first run treat the file as new.
        Exec(MyConString, "DELETE FROM iasimported")
        ' The unquoted comma line goes to iaslogs and the quoted lines go to iasdblogs, where the
        ' quotes keep the comma in "smith, dave" inside one field.
        Dim lines As New List(Of String) From {"10.0.0.5,PLANT\alice,12/01/2026,10:00:00,IAS,SRV1,4,10.0.0.5,6,2,4136,1,4142,0,61,15,5,7",
            """SRV1"",""IAS"",12/01/2026,10:00:01,2,""bob""", """SRV1"",""IAS"",12/01/2026,10:00:03,2,""smith, dave"""}
        Dim logfile As String = WriteFile("IN2612.log", lines.ToArray())
        Dim sync As New IAS_Sync With {.srcfile = logfile}
        sync.Sync_IAS_safe()
        ' The rerun must import only this appended line. Its row has empty service and packet type
        ' and no port.
        lines.Add("10.0.0.6,carol,12/01/2026,10:00:02,IAS,SRV1,4142,16")
        File.WriteAllLines(logfile, lines)
        sync.Sync_IAS_safe()
        Assert.Equal({"PLANT\alice|10.0.0.5|12/01/2026|10:00:00|IAS|SRV1|Framed|Accept-Request|IAS_SUCCESS|7", "carol|10.0.0.6|12/01/2026|10:00:02|IAS|SRV1|||IAS_AUTH_FAILURE|"},
                     Values(MyConString, "SELECT user_name,nas_ip_address,record_date,record_time,service_name,computer_name,service_type,packet_type,reason_code,nas_port FROM iaslogs ORDER BY id"))
        Assert.Equal({"SRV1|IAS|12/01/2026|10:00:01|Access-Accept|bob", "SRV1|IAS|12/01/2026|10:00:03|Access-Accept|smith, dave"}, Values(MyConString, "SELECT computername,servicename,record_date,record_time,packet_type,user_name FROM iasdblogs ORDER BY id"))
        Assert.Equal({logfile & "|5"}, Values(MyConString, "SELECT filename,numlines FROM iasimported"))
    End Sub
End Class

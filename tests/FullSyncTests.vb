Imports System.IO

' The source tables of the full sync, in the PostgreSQL database the SQL Server stand-in
' (stubs/TdsServer, started by .ci/services.sh) serves as the SQL Server database "i6_sources",
' and one PostgreSQL and one MariaDB repository, made once for the class.
Public Class FullSyncFixture

    Public ReadOnly PgRepo As String = PgOdbc("i6_repo")
    Public ReadOnly MyRepo As String = MyOdbc("i6_repo")
    Public ReadOnly Sources As String = PgOdbc("i6_sources")

    Public Sub New()
        NewEngine("PostgreSQL", PgOdbc("postgres"), PgNpgsql("postgres"), NewEventLog())
        NewPgDatabase("i6_sources")
        Exec(Sources, "CREATE SCHEMA dbo")
        Exec(Sources, "CREATE TABLE dbo.tbComputerTarget (TargetID int, ComputerID varchar(255), LastSyncTime timestamp, LastReportedStatusTime timestamp, IPAddress varchar(40), FullDomainName varchar(255), ComputerMake varchar(64), ComputerModel varchar(64), BiosVersion varchar(64), IsRegistered boolean, OSDescription varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.devices (DeviceKey int, Name varchar(255), GUID varchar(128), ProductName varchar(100), fullDNSName varchar(255), discoveredName varchar(255), durableName varchar(255), wwName varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.CIM_LogicalDisk (LogicalDisk_LUID bigint, NodeID bigint, DeviceID varchar(64), SystemName varchar(255), Win32_FreeSpace bigint, Win32_Size bigint, Description varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.Scan (HostName varchar(255), IP varchar(255), MAC varchar(255), MACVendor varchar(255), OS varchar(255), ScanID int, ScansID int)")
        Exec(Sources, "CREATE TABLE dbo.Scans (CreatedOn timestamp, Profile varchar(255), ScansID int, ScanTarget varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.STATUSCHANGES (CHECKID int, DATETIME timestamp, EXPLANATION varchar(255))")
        Exec(Sources, "CREATE TABLE dbo.CHECKS (CHECKID int, CHECKNAME varchar(255))")
        NewPgDatabase("i6_repo")
        Dim pg As New Create_DatabasesPG(PgRepo)
        pg.mynpgconstring = PgNpgsql("postgres")
        pg.mydatabasename = "i6_repo"
        pg.Run_CreatesPG()
        NewEngine("MySQL", MyOdbc(""), Nothing, NewEventLog())
        Exec(MyOdbc(""), "DROP DATABASE IF EXISTS i6_repo")
        sqldatabase = "i6_repo"
        Dim my As New Create_Databases(MyRepo, MyOdbc(""))
        my.Run_Creates()
    End Sub

End Class

' J7 and J8: SQL Server tables copied into the repository (sync_up_generic), then the whole run
' (run_full_sync_safe) with its merge scripts.
Public Class FullSyncTests
    Implements IClassFixture(Of FullSyncFixture)

    Private ReadOnly db As FullSyncFixture
    Private ReadOnly TdsUser As String = Setting("TDS_USER", "sync")
    Private ReadOnly TdsPassword As String = Setting("TDS_PASSWORD", "sync")

    Public Sub New(ByVal fixture As FullSyncFixture)
        db = fixture
    End Sub

    Private Function Repo(ByVal servertype As String) As String
        Return If(servertype = "PostgreSQL", db.PgRepo, db.MyRepo)
    End Function

    Private Sub NoMessages(ByVal log As EventLog, ByVal since As Integer)
        Dim shown As List(Of String) = Messages(log, since)
        Assert.True(shown.Count = 0, String.Join(vbLf, shown))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Sync_up_generic_replaces_a_repository_table_with_the_source_rows_and_adds_missing_columns(ByVal servertype As String)
        Dim log As EventLog = NewEventLog()
        Dim since As Integer = log.Entries.Count
        Dim engine As SyncEngineClass = NewEngine(servertype, Repo(servertype), PgNpgsql("i6_repo"), log)
        Exec(db.Sources, "DELETE FROM dbo.tbComputerTarget")
        Exec(db.Sources, "INSERT INTO dbo.tbComputerTarget (TargetID, ComputerID, LastSyncTime, FullDomainName, IsRegistered, OSDescription) VALUES (7, 'c7', '2024-05-06 17:08:09', 'pc07.example.test', true, 'Server 2019'), (8, 'c8', NULL, 'pc08.example.test', false, NULL)")
        Exec(Repo(servertype), "DELETE FROM wsus")
        Exec(Repo(servertype), "INSERT INTO wsus (TargetID, ComputerID, FullDomainName) VALUES (1, 'old', 'old.example.test')")

        engine.sync_up_generic("localhost", "i6_sources", TdsUser, TdsPassword, "dbo.tbComputerTarget", "wsus", True)

        NoMessages(log, since)
        Dim got As List(Of Object()) = Rows(Repo(servertype), "SELECT TargetID, ComputerID, LastSyncTime, FullDomainName, IsRegistered, OSDescription FROM wsus ORDER BY TargetID")
        Assert.Equal(2, got.Count)
        Assert.Equal("7", got(0)(0).ToString())
        Assert.Equal(New DateTime(2024, 5, 6, 17, 8, 9), got(0)(2))
        Assert.Equal("pc07.example.test", got(0)(3))
        Assert.Equal("1", got(0)(4).ToString())
        Assert.Equal("Server 2019", got(0)(5))
        Assert.Equal("0", got(1)(4).ToString())
        Assert.Equal("", got(1)(5).ToString())
    End Sub

End Class

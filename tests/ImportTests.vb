Imports System.IO

' J9, J10, J11, J18, J19: scripts, CSV files, merges and log files into the repositories.
<Collection("i3 repository")>
Public Class ImportTests

    Private ReadOnly repo As RepositoryFixture
    Private ReadOnly log As EventLog = NewEventLog()
    Private ReadOnly folder As String = NewFolder("i3_import")

    Public Sub New(ByVal fixture As RepositoryFixture)
        repo = fixture
    End Sub

    Private Function Engine(ByVal servertype As String) As SyncEngineClass
        Return NewEngine(servertype, If(servertype = "PostgreSQL", repo.Pg, repo.My), PgNpgsql("i3_repo"), log)
    End Function

    Private Function WriteFile(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim filename As String = Path.Combine(folder, name)
        File.WriteAllLines(filename, lines)
        Return filename
    End Function

    Private Function Values(ByVal odbc As String, ByVal sql As String) As List(Of String)
        Return Rows(odbc, sql).Select(Function(r) String.Join("|", r.Select(Function(v) Convert.ToString(v).Trim()))).ToList()
    End Function

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Script_runs_statements_spread_over_lines(ByVal servertype As String)
        Dim engine As SyncEngineClass = Me.Engine(servertype)
        Exec(MyConString, "DROP TABLE IF EXISTS i3_script")
        engine.run_script(WriteFile("script.txt", "CREATE TABLE i3_script (id integer,", "  name varchar(20));", "INSERT INTO i3_script VALUES (1,", "'one');", "", "INSERT INTO i3_script VALUES (2,'two');"))
        Assert.Equal({"1|one", "2|two"}, Values(MyConString, "SELECT id,name FROM i3_script ORDER BY id"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub Csv_rows_are_imported_and_a_missing_column_is_added(ByVal servertype As String)
        Dim engine As SyncEngineClass = Me.Engine(servertype)
        Exec(MyConString, "DROP TABLE IF EXISTS i3_csv")
        Exec(MyConString, "CREATE TABLE i3_csv (name varchar(255),city varchar(255))")
        Exec(MyConString, "INSERT INTO i3_csv VALUES ('old','gone')")
        engine.Sync_CSV(WriteFile("people.csv", "name,city,phone-no", "Alice,""Paris, France"",555", "Bob,Rome,556"), "i3_csv", True)
        Assert.Equal({"Alice|Paris, France|555", "Bob|Rome|556"}, Values(MyConString, "SELECT name,city,phone_no FROM i3_csv ORDER BY name"))
    End Sub
End Class

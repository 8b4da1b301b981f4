' The repository schemas and the trial licence check.
Public Class RepositoryCreationTests

    ''' <summary>
    ''' Connects to the postgres maintenance database because a database cannot be dropped while a
    ''' session is open on it. IF EXISTS lets the first run on a clean server succeed.
    ''' </summary>
    Private Shared Sub DropPgDatabase(ByVal name As String)
        Using con As New Npgsql.NpgsqlConnection(PgNpgsql("postgres"))
            con.Open()
            Dim cmd As New Npgsql.NpgsqlCommand("DROP DATABASE IF EXISTS " & name, con)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Creates a new PostgreSQL repository the way the host does, database included.
    Private Shared Function CreatePgRepository(ByVal name As String, ByVal log As EventLog) As String
        ' Dropping first means the creator always starts on a server where the database does not
        ' exist yet.
        DropPgDatabase(name)
        ' The engine is built before the creator because constructing it sets the process-wide
        ' globals the creator runs on.
        NewEngine("PostgreSQL", PgOdbc(name), PgNpgsql("postgres"), log)
        Dim creator As New Create_DatabasesPG(PgOdbc(name))
        ' These two fields give the creator a maintenance connection and the name of the database
        ' to create. The rerun in the first test leaves them unset and works on the existing
        ' database.
        creator.mynpgconstring = PgNpgsql("postgres")
        creator.mydatabasename = name
        creator.Run_CreatesPG()
        Return PgOdbc(name)
    End Function

    <Fact>
    Public Sub Pg_repository_is_created_with_its_database_and_is_rerun_safe()
        Dim log As EventLog = NewEventLog()
        ' Entries already in the log are skipped, so an empty result means this test's creation
        ' logged nothing through showmessage.
        Dim start As Integer = log.Entries.Count
        Dim odbc As String = CreatePgRepository("repo_create_pg", log)
        ' Checks the seed data: one base licence row in mgmlog, no stored files, one staff row, a
        ' reference row in iiserrors, and an internal range covering 172.20.1.1.
        Assert.Equal(1, CInt(Scalar(odbc, "SELECT count(*) FROM mgmlog WHERE guid=md5('baselicense')")))
        Assert.Equal(0, CInt(Scalar(odbc, "SELECT count(*) FROM files")))
        Assert.Equal(1, CInt(Scalar(odbc, "SELECT count(*) FROM staff")))
        Assert.Equal("110|Restart marker reply.", Scalar(odbc, "SELECT statuscode || '|' || description FROM iiserrors WHERE statuscode='110'"))
        Assert.Equal(1, CInt(Scalar(odbc, "SELECT count(*) FROM internaliprange WHERE '172.20.1.1'::inet BETWEEN startip AND endip")))
        Assert.Empty(Messages(log, start))
        Dim creator As New Create_DatabasesPG(odbc)
        ' A second run on the same database must not add seed rows: mgmlog and staff stay at one
        ' row each, and the log stays silent.
        creator.Run_CreatesPG()
        Assert.Equal(1, CInt(Scalar(odbc, "SELECT count(*) FROM mgmlog")))
        Assert.Equal(1, CInt(Scalar(odbc, "SELECT count(*) FROM staff")))
        Assert.Empty(Messages(log, start))
    End Sub

    <Fact>
    Public Sub MySql_repository_is_created_and_is_rerun_safe()
        Dim log As EventLog = NewEventLog()
        Dim start As Integer = log.Entries.Count
        ' MyOdbc("") selects no database, so the repository database can be dropped; the same
        ' server-level string becomes the creator's second argument.
        Exec(MyOdbc(""), "DROP DATABASE IF EXISTS repo_create_my")
        NewEngine("MySQL", MyOdbc("repo_create_my"), "", log)
        Dim creator As New Create_Databases(MyOdbc("repo_create_my"), MyOdbc(""))
        creator.Run_Creates()
        Assert.Equal(1, CInt(Scalar(MyOdbc("repo_create_my"), "SELECT count(*) FROM mgmlog WHERE guid=md5('baselicense')")))
        Assert.Equal(0, CInt(Scalar(MyOdbc("repo_create_my"), "SELECT count(*) FROM systems")))
        ' INET_ATON turns each dotted address into a number, so BETWEEN compares addresses rather
        ' than strings.
        Assert.Equal(1, CInt(Scalar(MyOdbc("repo_create_my"), "SELECT count(*) FROM internaliprange WHERE INET_ATON('172.20.1.1') BETWEEN INET_ATON(startip) AND INET_ATON(endip)")))
        creator.Run_Creates()
        Assert.Equal(1, CInt(Scalar(MyOdbc("repo_create_my"), "SELECT count(*) FROM mgmlog")))
        ' Joining the messages with line feeds makes a failing assertion print every logged
        ' message.
        Assert.Equal("", String.Join(vbLf, Messages(log, start)))
    End Sub

    <Fact>
    Public Sub Trial_of_a_new_pg_repository_is_valid_and_expires_after_30_days()
        Dim log As EventLog = NewEventLog()
        Dim odbc As String = CreatePgRepository("repo_licence", log)
        Dim engine As SyncEngineClass = NewEngine("PostgreSQL", odbc, PgNpgsql("repo_licence"), log)
        Assert.True(engine.valid_license(False, "baselicense"))
        ' A repository made moments ago counts 0 days, or 1 if the day changed during the test;
        ' after the rewind below the same property reports 31.
        Assert.InRange(engine.trialdaysleftpub, 0, 1)
        Assert.False(engine.Fullversion)

        ' to_char(now(),'J') is the Julian day number; subtracting 31 gives the day number of 31
        ' days ago, e.g. 2460000 becomes 2459969.
        Dim longago As String = CStr(CInt(Scalar(odbc, "SELECT to_char(now(),'J')")) - 31)
        ' The day number is written encoded with LicenseCrypt(pass2) into guidd of row 1, which
        ' valid_license reads as the trial start.
        Exec(odbc, "UPDATE mgmlog SET guidd=? WHERE id=1", New LicenseCrypt(pass2).DoEncoding(longago))
        ' A fresh engine reads the altered row: 31 days is past the 30-day trial, so the licence
        ' is invalid.
        engine = NewEngine("PostgreSQL", odbc, PgNpgsql("repo_licence"), log)
        Assert.False(engine.valid_license(False, "baselicense"))
        Assert.Equal(31, engine.trialdaysleftpub)
    End Sub

End Class

' J1, J2, J6: the repository schemas and the trial licence check.
Public Class RepositoryCreationTests

    <Fact>
    Public Sub Pg_repository_is_created_with_its_database_and_is_rerun_safe()
        Dim log As EventLog = NewEventLog()
        NewEngine("PostgreSQL", PgOdbc("postgres"), PgNpgsql("postgres"), log)
        Using con As New Npgsql.NpgsqlConnection(PgNpgsql("postgres"))
            con.Open()
            Dim cmd As New Npgsql.NpgsqlCommand("DROP DATABASE IF EXISTS repo_j1", con)
            cmd.ExecuteNonQuery()
        End Using
        Dim creator As New Create_DatabasesPG(PgOdbc("repo_j1"))
        creator.mynpgconstring = PgNpgsql("postgres")
        creator.mydatabasename = "repo_j1"
        creator.Run_CreatesPG()
        Assert.Equal(1, CInt(Scalar(PgOdbc("repo_j1"), "SELECT count(*) FROM mgmlog WHERE guid=md5('baselicense')")))
        creator.Run_CreatesPG()
        Assert.Equal(1, CInt(Scalar(PgOdbc("repo_j1"), "SELECT count(*) FROM mgmlog")))
    End Sub

End Class

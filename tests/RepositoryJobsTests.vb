' The PostgreSQL and MariaDB repositories the job tests share, created once for the collection.
Public Class RepositoryFixture
    Public ReadOnly Pg As String = PgOdbc("i3_repo")
    Public ReadOnly My As String = MyOdbc("i3_repo")

    Public Sub New()
        NewEngine("PostgreSQL", PgOdbc("postgres"), PgNpgsql("postgres"), NewEventLog())
        NewPgDatabase("i3_repo")
        Dim creator As New Create_DatabasesPG(Pg)
        creator.Run_CreatesPG()
        NewMyDatabase("i3_repo")
        Dim mycreator As New Create_Databases(My, My)
        mycreator.Run_Creates()
    End Sub
End Class

<CollectionDefinition("i3 repository")>
Public Class RepositoryCollection
    Implements ICollectionFixture(Of RepositoryFixture)
End Class

' The PostgreSQL and MariaDB repositories the job tests share, created once for the collection.
Public Class RepositoryFixture
    Public ReadOnly Pg As String = NewPgRepository("i3_repo")
    Public ReadOnly My As String = NewMyRepository("i3_repo")
End Class

<CollectionDefinition("i3 repository")>
Public Class RepositoryCollection
    Implements ICollectionFixture(Of RepositoryFixture)
End Class

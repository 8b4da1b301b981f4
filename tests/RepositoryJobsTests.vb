' The PostgreSQL and MariaDB repositories the job tests share, created once for the collection.
Public Class RepositoryFixture
    Public ReadOnly Pg As String = NewPgRepository("shared_repo")
    Public ReadOnly My As String = NewMyRepository("shared_repo")
End Class

<CollectionDefinition("shared repository")>
Public Class RepositoryCollection
    Implements ICollectionFixture(Of RepositoryFixture)
End Class

Imports System.Data.Odbc
Imports Repository_SyncLib

' The library's start: creates a repository, loads its settings, checks the licence and runs a full sync.
' Arguments: server type (PostgreSQL or MySQL), ODBC connection string of the repository database,
' Npgsql connection string of an existing database on the same server, the repository database's name.
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: RepositorySyncExample PostgreSQL|MySQL odbc-connection-string npgsql-connection-string database-name")
            Return 2
        End If
        Dim servertype As String = args(0)
        Dim odbc As New OdbcConnectionStringBuilder(args(1))
        Dim npgsql As New Npgsql.NpgsqlConnectionStringBuilder(args(2))
        Dim databasename As String = args(3)

        If Not EventLog.SourceExists("RepositorySyncExample") Then EventLog.CreateEventSource("RepositorySyncExample", "Application")
        Dim log As New EventLog("Application", ".", "RepositorySyncExample")
        Dim firstentry As Integer = log.Entries.Count

        ' The engine hands the library the event log, so a creation error is logged, not shown in a box.
        Dim engine As New SyncEngineClass(servertype, odbc("Server"), odbc("Uid"), odbc("Pwd"), odbc.ConnectionString, odbc.ConnectionString, npgsql.ConnectionString, log, 2, False)
        If servertype = "PostgreSQL" Then
            Dim creator As New Create_DatabasesPG(odbc.ConnectionString)
            creator.mynpgconstring = npgsql.ConnectionString
            creator.mydatabasename = databasename
            creator.Run_CreatesPG()
            npgsql.Database = databasename
        Else
            Dim serveronly As New OdbcConnectionStringBuilder(odbc.ConnectionString)
            serveronly.Remove("Database")
            Dim creator As New Create_Databases(odbc.ConnectionString, serveronly.ConnectionString)
            creator.Run_Creates()
        End If

        ' The merge scripts (final\*.txt) lie beside the program.
        IO.Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        engine = New SyncEngineClass(servertype, odbc("Server"), odbc("Uid"), odbc("Pwd"), odbc.ConnectionString, odbc.ConnectionString, npgsql.ConnectionString, log, 2, True)
        Dim valid As Boolean = engine.valid_license(False, "baselicense")
        Console.WriteLine("licence valid: " & valid & ", trial days: " & engine.trialdaysleftpub)
        If valid Then
            engine.run_full_sync_safe()
            Console.WriteLine("full sync run")
        End If

        For i As Integer = firstentry To log.Entries.Count - 1
            Console.WriteLine(log.Entries(i).Message)
        Next
        Return 0
    End Function

End Module

Imports System.Data.Odbc
Imports System.IO

' The library keeps its state in process-wide globals, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Connection strings and folders of this machine's services, from environment variables
' (defaults: the accounts .ci/services.sh creates on loopback).
Public Module TestSupport

    Public ReadOnly PgHost As String = Setting("REPO_PG_HOST", "localhost")
    Public ReadOnly MyHost As String = Setting("REPO_MYSQL_HOST", "localhost")
    Public ReadOnly DbUser As String = Setting("REPO_DB_USER", "sync")
    Public ReadOnly DbPassword As String = Setting("REPO_DB_PASSWORD", "sync")

    Public Function Setting(ByVal name As String, ByVal fallback As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(value) Then Return fallback
        Return value
    End Function

    Public Function PgOdbc(ByVal database As String) As String
        Return "Driver={PostgreSQL Unicode};Server=" & PgHost & ";Port=5432;Database=" & database & ";Uid=" & DbUser & ";Pwd=" & DbPassword & ";"
    End Function

    Public Function PgNpgsql(ByVal database As String) As String
        Return "Host=" & PgHost & ";Port=5432;Database=" & database & ";Username=" & DbUser & ";Password=" & DbPassword
    End Function

    Public Function MyOdbc(ByVal database As String) As String
        Return "Driver={MariaDB Unicode};Server=" & MyHost & ";Port=3306;Database=" & database & ";Uid=" & DbUser & ";Pwd=" & DbPassword & ";"
    End Function

    ' An event log for the library, so showmessage writes entries instead of opening a MsgBox.
    Public Function NewEventLog() As EventLog
        If Not EventLog.SourceExists("RepositorySyncTests") Then EventLog.CreateEventSource("RepositorySyncTests", "Application")
        Return New EventLog("Application", ".", "RepositorySyncTests")
    End Function

    ' The messages showmessage has written to the log since 'since'.
    Public Function Messages(ByVal log As EventLog, Optional ByVal since As Integer = 0) As List(Of String)
        Dim list As New List(Of String)
        For i As Integer = since To log.Entries.Count - 1
            list.Add(log.Entries(i).Message)
        Next
        Return list
    End Function

    ' A new, empty PostgreSQL database with the lo extension; its ODBC string is returned.
    Public Function NewPgDatabase(ByVal name As String) As String
        Using con As New Npgsql.NpgsqlConnection(PgNpgsql("postgres"))
            con.Open()
            Using cmd As New Npgsql.NpgsqlCommand("DROP DATABASE IF EXISTS " & name, con)
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE DATABASE " & name
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Exec(PgOdbc(name), "CREATE EXTENSION IF NOT EXISTS lo")
        Return PgOdbc(name)
    End Function

    ' A new, empty MariaDB database; its ODBC string is returned.
    Public Function NewMyDatabase(ByVal name As String) As String
        Exec(MyOdbc(""), "DROP DATABASE IF EXISTS " & name)
        Exec(MyOdbc(""), "CREATE DATABASE " & name)
        Return MyOdbc(name)
    End Function

    ' A new PostgreSQL repository made by the library's own schema; its ODBC string is returned.
    Public Function NewPgRepository(ByVal name As String) As String
        Dim odbc As String = NewPgDatabase(name)
        NewEngine("PostgreSQL", odbc, PgNpgsql(name), NewEventLog())
        Call New Create_DatabasesPG(odbc).Run_CreatesPG()
        Return odbc
    End Function

    ' A new MariaDB repository made by the library's own schema; its ODBC string is returned.
    Public Function NewMyRepository(ByVal name As String) As String
        Dim odbc As String = NewMyDatabase(name)
        NewEngine("MySQL", odbc, "", NewEventLog())
        Call New Create_Databases(odbc, MyOdbc("")).Run_Creates()
        Return odbc
    End Function

    ' Stores settings as the library keeps them: config serialized and encrypted with the password
    ' SettingsNTT decrypts with, in files row 1 (on PostgreSQL a large object whose oid is the row's
    ' line); both readers drop the last stored byte, so one extra byte follows.
    Public Sub StoreSettings(ByVal odbc As String, ByVal servertype As String, ByVal settings As Object)
        Dim folder As String = NewFolder("settings")
        Using writer As New StreamWriter(Path.Combine(folder, "plain.xml"))
            Call New Xml.Serialization.XmlSerializer(settings.GetType()).Serialize(writer, settings)
        End Using
        Call New encrypt().Encrypt_File("MPO.9777", Path.Combine(folder, "plain.xml"), Path.Combine(folder, "sealed.bin"))
        Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(folder, "sealed.bin")).Concat({CByte(0)}).ToArray()
        Exec(odbc, "DELETE FROM files")
        If servertype = "PostgreSQL" Then
            Exec(odbc, "INSERT INTO files (file_id, line) VALUES (1, lo_from_bytea(0, ?))", bytes)
        Else
            Exec(odbc, "INSERT INTO files (file_id, line) VALUES (1, ?)", bytes)
        End If
    End Sub

    ' Runs one statement; values go in as ? parameters.
    Public Sub Exec(ByVal constring As String, ByVal sql As String, ParamArray values() As Object)
        Using con As New OdbcConnection(constring)
            con.Open()
            NewCommand(con, sql, values).ExecuteNonQuery()
        End Using
    End Sub

    Private Function NewCommand(ByVal con As OdbcConnection, ByVal sql As String, ByVal values() As Object) As OdbcCommand
        Dim cmd As New OdbcCommand(sql, con)
        For Each v As Object In values
            cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count, v)
        Next
        Return cmd
    End Function

    ' The rows of a query, each as an array of its values.
    Public Function Rows(ByVal constring As String, ByVal sql As String, ParamArray values() As Object) As List(Of Object())
        Dim list As New List(Of Object())
        Using con As New OdbcConnection(constring)
            con.Open()
            Using reader As OdbcDataReader = NewCommand(con, sql, values).ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    list.Add(row)
                End While
            End Using
        End Using
        Return list
    End Function

    Public Function Scalar(ByVal constring As String, ByVal sql As String, ParamArray values() As Object) As Object
        Dim list As List(Of Object()) = Rows(constring, sql, values)
        If list.Count = 0 Then Return Nothing
        Return list(0)(0)
    End Function

    ' A new scratch folder under the system temp folder.
    Public Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "reposync-" & name)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' Constructs the library's engine the way its host does, which sets the globals it runs on.
    Public Function NewEngine(ByVal servertype As String, ByVal odbc As String, ByVal npgsql As String, ByVal log As EventLog, Optional ByVal loadsettings As Boolean = False) As SyncEngineClass
        Return New SyncEngineClass(servertype, "localhost", DbUser, DbPassword, odbc, odbc, npgsql, log, 2, loadsettings)
    End Function

End Module

Imports System.IO

' Settings, encryption and the helpers of Module1.
<Collection("shared repository")>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Shared repositories created once per collection; every test writes the files row and
    ''' templates it reads, so their order does not matter.
    ''' </summary>
    Private ReadOnly repo As RepositoryFixture
    Private ReadOnly log As EventLog = NewEventLog()
    ''' <summary>
    ''' Captured at construction so Dispose can restore the working folder the constructor changes.
    ''' </summary>
    Private ReadOnly startfolder As String = Environment.CurrentDirectory

    ' The library reads and writes the settings files by relative name: each test runs in a scratch folder.
    Public Sub New(ByVal fixture As RepositoryFixture)
        repo = fixture
        ' NewFolder deletes and recreates the folder, so no settings file left by an earlier test
        ' is seen.
        Environment.CurrentDirectory = NewFolder("settings_folder")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = startfolder
    End Sub

    ' The settings the tests store and expect back.
    Private Function TestSettings() As config
        ' config is the serialized type; AssertSettingsLoaded checks these five values come back
        ' as globals.
        Dim settings As New config
        settings.MailServerName = "mail.example.test"
        settings.SysCurrency = "EUR"
        settings.aduser1 = "OU=Staff,DC=example,DC=test"
        settings.UpdateADU = True
        settings.NSMserver2 = "nsm2.example.test"
        Return settings
    End Function

    Private Sub AssertSettingsLoaded()
        Assert.Equal("mail.example.test", MailServerName)
        Assert.Equal("EUR", SysCurrency)
        Assert.Equal("OU=Staff,DC=example,DC=test", aduser1)
        Assert.True(UpdateADU)
        Assert.Equal("nsm2.example.test", NSMserver2)
        ' The subject and message are not in config; they come from notifications row 1, showing
        ' the load also reads the templates.
        Assert.Equal("Approved", acceptsubject)
        Assert.Equal("Approved %rfcid%", acceptmessage)
        ' The decrypted plain copy named itrsettings.xml must not remain in the working folder
        ' after loading.
        Assert.False(File.Exists("itrsettings.xml"))
    End Sub

    Private Sub ResetGlobals()
        ' Clears globals the load should set, so a value left by another test cannot make the
        ' assertions pass.
        MailServerName = Nothing
        aduser1 = Nothing
        UpdateADU = False
        acceptsubject = Nothing
    End Sub

    <Fact>
    Public Sub Pg_settings_load_from_a_large_object_with_the_templates()
        StoreSettings(repo.Pg, "PostgreSQL", TestSettings())
        ' UPDATE only changes an existing row 1, while the MariaDB test uses REPLACE INTO, which
        ' inserts or overwrites it.
        Exec(repo.Pg, "UPDATE notifications SET subject='Approved', message='Approved %rfcid%' WHERE notificationid=1")
        ResetGlobals()
        ' loadsettings:=True makes the engine constructor run the load, unlike the tests below
        ' that call load_parameters directly.
        NewEngine("PostgreSQL", repo.Pg, PgNpgsql("shared_repo"), log, loadsettings:=True)
        AssertSettingsLoaded()
    End Sub

    <Fact>
    Public Sub My_settings_load_from_the_blob_with_the_templates()
        StoreSettings(repo.My, "MySQL", TestSettings())
        Exec(repo.My, "REPLACE INTO notifications VALUES (1,'RFC','Approved','Approved %rfcid%')")
        ResetGlobals()
        NewEngine("MySQL", repo.My, "", log, loadsettings:=True)
        AssertSettingsLoaded()
        Assert.False(File.Exists("itrsettings_sec.xml"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL", "1")>
    <InlineData("MySQL", "999")>
    Public Sub Settings_without_row_1_leave_the_globals(ByVal servertype As String, ByVal result As String)
        Dim odbc As String = If(servertype = "PostgreSQL", repo.Pg, repo.My)
        ' Emptying files removes row 1, so load_parameters finds nothing to decrypt.
        Exec(odbc, "DELETE FROM files")
        NewEngine(servertype, odbc, PgNpgsql("shared_repo"), log)
        ' Set after the engine is built: if the failed load cleared them, the assertions below
        ' would catch it.
        MailServerName = "kept"
        acceptsubject = "kept"
        Dim since As Integer = log.Entries.Count
        Call New SettingsNTT().load_parameters()
        Assert.Equal("kept", MailServerName)
        Assert.Equal("kept", acceptsubject)
        Assert.Contains("Sync Service: Loading synchronization parameters failed with result: " & result, Messages(log, since))
    End Sub

    <Fact>
    Public Sub Settings_that_decrypt_to_no_config_leave_no_plain_copy()
        ' A string serializes and encrypts like the settings but decrypts to no config, so the
        ' load must log exactly one decryption error.
        StoreSettings(repo.Pg, "PostgreSQL", "not the settings")
        NewEngine("PostgreSQL", repo.Pg, PgNpgsql("shared_repo"), log)
        Dim since As Integer = log.Entries.Count
        Call New SettingsNTT().load_parameters()
        Assert.StartsWith("Sync Service: Error in settings decryption: ", Messages(log, since).Single())
        Assert.False(File.Exists("itrsettings.xml"))
    End Sub

    <Fact>
    Public Sub Encrypted_file_decrypts_to_the_original()
        ' A line break plus 3000 characters, compared byte for byte, so any lost or altered byte,
        ' including the CR LF, fails.
        File.WriteAllText("plain.txt", "line one" & vbCrLf & New String("x"c, 3000))
        Dim crypt As New encrypt
        crypt.Encrypt_File("secret", "plain.txt", "sealed.bin")
        Assert.NotEqual(File.ReadAllBytes("plain.txt"), File.ReadAllBytes("sealed.bin"))
        crypt.Decrypt_File("secret", "sealed.bin", "open.txt")
        Assert.Equal(File.ReadAllBytes("plain.txt"), File.ReadAllBytes("open.txt"))
        ' An engine is needed so the error for a missing input file goes to the event log.
        NewEngine("PostgreSQL", repo.Pg, PgNpgsql("shared_repo"), log)
        Dim since As Integer = log.Entries.Count
        crypt.Encrypt_File("secret", "missing.txt", "none.bin")
        ' Encrypting a missing file logs exactly one message instead of throwing.
        Assert.Single(Messages(log, since))
    End Sub

    <Fact>
    Public Sub License_text_round_trips_and_foreign_text_decodes_to_nothing()
        NewEngine("PostgreSQL", repo.Pg, PgNpgsql("shared_repo"), log)
        Dim coder As New LicenseCrypt(pass1)
        Dim encoded As String = coder.DoEncoding("clients=25;expires=2027-01-01")
        Assert.NotEqual("clients=25;expires=2027-01-01", encoded)
        Assert.Equal("clients=25;expires=2027-01-01", coder.DoDecoding(encoded))
        Assert.Equal("pa$$word", New LicenseCrypt(pass2).DecryptData(New LicenseCrypt(pass2).EncryptData("pa$$word")))
        ' Text encrypted under a different key decodes to Nothing through DoDecoding rather than
        ' raising.
        Assert.Null(coder.DoDecoding(New LicenseCrypt("another key").EncryptData("clients=25;expires=2027-01-01")))
    End Sub

    <Fact>
    Public Sub Helpers_map_statuses_escape_text_and_format_numbers()
        Assert.Equal("IT Approved", return_rfc_status(1))
        Assert.Equal("Pending Mgr approval", return_rfc_status(9))
        ' 4 and 12 have no mapping, so both helpers fall back to Unknown.
        Assert.Equal("Unknown", return_rfc_status(4))
        Assert.Equal("IT Confirmed", return_ir_status(1))
        Assert.Equal("New Report", return_ir_status(9))
        Assert.Equal("IT Closed with KB Article #", return_ir_status(13))
        Assert.Equal("Unknown", return_ir_status(12))
        ' Quotes and backslashes each get a backslash; an empty string returns Nothing, not "".
        Assert.Equal("O\'Brien a\\b", mysql_escape_string("O'Brien a\b"))
        Assert.Null(mysql_escape_string(""))
        ' Trace: a\b CR c LF comes back as a\\b\\c LF; the backslash is doubled, the CR becomes
        ' two backslashes and the LF is kept.
        Assert.Equal("a\\b\\c" & vbLf, mysql_escape_string2("a\b" & vbCr & "c" & vbLf))
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' validate_numeric must print a dot whatever the culture; de-DE would otherwise give
            ' 1234,5. Whole values drop the decimals, so 12D gives "12". Finally restores the
            ' thread's culture.
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            Assert.Equal("1234.5", validate_numeric(1234.5D))
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.Equal("1234.5", validate_numeric(1234.5D))
            Assert.Equal("12", validate_numeric(12D))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        NewEngine("PostgreSQL", repo.Pg, PgNpgsql("shared_repo"), log)
        Dim since As Integer = log.Entries.Count
        ' showmessage prefixes "Sync Service: " and writes one entry to the engine's log.
        showmessage("hello")
        Assert.Equal({"Sync Service: hello"}, Messages(log, since))
    End Sub
End Class

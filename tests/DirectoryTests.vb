Imports System.Reflection
Imports Novell.Directory.Ldap

' The directory (slapd of .ci/services.sh, reached as localhost) with this class's entries under
' OU=i4,DC=ad,DC=local, and a PostgreSQL repository for the directory jobs. The two domain controllers
' are this machine by two names that reach slapd on loopback (Mono resolves the machine's own host
' name to its network address, where slapd does not listen).
Public Class DirectoryFixture
    Implements IDisposable

    ''' <summary>
    ''' The host name and admin password come from the environment when set, so the tests can reach
    ''' a slapd that is not on localhost.
    ''' </summary>
    Public Shared ReadOnly LdapHost As String = Setting("REPO_LDAP_HOST", "localhost")
    Public Shared ReadOnly LdapPassword As String = Setting("REPO_LDAP_PASSWORD", "sync")
    Public Const Domain As String = "DC=ad,DC=local"
    Public Const AdminDN As String = "CN=Administrator,CN=Users,DC=ad,DC=local"
    Public Const OU As String = "OU=i4,DC=ad,DC=local"
    ''' <summary>
    ''' The text NewPgRepository returned for the PostgreSQL repository; every test of
    ''' DirectoryTests passes it to Exec, Rows and Scalar.
    ''' </summary>
    Public ReadOnly Odbc As String

    ''' <summary>
    ''' LDIF records added in text order, so the OU comes first and exists before any entry below it
    ''' is added, as LDAP requires.
    ''' </summary>
    Private Const Entries As String = "dn: OU=i4,DC=ad,DC=local
objectClass: organizationalUnit
ou: i4

dn: CN=Ann Lee,OU=i4,DC=ad,DC=local
objectClass: top
objectClass: user
cn: Ann Lee
name: Ann Lee
givenName: Ann
sn: Lee
displayName: Ann Lee (Sales)
mail: ann@ad.local
proxyAddresses: SMTP:ann@ad.local
proxyAddresses: smtp:a.lee@ad.local
proxyAddresses: X400:c=US;a= ;p=AD;o=Ex;s=Lee;
manager: CN=Bob Ray,OU=i4,DC=ad,DC=local
department: Sales
msExchHideFromAddressLists: FALSE
sAMAccountName: alee
objectCategory: person
userAccountControl: 512
objectGUID:: spcxOjmBT92eVFDGIHl3og==
lastLogon: 133528878000000000
lastLogoff: 133528900000000000
distinguishedName: CN=Ann Lee,OU=i4,DC=ad,DC=local

dn: CN=Bob Ray,OU=i4,DC=ad,DC=local
objectClass: top
objectClass: user
cn: Bob Ray
givenName: Bob
sn: Ray
proxyAddresses: SMTP:bob@ad.local
sAMAccountName: bray
objectCategory: person
userAccountControl: 66048
objectGUID:: FUVjp3vSSGmhCcZgm8livQ==
lastLogon: 133537536000000000
distinguishedName: CN=Bob Ray,OU=i4,DC=ad,DC=local

dn: CN=Cal Old,OU=i4,DC=ad,DC=local
objectClass: top
objectClass: user
cn: Cal Old
sn: Old
proxyAddresses: SMTP:cal@ad.local
sAMAccountName: cold
objectCategory: person
userAccountControl: 514
objectGUID:: t0j4PnsrSoKM/Fm6PwISiw==
lastLogon: 133540173000000000
distinguishedName: CN=Cal Old,OU=i4,DC=ad,DC=local

dn: CN=PC1,OU=i4,DC=ad,DC=local
objectClass: top
objectClass: user
objectClass: computer
cn: PC1
name: PC1
dNSHostName: pc1.ad.local
operatingSystem: Windows Server 2008 R2 Enterprise
operatingSystemServicePack: SP1
objectCategory: computer
userAccountControl: 4096
objectGUID:: T1mXIBpNRumVju0d/CDCMw==
uSNCreated: 20481

dn: CN=PC2,OU=i4,DC=ad,DC=local
objectClass: top
objectClass: user
objectClass: computer
cn: PC2
name: PC2
objectCategory: computer
userAccountControl: 4096
objectGUID:: fET1cfVUTOiw7YwyH0xH8A==
uSNCreated: 20490

dn: CN=DC1,OU=i4,DC=ad,DC=local
objectClass: top
objectClass: user
objectClass: computer
cn: DC1
name: DC1
dNSHostName: localhost
objectCategory: computer
userAccountControl: 532480
objectGUID:: LJ8ISdwrRHKk7zl5RyT80w==
uSNCreated: 12290

dn: CN=DC2,OU=i4,DC=ad,DC=local
objectClass: top
objectClass: user
objectClass: computer
cn: DC2
name: DC2
dNSHostName: LOCALHOST
objectCategory: computer
userAccountControl: 8192
objectGUID:: ngwvSn0bTD6PaltMPS4fAA==
uSNCreated: 12300
"

    Public Sub New()
        Odbc = NewPgRepository("directory_repo")
        ' Clearing the tree first means leftovers of an earlier run cannot make the adds below
        ' fail because an entry already exists.
        Change(Sub(con)
            DeleteTree(con)
            ' The entries of the LDIF text: "attr: value" or "attr:: base64" lines, records parted by a blank line.
            For Each record As String In Entries.Replace(vbCr, "").Trim().Split(New String() {vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim attrs As New LdapAttributeSet
                ' Skip(1) drops the record's dn line, which is the entry's name, not one of its
                ' attributes.
                For Each line As String In record.Split(vbLf(0)).Skip(1)
                    ' Only the first colon splits the line, so "proxyAddresses: X400:c=US;..."
                    ' gives the name proxyAddresses and keeps "X400:..." in the value.
                    Dim name As String = line.Substring(0, line.IndexOf(":"))
                    Dim value As String = line.Substring(line.IndexOf(":") + 1)
                    If attrs.getAttribute(name) Is Nothing Then attrs.Add(New LdapAttribute(name))
                    If value.StartsWith(":") Then attrs.getAttribute(name).addBase64Value(value.Substring(1).Trim()) Else attrs.getAttribute(name).addValue(value.Trim())
                Next
                ' Substring(3) cuts "dn:" off the record's first line, and Trim removes the space
                ' after it.
                con.Add(New LdapEntry(record.Split(vbLf(0))(0).Substring(3).Trim(), attrs))
            Next
        End Sub)
    End Sub

    ' Runs changes on a connection bound as the directory's administrator.
    Public Shared Sub Change(ByVal changes As Action(Of LdapConnection))
        Dim con As New LdapConnection
        ' DEFAULT_PORT is the plain LDAP port 389, without TLS.
        con.Connect(LdapHost, LdapConnection.DEFAULT_PORT)
        Try
            ' If Bind or the changes throw, the Finally still disconnects, and the exception then
            ' reaches the caller.
            con.Bind(AdminDN, LdapPassword)
            changes(con)
        Finally
            Try
                con.Disconnect()
            Catch ex As NullReferenceException
                ' Novell's reader thread may end on the server's close first; the connection is closed.
            End Try
        End Try
    End Sub

    ' Removes OU=i4 and everything below it, deepest first.
    Private Shared Sub DeleteTree(ByVal con As LdapConnection)
        Dim dns As New List(Of String)
        Try
            ' Only the names are needed, so NO_ATTRS asks for no attributes.
            Dim found As LdapSearchResults = con.Search(OU, LdapConnection.SCOPE_SUB, "(objectClass=*)", New String() {LdapConnection.NO_ATTRS}, False)
            While found.hasMore()
                dns.Add(found.next().DN)
            End While
        Catch ex As LdapException
        End Try
        ' A child's DN holds its parent's DN as a suffix, so it is always longer. For example,
        ' "CN=PC1,OU=i4,DC=ad,DC=local" is deleted before "OU=i4,DC=ad,DC=local", since LDAP
        ' refuses to delete an entry that still has children.
        For Each dn As String In dns.OrderByDescending(Function(d) d.Length)
            con.Delete(dn)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes a class fixture after the last test of the class, so the entries stay in
        ' place through all of its tests.
        Change(AddressOf DeleteTree)
    End Sub

End Class

' Directory users, computers, e-mail addresses, logons and
' credentials, read from slapd through the System.DirectoryServices stand-in.
Public Class DirectoryTests
    Implements IClassFixture(Of DirectoryFixture)

    Private ReadOnly db As String
    Private ReadOnly log As EventLog
    Private ReadOnly engine As SyncEngineClass

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own log handle and engine,
    ''' but all of them share the fixture's repository and directory.
    ''' </summary>
    Public Sub New(ByVal fixture As DirectoryFixture)
        db = fixture.Odbc
        log = NewEventLog()
        engine = NewEngine("PostgreSQL", db, PgNpgsql("directory_repo"), log)
    End Sub

    ' The directory of table ldap, its password encoded as the library stores it.
    Private Sub SetLdapTable(ByVal server As String, ByVal password As String)
        Exec(db, "DELETE FROM ldap")
        ' Any earlier row is deleted first, so the sync finds exactly one directory, with its
        ' password in the encoded form the library decodes.
        Exec(db, "INSERT INTO ldap (servername,domainname,username,password) VALUES (?,?,?,?)", server, DirectoryFixture.Domain, "Administrator", New LicenseCrypt(pass2).DoEncoding(password))
    End Sub

    Private Function NewQuery(ByVal server As String, ByVal password As String) As ldapquery
        Dim query As New ldapquery
        query.ldapServerName = server
        query.ldapdomain = DirectoryFixture.Domain
        query.ldapusername = "Administrator"
        query.ldappassword = password
        Return query
    End Function

    Private Function NewLogon(ByVal server As String) As LDAP_User_Logon
        Dim logon As New LDAP_User_Logon
        logon.galdapServerName = server
        logon.galddomain = DirectoryFixture.Domain
        logon.galdusername = "Administrator"
        ' The logon jobs always use the fixture's real password, so bad credentials are tested
        ' only through ldapquery.
        logon.galdpassword = DirectoryFixture.LdapPassword
        Return logon
    End Function

    ' The count of event log entries so far (the log exists once the first entry is written).
    Private Function LogCount() As Integer
        ' Tests take this count before a job and compare it, or pass it to Messages, to see only
        ' the entries that job wrote.
        Return If(EventLog.Exists("Application"), log.Entries.Count, 0)
    End Function

    Private Function FileTimeText(ByVal filetime As Long) As String
        ' FromFileTime gives local time, and both this and LastLogon format to whole seconds, so
        ' the two texts compare equal when the stored time matches the directory value.
        Return DateTime.FromFileTime(filetime).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Private Function LastLogon(ByVal guid As String) As String
        Return CDate(Scalar(db, "SELECT lastlogon2 FROM ad_logons2 WHERE objectguid2=?", guid)).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    <Fact>
    Public Sub Full_sync_brings_directory_users_and_computers_into_the_repository()
        ' These flags are left in place after the test, so switching every other job off here
        ' keeps the full sync to the two directory jobs.
        UpdateWSUS = False : UpdateSIM = False : UpdateNSS = False : UpdateNSM = False : RunScripts = False
        UpdateADU = True : UpdateADC = True
        SetLdapTable(DirectoryFixture.LdapHost, DirectoryFixture.LdapPassword)
        ' GONE has no directory entry; the count of 4 below shows the sync removed it.
        Exec(db, "INSERT INTO ad_computers (name) VALUES ('GONE')")

        engine.run_full_sync_safe()

        Dim ann = Rows(db, "SELECT givenname,sn,displayname,mail,manager,department,dn,msexchhidefromaddresslists,samaccountname FROM ad_users WHERE cn='Ann Lee'")
        ' The DNs are expected with lower-case attribute types (cn=, ou=, dc=) but their values in
        ' their original case, and the directory's FALSE is expected as "False".
        Assert.Equal(New Object() {"Ann", "Lee", "Ann Lee (Sales)", "ann@ad.local", "cn=Bob Ray,ou=i4,dc=ad,dc=local", "Sales", "cn=Ann Lee,ou=i4,dc=ad,dc=local", "False", "alee"}, ann.Single())
        Dim users = Rows(db, "SELECT cn FROM ad_users ORDER BY cn").Select(Function(r) r(0)).ToList()
        ' Administrator has no entry in OU=i4 but is still expected, so users are read from the
        ' whole domain; Cal Old, though disabled, is kept.
        Assert.Equal(New Object() {"Administrator", "Ann Lee", "Bob Ray", "Cal Old"}, users)

        Dim comps = Rows(db, "SELECT name,dnshostname,operatingsystem,operatingsystemservicepack,usncreated,objectguid FROM ad_computers ORDER BY name")
        Assert.Equal(4, comps.Count)
        ' Ordered by name, the rows are DC1, DC2, PC1, PC2, so PC1 is at index 2 and PC2 at index
        ' 3.
        Assert.Equal(New Object() {"PC1", "pc1.ad.local", "Windows Server 2008 R2 Enterprise", "SP1", "20481", "4f5997201a4d46e9958eed1dfc20c233"}, comps(2))
        ' PC2's entry has no dNSHostName, operatingSystem or service pack, yet its row is expected
        ' to hold pc2.ad.local and empty text for the other two.
        Assert.Equal(New Object() {"PC2", "pc2.ad.local", "", "", "20490", "7c44f571f5544ce8b0ed8c321f4c47f0"}, comps(3))
    End Sub

    <Fact>
    Public Sub Email_addresses_reach_the_staging_table_and_through_sync_ldap_the_repository()
        Exec(db, "DELETE FROM emailaddresses2")
        NewQuery(DirectoryFixture.LdapHost, DirectoryFixture.LdapPassword).GetAllEmailsSafe()

        Dim staged = Rows(db, "SELECT emailaddress2,cn2,objectclass2,givenname2,msexchhidefromaddresslists2 FROM emailaddresses2 ORDER BY emailaddress2")
        ' Ann has two SMTP addresses (SMTP: and smtp:), and Bob and Cal one each, which makes 4
        ' rows; her X400 address gives none. In text order, a.lee comes before ann.
        Assert.Equal(4, staged.Count)
        Assert.Equal(New Object() {"a.lee@ad.local", "Ann Lee", "user", "Ann", "False"}, staged(0))
        Assert.Equal(New Object() {"ann@ad.local", "Ann Lee", "user", "Ann", "False"}, staged(1))
        Assert.Equal("bob@ad.local", staged(2)(0))
        Assert.Equal("cal@ad.local", staged(3)(0))

        SetLdapTable(DirectoryFixture.LdapHost, DirectoryFixture.LdapPassword)
        Exec(db, "DELETE FROM emailaddresses")
        ' sync_ldap is not public, so reflection calls it; any exception inside reaches the test
        ' wrapped in a TargetInvocationException and fails it.
        GetType(SyncEngineClass).GetMethod("sync_ldap", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(engine, New Object() {False, True})
        Dim merged = Rows(db, "SELECT emailaddress,cn FROM emailaddresses ORDER BY emailaddress")
        Assert.Equal(New Object() {"a.lee@ad.local", "ann@ad.local", "bob@ad.local", "cal@ad.local"}, merged.Select(Function(r) r(0)).ToArray())
    End Sub

    <Fact>
    Public Sub Last_logons_of_enabled_users_are_kept_and_only_a_newer_one_replaces_them()
        Exec(db, "DELETE FROM ad_logons2")
        NewLogon(DirectoryFixture.LdapHost).GetLastLogonSafe()

        Dim logons = Rows(db, "SELECT objectguid2,cn2,logonserver2 FROM ad_logons2 ORDER BY cn2")
        ' Cal Old is missing because his userAccountControl of 514 carries the ACCOUNTDISABLE bit
        ' (2); Bob's 66048 does not.
        Assert.Equal(New Object() {"Administrator", "Ann Lee", "Bob Ray"}, logons.Select(Function(r) r(1)).ToArray())
        ' logonserver2 holds the host name the job was given.
        Assert.Equal(New Object() {"b297313a39814fdd9e5450c6207977a2", "Ann Lee", DirectoryFixture.LdapHost}, logons(1))
        Assert.Equal(FileTimeText(133528878000000000), LastLogon("b297313a39814fdd9e5450c6207977a2"))
        Assert.Equal(FileTimeText(133537536000000000), LastLogon("154563a77bd24869a109c6609bc962bd"))

        Try
            ' This time is older than the stored one, so the stored value must stay.
            SetBobLogon(133493616000000000)
            NewLogon(DirectoryFixture.LdapHost).GetLastLogonSafe()
            Assert.Equal(FileTimeText(133537536000000000), LastLogon("154563a77bd24869a109c6609bc962bd"))
            ' This time is newer than the stored one, so it must replace the stored value.
            SetBobLogon(133541091000000000)
            NewLogon(DirectoryFixture.LdapHost).GetLastLogonSafe()
            Assert.Equal(FileTimeText(133541091000000000), LastLogon("154563a77bd24869a109c6609bc962bd"))
        Finally
            ' The directory is shared by the whole class, and
            ' All_last_logons_are_read_afresh_from_the_domain_controllers expects Bob's value from
            ' the fixture, so it is restored even when an assertion fails.
            SetBobLogon(133537536000000000)
        End Try
    End Sub

    Private Sub SetBobLogon(ByVal filetime As Long)
        DirectoryFixture.Change(Sub(con) con.Modify("CN=Bob Ray," & DirectoryFixture.OU, New LdapModification(LdapModification.REPLACE, New LdapAttribute("lastLogon", filetime.ToString()))))
    End Sub

    <Fact>
    Public Sub All_last_logons_are_read_afresh_from_the_domain_controllers()
        Exec(db, "DELETE FROM ad_logons2")
        ' The stale row has no directory entry; the list below without "Gone" shows the job
        ' rebuilds the table rather than merging into it.
        Exec(db, "INSERT INTO ad_logons2 (objectguid2,cn2) VALUES ('stale','Gone')")
        Dim since As Integer = LogCount()
        NewLogon(DirectoryFixture.LdapHost).GetAllLastLogonSafe()

        ' An unchanged count means the job wrote no log entries, so neither domain controller
        ' failed.
        Assert.Equal(since, LogCount())

        Dim logons = Rows(db, "SELECT cn2 FROM ad_logons2 ORDER BY cn2").Select(Function(r) r(0)).ToArray()
        Assert.Equal(New Object() {"Administrator", "Ann Lee", "Bob Ray"}, logons)
        Assert.Equal(FileTimeText(133537536000000000), LastLogon("154563a77bd24869a109c6609bc962bd"))
        Dim servers = Rows(db, "SELECT DISTINCT logonserver2 FROM ad_logons2").Select(Function(r) r(0)).ToArray()
        ' DC1 and DC2 are localhost and LOCALHOST. DISTINCT compares case-sensitively, so Single
        ' needs every row to carry the same spelling, and ToLower accepts either one.
        Assert.Equal("localhost", servers.Single().ToString().ToLower())
    End Sub

    ' The directory jobs on a MariaDB repository made by the MySQL schema: computers with their
    ' objectGUID, e-mail addresses and last logons reach their tables.
    <Fact>
    Public Sub Directory_jobs_write_their_rows_into_a_MariaDB_repository()
        Dim my As String = NewMyRepository("directory_repo")
        NewEngine("MySQL", my, "", log)
        Dim since As Integer = LogCount()
        NewQuery(DirectoryFixture.LdapHost, DirectoryFixture.LdapPassword).GetAllComputersSafe()
        NewQuery(DirectoryFixture.LdapHost, DirectoryFixture.LdapPassword).GetAllEmailsSafe()
        NewLogon(DirectoryFixture.LdapHost).GetLastLogonSafe()

        ' An empty list means none of the three jobs logged an error against the MariaDB
        ' repository.
        Assert.Equal(New List(Of String), Messages(log, since))
        ' The GUID text is the same one the PostgreSQL test expects, so both schemas store
        ' objectGUID in one form.
        Assert.Equal(New Object() {"PC1", "Windows Server 2008 R2 Enterprise", "4f5997201a4d46e9958eed1dfc20c233"}, Rows(my, "SELECT name,operatingSystem,objectGUID FROM ad_computers WHERE name='PC1'").Single())
        Assert.Equal(New Object() {"a.lee@ad.local", "ann@ad.local", "bob@ad.local", "cal@ad.local"}, Rows(my, "SELECT emailaddress2 FROM emailaddresses2 ORDER BY 1").Select(Function(r) r(0)).ToArray())
        Assert.Equal(New Object() {"Administrator", "Ann Lee", "Bob Ray"}, Rows(my, "SELECT cn2 FROM ad_logons2 ORDER BY 1").Select(Function(r) r(0)).ToArray())
    End Sub

    <Fact>
    Public Sub Credentials_test_gives_empty_text_when_good_and_the_error_otherwise()
        Dim query As New ldapquery
        Assert.Equal("", query.test_ldapcredentials(DirectoryFixture.LdapHost, DirectoryFixture.Domain, "Administrator", DirectoryFixture.LdapPassword))
        Dim wrong As String = query.test_ldapcredentials(DirectoryFixture.LdapHost, DirectoryFixture.Domain, "Administrator", "wrong")
        Assert.NotEqual("", wrong)
        ' With an empty password, an LDAP simple bind is an unauthenticated bind that servers may
        ' accept; the test requires the same error text as for a wrong password.
        Assert.Equal(wrong, query.test_ldapcredentials(DirectoryFixture.LdapHost, DirectoryFixture.Domain, "Administrator", ""))
        ' ":1" points the connection at port 1, where nothing listens, so this fails at connecting
        ' rather than at binding.
        Assert.NotEqual("", query.test_ldapcredentials(DirectoryFixture.LdapHost & ":1", DirectoryFixture.Domain, "Administrator", DirectoryFixture.LdapPassword))
    End Sub

    <Fact>
    Public Sub Directory_jobs_report_bad_credentials_and_an_unreachable_server()
        Exec(db, "DELETE FROM ad_users")
        Dim since As Integer = LogCount()
        NewQuery(DirectoryFixture.LdapHost, "wrong").GetAllUsersSafe()
        NewQuery(DirectoryFixture.LdapHost & ":1", DirectoryFixture.LdapPassword).GetAllComputersSafe()
        NewQuery(DirectoryFixture.LdapHost, "").GetAllUsersSafe()
        Dim errors As List(Of String) = Messages(log, since)
        ' The errors are in the order the three jobs ran; the empty password is reported as
        ' Invalid Credentials, like the wrong one.
        Assert.Equal(3, errors.Count)
        Assert.Contains("Invalid Credentials", errors(0))
        Assert.Contains("Connect Error", errors(1))
        Assert.Contains("Invalid Credentials", errors(2))
        ' The table was emptied at the start, so a count of 0 shows that the failed users jobs
        ' wrote no rows.
        Assert.Equal(0, CInt(Scalar(db, "SELECT count(*) FROM ad_users")))
    End Sub

End Class

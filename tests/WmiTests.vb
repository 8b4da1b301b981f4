Imports System.IO

' One PostgreSQL repository for the WMI tests.
Public Class WmiRepository
    ''' <summary>
    ''' Built once for the class; each test empties the job tables in its constructor instead of
    ''' rebuilding the database.
    ''' </summary>
    Public ReadOnly Odbc As String = NewPgRepository("wmi_repo")
End Class

' The WMI jobs, on computers described in files of the WMI stand-in (REPO_WMI_DATA).
' localhost is asked with credentials, this machine's own name as the local computer without them.
Public Class WmiTests
    Implements IClassFixture(Of WmiRepository)

    Private ReadOnly odbc As String
    ''' <summary>
    ''' Field initializers run for each test instance, so every test starts with an empty data
    ''' folder.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder("i5-wmi")
    Private ReadOnly log As EventLog = NewEventLog()
    Private ReadOnly engine As SyncEngineClass
    ''' <summary>
    ''' The password in the form the repository stores it, encoded with LicenseCrypt(pass2); the
    ''' jobs must decode it before connecting.
    ''' </summary>
    Private ReadOnly secret As String = New LicenseCrypt(pass2).DoEncoding("s3cret")
    ''' <summary>
    ''' No data file is ever written for this name, so the jobs see it as a computer that cannot be
    ''' reached.
    ''' </summary>
    Private Const Gone As String = "i5-gone"

    Public Sub New(ByVal repository As WmiRepository)
        odbc = repository.Odbc
        ' Set before the engine is built, pointing the WMI calls at this test's folder of computer
        ' files.
        Environment.SetEnvironmentVariable("REPO_WMI_DATA", folder)
        engine = NewEngine("PostgreSQL", odbc, PgNpgsql("wmi_repo"), log)
        ' Emptied rather than dropped because the repository is shared across the class; iphistory
        ' and softwarenew would otherwise carry rows from earlier tests.
        For Each table As String In {"systems", "ldap", "systemsadvanced", "service_monitor", "software", "softwarenew", "softwarescan", "availability", "disk_stats_fact", "service_stats", "iphistory", "machistory", "exmailboxes"}
            Exec(odbc, "DELETE FROM " & table)
        Next
    End Sub

    ' The data file of one computer.
    Private Sub Computer(ByVal name As String, ParamArray lines() As String)
        ' Names are lower-cased, so "LOCALHOST" and "localhost" address one file; a later call for
        ' the same computer replaces it.
        File.WriteAllLines(Path.Combine(folder, name.ToLower & ".txt"), lines)
    End Sub

    ' localhost accepting I5\admin / s3cret, with its name, network adapter and the given lines.
    Private Sub Localhost(ByVal csname As String, ParamArray lines() As String)
        ' The second adapter section has no values, so every localhost also carries an adapter
        ' without addresses.
        Dim all As New List(Of String) From {"user=I5\admin", "password=s3cret", "[Win32_OperatingSystem]", "CSName=" & csname,
            "[Win32_NetworkAdapterConfiguration]", "IPAddress={127.0.0.1,::1}", "MACAddress=00:11:22:33:44:55", "[Win32_NetworkAdapterConfiguration]"}
        all.AddRange(lines)
        Computer("localhost", all.ToArray)
    End Sub

    ' A computer of the repository, with credentials in the directory row of its domain or in systemsadvanced.
    Private Sub AddSystem(ByVal name As String, ByVal viaLdap As Boolean, Optional ByVal monitoringlevel As String = Nothing)
        ' The dnshostname puts the computer in i5.test, the dnsdomain of the ldap row that
        ' supplies its credentials.
        Exec(odbc, "INSERT INTO systems (name,added,dnshostname) VALUES (?,now(),?)", name, name & ".i5.test")
        If viaLdap Then
            Exec(odbc, "INSERT INTO ldap (dnsdomain,username,password) VALUES ('i5.test',?,?)", "I5\admin", secret)
        Else
            ' systemsadvanced is keyed by the upper-case name; a missing monitoringlevel is stored
            ' as NULL, the level at which both disks and services are recorded.
            Exec(odbc, "INSERT INTO systemsadvanced (systemname,username,password,monitoringlevel) VALUES (?,?,?,?)", name.ToUpper, "I5\admin", secret, If(monitoringlevel, DBNull.Value))
        End If
    End Sub

    ' The number of entries in the log, which exists once something was written to it.
    Private Function LogCount() As Integer
        ' Zero stands for a log not created yet, so everything written afterwards is counted by
        ' Messages.
        If Not EventLog.Exists("Application") Then Return 0
        Return log.Entries.Count
    End Function

    ' The mailboxes of localhost listed with the Exchange account I5\admin and this password.
    Private Function Mailboxes(ByVal password As String) As WMI_Methods2
        Dim wmi As New WMI_Methods2
        ' The tables must exist before prepare_datatables; list_mailboxes_safe then fills them for
        ' the computer and Exchange account set below.
        wmi.dt1 = New DataTable : wmi.dt2 = New DataTable : wmi.dt3 = New DataTable : wmi.dt4 = New DataTable
        wmi.prepare_datatables()
        wmi.wmitry_cComputerName = "localhost"
        wmi.wmitry_exusername = "I5\admin"
        wmi.wmitry_expassword = password
        wmi.list_mailboxes_safe()
        Return wmi
    End Function

    Private Function Column(ByVal sql As String) As List(Of String)
        ' Each row's first value as text, so numbers and strings compare alike and NULL becomes
        ' "".
        Return Rows(odbc, sql).ConvertAll(Function(r) Convert.ToString(r(0)))
    End Function

    <Fact>
    Public Sub Software_sync_reads_the_uninstall_keys_into_software_and_softwarenew()
        Dim key As String = "[HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
        ' App1 has a DisplayName, App2 only a Publisher, App3 neither, App4 an apostrophe.
        ' Expected: the publisher stands in when the name is missing, App3 is skipped, and the
        ' quote survives SQL.
        Localhost("LOCALHOST", key & "App1]", "DisplayName=Editor 1.0", key & "App2]", "Publisher=Acme", key & "App3]", "Version=1", key & "App4]", "DisplayName=Tom's Planner 3")
        AddSystem("localhost", True)
        ' Two runs check that a rescan replaces rather than duplicates rows in software and
        ' softwarenew.
        engine.software_sync("localhost")
        engine.software_sync("localhost")
        Assert.Equal({"Acme", "Editor 1.0", "Tom's Planner 3"}, Column("SELECT software FROM software WHERE system='localhost' ORDER BY software"))
        Assert.Equal({"Acme", "Editor 1.0", "Tom's Planner 3"}, Column("SELECT software FROM softwarenew ORDER BY software"))
        ' A successful scan leaves software2 and softwarescan empty; counts cannot be negative, so
        ' the sum is zero only if both are.
        Assert.Equal(0, CInt(Scalar(odbc, "SELECT count(*) FROM software2") + Scalar(odbc, "SELECT count(*) FROM softwarescan")))
        ' Two runs leave each address twice in iphistory, while machistory keeps one row for the
        ' adapter.
        Assert.Equal({"127.0.0.1", "127.0.0.1", "::1", "::1"}, Column("SELECT ipaddress FROM iphistory WHERE systemname='LOCALHOST' ORDER BY 1"))
        Assert.Equal({"00:11:22:33:44:55"}, Column("SELECT macaddress FROM machistory WHERE systemname='LOCALHOST'"))
    End Sub

    <Fact>
    Public Sub Software_sync_records_why_a_computer_could_not_be_scanned()
        Localhost("LOCALHOST")
        ' This machine's file reports another CSName, so the local computer passes the login but
        ' fails the name check.
        Computer(Environment.MachineName, "[Win32_OperatingSystem]", "CSName=OTHERPC")
        ' The only stored account has a wrong password, so localhost refuses the login.
        Exec(odbc, "INSERT INTO ldap (dnsdomain,username,password) VALUES ('i5.test',?,?)", "I5\admin", New LicenseCrypt(pass2).DoEncoding("wrong"))
        For Each name As String In {Gone, "localhost", Environment.MachineName.ToLower}
            Exec(odbc, "INSERT INTO systems (name,added,dnshostname) VALUES (?,now(),?)", name, name & ".i5.test")
            ' Each system row is inserted just before its scan, so the scan has a row to record
            ' against.
            engine.software_sync(name)
        Next
        Dim reasons As List(Of String) = Column("SELECT systemscanned||': '||errorreason FROM softwarescan ORDER BY systemscanned")
        Dim local As String = Environment.MachineName.ToLower
        ' Three reasons in softwarescan: the ping failure, the access-denied error, and the name
        ' mismatch, where the name appears twice; no software is stored.
        Assert.Equal({Gone & ": Ping to " & Gone & " failed.", "localhost: Access is denied. (Exception from HRESULT: 0x80070005 (E_ACCESSDENIED))",
                      local & ": " & local & ": Systemname does not match"}, reasons)
        Assert.Equal(0, CInt(Scalar(odbc, "SELECT count(*) FROM software")))
    End Sub

    <Fact>
    Public Sub List_services_returns_the_running_services()
        ' Only Running services are returned, in file order; Fax is stopped and left out.
        Localhost("localhost", "[Win32_Service]", "DisplayName=Print Spooler", "State=Running", "[Win32_Service]", "DisplayName=Fax", "State=Stopped",
                  "[Win32_Service]", "DisplayName=DNS Client", "State=Running")
        AddSystem("localhost", False)
        Dim running As ArrayList = engine.list_services("localhost")
        ' Appending "" turns a Nothing ServiceName into an empty string before the array
        ' comparison.
        Assert.Equal({"Print Spooler", "DNS Client"}, running.Cast(Of ServiceDefinition).Select(Function(s) s.ServiceName & "").ToArray)
    End Sub

    <Fact>
    Public Sub List_services_returns_nothing_for_a_computer_down_or_refusing_the_account()
        Localhost("localhost", "[Win32_Service]", "DisplayName=Fax", "State=Running")
        AddSystem("localhost", False)
        AddSystem(Gone, False)
        ' No WHERE clause, so both computers carry the wrong password.
        Exec(odbc, "UPDATE systemsadvanced SET password=?", New LicenseCrypt(pass2).DoEncoding("wrong"))
        Dim since As Integer = LogCount()
        ' Both failures return Nothing and log one message each, in call order: access denied,
        ' then the ping failure.
        Assert.Null(engine.list_services("localhost"))
        Assert.Null(engine.list_services(Gone))
        Assert.Equal({"Sync Service: WMI Connection Failed: Access is denied. (Exception from HRESULT: 0x80070005 (E_ACCESSDENIED))",
                      "Sync Service: WMI Connection Failed: Could not ping the system"}, Messages(log, since))
    End Sub

    <Fact>
    Public Sub Availability_sync_records_disks_with_days_left_and_services()
        ' C: has DriveType 3 and D: DriveType 5; only the first row, expected to be C:, is
        ' checked.
        Localhost("localhost", "[Win32_LogicalDisk]", "DeviceID=C:", "DriveType=3", "FreeSpace=5000", "[Win32_LogicalDisk]", "DeviceID=D:", "DriveType=5", "FreeSpace=0",
                  "[Win32_Service]", "DisplayName=Print Spooler", "State=Running", "[Win32_Service]", "DisplayName=Fax", "State=Stopped")
        AddSystem("localhost", False)
        Exec(odbc, "INSERT INTO service_monitor (systemname,servicename) VALUES ('LOCALHOST','Fax')")
        ' An earlier outage row for the computer must be removed once it answers: the count drops
        ' to zero.
        Exec(odbc, "INSERT INTO availability (lastcheck,system,error) VALUES (now(),'LOCALHOST','Ping failed')")
        ' Earlier reading: 8000 free, 4 days ago. With 5000 now, datediff is 4, dailygrowth
        ' (8000-5000)/4 = 750, and daysleft 5000/750 = 6.67, stored as 6.
        Exec(odbc, "INSERT INTO disk_stats_fact (name,drivename,cur_free_space,cur_checkdate,max_free_space,max_checkdate) VALUES ('LOCALHOST','C:',8000,now()-interval '4 days',8000,now()-interval '4 days')")
        engine.availability_sync("localhost")
        Assert.Equal(0, CInt(Scalar(odbc, "SELECT count(*) FROM availability")))
        Dim disk As Object() = Rows(odbc, "SELECT drivename,cur_free_space,max_free_space,datediff,dailygrowth,daysleft FROM disk_stats_fact")(0)
        Assert.Equal({"C:", "5000", "8000", "4", "750", "6"}, Array.ConvertAll(disk, Function(v) Convert.ToString(v)))
        ' Both services are stored with their state, though only Fax is listed in service_monitor.
        Assert.Equal({"Fax: Stopped", "Print Spooler: Running"}, Column("SELECT servicename||': '||servicestatus FROM service_stats WHERE systemname='LOCALHOST' ORDER BY 1"))
        Assert.NotNull(Scalar(odbc, "SELECT lastseen FROM systems WHERE name='localhost'"))
    End Sub

    <Fact>
    Public Sub Availability_sync_at_disk_level_skips_services_and_at_service_level_disks()
        Localhost("localhost", "[Win32_LogicalDisk]", "DeviceID=C:", "DriveType=3", "FreeSpace=5000", "[Win32_Service]", "DisplayName=Fax", "State=Stopped")
        ' At DISK level, a disk with no earlier reading gets daysleft 9999999 and no services are
        ' stored; SERVICE level below gives the reverse.
        AddSystem("localhost", False, "DISK")
        Exec(odbc, "INSERT INTO service_monitor (systemname,servicename) VALUES ('LOCALHOST','Fax')")
        engine.availability_sync("localhost")
        Assert.Equal(1, CInt(Scalar(odbc, "SELECT count(*) FROM disk_stats_fact WHERE daysleft=9999999")))
        Assert.Equal(0, CInt(Scalar(odbc, "SELECT count(*) FROM service_stats")))
        Exec(odbc, "UPDATE systemsadvanced SET monitoringlevel='SERVICE'")
        ' Emptying disk_stats_fact lets the count after the second run show whether disks were
        ' read at SERVICE level.
        Exec(odbc, "DELETE FROM disk_stats_fact")
        engine.availability_sync("localhost")
        Assert.Equal(0, CInt(Scalar(odbc, "SELECT count(*) FROM disk_stats_fact")))
        Assert.Equal(1, CInt(Scalar(odbc, "SELECT count(*) FROM service_stats")))
    End Sub

    <Fact>
    Public Sub Availability_sync_records_why_a_computer_is_down()
        ' localhost reports CSName OTHERPC, so its name does not match the computer asked.
        Localhost("OTHERPC")
        AddSystem("localhost", False)
        AddSystem(Gone, False)
        AddSystem(Environment.MachineName, False)
        engine.availability_sync("localhost")
        engine.availability_sync(Gone)
        engine.availability_sync(Environment.MachineName)
        Dim name As String = Environment.MachineName.ToUpper
        ' Unreachable name: Ping failed. Wrong CSName: a message that otherpc, lower-cased, uses
        ' localhost's IP. This machine has no file in the fresh folder: the RPC error.
        Assert.Equal({Gone.ToUpper & ": Ping failed", "LOCALHOST: System otherpc is using the IP of localhost",
                      name & ": WMI connection failed: The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)"},
                     Column("SELECT system||': '||error FROM availability ORDER BY system"))
        ' None of the failed computers gets disk rows.
        Assert.Equal(0, CInt(Scalar(odbc, "SELECT count(*) FROM disk_stats_fact")))
    End Sub

    <Fact>
    Public Sub Validate_comp_name_queues_ip_and_mac_history_only_for_the_right_name()
        Localhost("LOCALHOST")
        Dim wmi As New WMI_Methods2
        ' validate_comp_name queues its SQL in CommandList instead of running it, so the list must
        ' exist first.
        wmi.CommandList = New ArrayList
        wmi.swmiswsysname = "localhost"
        wmi.swmiswusername = "I5\admin"
        wmi.swmiswpassword = "s3cret"
        Assert.Equal("localhost", wmi.validate_comp_name())
        Dim queued As String() = wmi.CommandList.Cast(Of MySQLCommandDefinition).Select(Function(c) c.CommandText1.Split("("c)(0)).ToArray
        Assert.Equal({"DELETE FROM iphistory WHERE upper", "INSERT INTO iphistory ", "INSERT INTO iphistory ", "INSERT INTO machistory "}, queued)
        Localhost("OTHERPC")
        wmi.CommandList.Clear()
        ' A mismatched name and a refused login give the same message, and neither queues a
        ' statement.
        Assert.Equal("Systemname could not be read through WMI", wmi.validate_comp_name())
        wmi.swmiswpassword = "wrong"
        Assert.Equal("Systemname could not be read through WMI", wmi.validate_comp_name())
        Assert.Empty(wmi.CommandList)
    End Sub

    <Fact>
    Public Sub Test_wmi_credentials_returns_0_for_the_accepted_account_else_999()
        Localhost("LOCALHOST")
        Dim wmi As New WMI_Methods2
        ' The account matches regardless of case, so i5\ADMIN is accepted for I5\admin. 999 covers
        ' both a wrong password and an unreachable computer.
        Assert.Equal(0, wmi.test_wmi_credentials("localhost", "i5\ADMIN", "s3cret"))
        Assert.Equal(999, wmi.test_wmi_credentials("localhost", "I5\admin", "wrong"))
        Assert.Equal(999, wmi.test_wmi_credentials(Gone, "I5\admin", "s3cret"))
    End Sub

    <Fact>
    Public Sub Mailboxes_are_listed_and_saved_to_exmailboxes()
        Localhost("LOCALHOST", "[root\MicrosoftExchangeV2:Exchange_Mailbox]", "MailboxDisplayName=Ann", "Size=1536", "TotalItems=12",
                  "[root\MicrosoftExchangeV2:Exchange_Mailbox]", "MailboxDisplayName=Bob", "Size=3072", "TotalItems=3", "[Win32_Service]", "DisplayName=Fax")
        Dim wmi As WMI_Methods2 = Mailboxes("s3cret")
        ' Sizes 1536 and 3072 are saved as 2 and 3, and dt2 holds 5. This matches kilobytes
        ' divided by 1024 with halves rounded up: 1.5 to 2, 3 to 3, sum 4.5 to 5.
        Assert.Equal(5, wmi.dt2.Rows(0)(1))
        wmi.save_to_mysql()
        ' Saving twice must still leave one row per mailbox for today, as the two expected rows
        ' show.
        wmi.save_to_mysql()
        Assert.Equal({"localhost Ann 2 12", "localhost Bob 3 3"}, Column("SELECT concat_ws(' ',mailserver,displayname,mailboxsize,totalitems) FROM exmailboxes WHERE checkdate=current_date ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub Mailboxes_of_a_server_refusing_the_account_are_reported_not_listed()
        Localhost("LOCALHOST", "[root\MicrosoftExchangeV2:Exchange_Mailbox]", "MailboxDisplayName=Ann", "Size=1536", "TotalItems=12")
        Dim since As Integer = LogCount()
        ' With the refused account, dt1 stays empty and exactly one message is logged, with a CR
        ' between the server and the error text.
        Dim wmi As WMI_Methods2 = Mailboxes("wrong")
        Assert.Equal(0, wmi.dt1.Rows.Count)
        Assert.StartsWith("Sync Service: Error during mailbox processing of localhost:" & vbCr & "Access is denied.", Messages(log, since).Single)
    End Sub

    <Fact>
    Public Sub Drive_info_lists_the_local_drives_model_type_and_serial()
        ' ReturnDriveInfo reads this machine's file. Each drive gives model, interface and serial
        ' joined by CR, with nothing between drives; the second medium has no SerialNumber, so
        ' None is shown.
        Computer(Environment.MachineName, "[Win32_DiskDrive]", "Model=Disk One", "InterfaceType=SCSI", "[Win32_DiskDrive]", "Model=Disk Two", "InterfaceType=IDE",
                 "[Win32_PhysicalMedia]", "SerialNumber=SN1", "[Win32_PhysicalMedia]", "Tag=2")
        Assert.Equal("Disk One" & vbCr & "SCSI" & vbCr & "SN1" & "Disk Two" & vbCr & "IDE" & vbCr & "None", DriveInfoCheck.ReturnDriveInfo())
    End Sub

End Class

Imports System.Data.Odbc

Partial Public NotInheritable Class SyncEngineClass

    ' Polls every directory of table ldap: users into ad_users, e-mail addresses into emailaddresses2
    ' (then merged), or else computers into ad_computers.
    Private Sub sync_ldap(ByVal users As Boolean, ByVal emails As Boolean)
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim myreader As OdbcDataReader
        Dim decryptpassword As New LicenseCrypt(pass2)
        Dim myldap As ldapquery
        Dim ldaplist As New ArrayList

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        Try
            ' The users and emails flags may both be set, and each clears its own table. Only when
            ' both are False does the call work on computers. Example: users=True, emails=False
            ' clears ad_users only.
            If users Then
                mycommand.CommandText = "DELETE FROM ad_users"
                mycommand.ExecuteNonQuery()
            End If
            If emails Then
                mycommand.CommandText = "DELETE FROM emailaddresses2"
                mycommand.ExecuteNonQuery()
            End If
            If Not users And Not emails Then
                mycommand.CommandText = "DELETE FROM ad_computers"
                mycommand.ExecuteNonQuery()
            End If
            mycommand.CommandText = "SELECT servername,domainname,username,password FROM ldap"
            myreader = mycommand.ExecuteReader
            While myreader.Read
                myldap = New ldapquery
                myldap.ldapServerName = Convert.ToString(myreader.GetValue(0))
                myldap.ldapdomain = Convert.ToString(myreader.GetValue(1))
                myldap.ldapusername = Convert.ToString(myreader.GetValue(2))
                myldap.ldappassword = Convert.ToString(myreader.GetValue(3))
                ' If decoding fails, the stored text stays as the password.
                Try
                    myldap.ldappassword = decryptpassword.DoDecoding(myldap.ldappassword)
                Catch e As Exception
                End Try
                ldaplist.Add(myldap)
            End While
            myreader.Close()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' Every ldap row is read into ldaplist first. The directory queries below then run after
        ' this connection is closed.
        myconnection.Close()

        For Each myldap In ldaplist
            If users Then
                myldap.GetAllUsersSafe()
            End If
            If emails Then
                myldap.GetAllEmailsSafe()
            End If
            If Not users And Not emails Then
                myldap.GetAllComputersSafe()
            End If
        Next
        ' The merge runs once, after every directory's addresses are in emailaddresses2.
        If emails Then
            merge_ad_emails()
        End If
    End Sub

    ' Checks one computer's availability (ping, WMI name, disks, services) with its credentials and
    ' monitoring level, runs the queued commands and updates the disk growth figures.
    Public Sub availability_sync(ByVal systemname As String)
        Dim mywmi As WMI_Methods2
        Dim decryptpassword As New LicenseCrypt(pass2)
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim myreader As OdbcDataReader

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        mywmi = New WMI_Methods2
        mywmi.swmiswsysname = systemname
        Try
            mycommand.Connection = myconnection
            ' The domain is the part of dnshostname after its first dot ("pc1.corp.local" gives
            ' "corp.local"). If there is no dot, position gives 0 and substr starts at 1, so the
            ' whole name is compared. A system needs an ldap row or a systemsadvanced login to be
            ' found.
            mycommand.CommandText = "SELECT distinct(name),ldap.username,ldap.password,systemsadvanced.username,systemsadvanced.password,dnshostname FROM systems left join ldap on lower(substr(dnshostname,position('.' in dnshostname)+1)) =lower(ldap.dnsdomain) LEFT JOIN systemsadvanced on upper(systems.name)=upper(systemsadvanced.systemname) where (ldap.dnsdomain IS NOT NULL OR systemsadvanced.username IS NOT NULL) AND lower(name) = ? order by name LIMIT 1"
            mycommand.Parameters.AddWithValue("@name", systemname.ToLower)
            myreader = mycommand.ExecuteReader(CommandBehavior.SingleResult)
            ' The parameter is cleared so that the same command can be reused below with a new
            ' parameter.
            mycommand.Parameters.Clear()
            While myreader.Read
                ' The loop runs for i = 1 and i = 3. It takes the ldap credentials first, then
                ' overwrites them with any non-null systemsadvanced ones, so per-system logins win
                ' over domain ones.
                For i As Integer = 1 To 3 Step 2
                    If Not myreader.IsDBNull(i) Then
                        mywmi.swmiswusername = myreader.GetValue(i)
                    End If
                    If Not myreader.IsDBNull(i + 1) Then
                        mywmi.swmiswpassword = myreader.GetValue(i + 1)
                    End If
                Next
                If Not myreader.IsDBNull(5) Then
                    mywmi.swmiswdnsname = myreader.GetValue(5)
                End If
                ' The password is decoded once, after both sources are read. If decoding fails,
                ' the value stays as read.
                Try
                    mywmi.swmiswpassword = decryptpassword.DoDecoding(mywmi.swmiswpassword)
                Catch e As Exception
                End Try
            End While
            myreader.Close()
            mycommand.CommandText = "SELECT monitoringlevel FROM systemsadvanced WHERE upper(systemname)=?"
            ' This one parameter serves both queries below and is cleared only after the second.
            ' If no row matches, ExecuteScalar gives Nothing, and Convert.ToString turns that into
            ' "".
            mycommand.Parameters.AddWithValue("@name", systemname.ToUpper)
            mywmi.MonitoringLevel = Convert.ToString(mycommand.ExecuteScalar)
            mycommand.CommandText = "SELECT count(*) FROM service_monitor WHERE upper(systemname)=?"
            mywmi.ServiceCount = mycommand.ExecuteScalar
            mycommand.Parameters.Clear()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        ' The check gets a synchronized wrapper over the shared CommandListAvail. Once the check
        ' returns, the list is run on the still-open connection and then cleared.
        mywmi.CommandList = ArrayList.Synchronized(CommandListAvail)
        mywmi.check_availability_safe()
        mywmi = Nothing

        run_command_list(myconnection, CommandListAvail, "Availability Check")
        CommandListAvail.Clear()

        ' The connection is closed only here, because run_command_list above is handed it.
        myconnection.Close()

        merge_disk_stats_fact()

    End Sub

End Class

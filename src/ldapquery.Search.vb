Imports System.Data.Odbc
Imports System.DirectoryServices

Partial Public NotInheritable Class ldapquery

    Private Sub GetAllUsers()
        ProcessAll("(&(objectCategory=person)(objectClass=user))", New LDAP_Process_Users, "process_users")
    End Sub

    Private Sub GetAllComputers()
        Dim mycomps As New LDAP_Process_Comps
        mycomps.dnsdomain = ldapdomain
        ' Only the computer processor is given the domain name before the shared walk.
        ProcessAll("(objectCategory=computer)", mycomps, "process_comps")
    End Sub

    Private Sub GetAllEmails()
        ProcessAll("(proxyAddresses=*)", New LDAP_Process_Emails, "process_emails")
    End Sub

    ' Hands each search result, with one open connection, to the LDAP_Process_* object's processing Sub.
    Private Sub ProcessAll(ByVal filter As String, ByVal processor As Object, ByVal processname As String)
        Dim oRoot As DirectoryEntry = New DirectoryEntry("LDAP://" & ldapServerName & "/" & ldapdomain, ldapusername, ldappassword)
        Dim oSearcher As DirectorySearcher = New DirectorySearcher(oRoot)
        Dim SearchResults As SearchResultCollection
        Dim MyConnection As New OdbcConnection(MyConString)

        oSearcher.ReferralChasing = ReferralChasingOption.None
        ' A nonzero PageSize makes the directory client page its search, so results past a
        ' server's per-search limit are still returned.
        oSearcher.PageSize = 500
        oSearcher.Filter = filter
        SearchResults = oSearcher.FindAll()

        ' One connection is opened after the search and shared by every result's processing call.
        MyConnection.Open()
        ' processor is typed Object, so its connection and current result are set by late binding.
        ' CallByName then calls the method named by processname once per result. That name must
        ' match a public method of the processor.
        processor.MyConnection = MyConnection
        For Each oresult As SearchResult In SearchResults
            processor.oresult = oresult
            CallByName(processor, processname, CallType.Method)
        Next
        MyConnection.Close()
        SearchResults.Dispose()
        oSearcher.Dispose()
        oRoot.Dispose()
    End Sub

End Class

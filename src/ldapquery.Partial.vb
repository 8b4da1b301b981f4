Imports System.Data.Odbc
Imports System.DirectoryServices

Partial Public NotInheritable Class ldapquery

    Private Sub GetAllUsers()
        Dim myusers As New LDAP_Process_Users
        Dim MyConnection As New OdbcConnection(MyConString)
        Dim SearchResults As SearchResultCollection = FindAllResults("(&(objectCategory=person)(objectClass=user))")

        MyConnection.Open()
        myusers.MyConnection = MyConnection
        For Each oresult As SearchResult In SearchResults
            myusers.oresult = oresult
            myusers.process_users()
        Next
        SearchResults.Dispose()
        MyConnection.Close()
    End Sub

    Private Sub GetAllComputers()
        Dim mycomps As New LDAP_Process_Comps
        Dim MyConnection As New OdbcConnection(MyConString)
        Dim SearchResults As SearchResultCollection = FindAllResults("(objectCategory=computer)")

        MyConnection.Open()
        mycomps.MyConnection = MyConnection
        mycomps.dnsdomain = ldapdomain
        For Each oresult As SearchResult In SearchResults
            mycomps.oresult = oresult
            mycomps.process_comps()
        Next
        SearchResults.Dispose()
        MyConnection.Close()
    End Sub

    Private Sub GetAllEmails()
        Dim myemails As New LDAP_Process_Emails
        Dim MyConnection As New OdbcConnection(MyConString)
        Dim SearchResults As SearchResultCollection = FindAllResults("(proxyAddresses=*)")

        MyConnection.Open()
        myemails.MyConnection = MyConnection
        For Each oresult As SearchResult In SearchResults
            myemails.oresult = oresult
            myemails.process_emails()
        Next
        SearchResults.Dispose()
        MyConnection.Close()
    End Sub

    Private Function FindAllResults(ByVal filter As String) As SearchResultCollection
        Dim oRoot As DirectoryEntry = New DirectoryEntry("LDAP://" & ldapServerName & "/" & ldapdomain, ldapusername, ldappassword)
        Dim oSearcher As DirectorySearcher = New DirectorySearcher(oRoot)

        oSearcher.ReferralChasing = ReferralChasingOption.None
        oSearcher.PageSize = 500
        oSearcher.Filter = filter
        FindAllResults = oSearcher.FindAll()
        oSearcher.Dispose()
        oRoot.Dispose()
    End Function

End Class
